using System;
using System.IO;

namespace ExchangeBackup
{
	public class Configuration
	{
		private Configuration()
		{
		}

		public static string MetaDataFileName { get { return "directory.metadata"; } }

		/// <summary>Environment variable naming the host (host:port) that answers WebDAV for the store.</summary>
		public const string WebDavHostVariable = "EXCHANGE_WEBDAV_HOST";
		/// <summary>App setting (appSettings key) read when the environment variable is not set.</summary>
		public const string WebDavHostSetting = "ExchangeWebDavHost";

		/// <summary>The host of the store's WebDAV access (/exchange/, /public/): the setting, else localhost.</summary>
		public static string WebDavHost
		{
			get
			{
				string host = Environment.GetEnvironmentVariable(WebDavHostVariable);
				if (string.IsNullOrEmpty(host))
					host = System.Configuration.ConfigurationManager.AppSettings[WebDavHostSetting];
				return string.IsNullOrEmpty(host) ? "localhost" : host;
			}
		}

		/// <summary>The log of item errors, beside the program.</summary>
		public static string ItemLogFile { get { return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "exch.log"); } }

		/// <summary>Adds to the item-error log; a log that cannot be written is passed over, so that the error is still reported.</summary>
		public static void AppendItemLog(string text)
		{
			try
			{
				File.AppendAllText(ItemLogFile, text);
			}
			catch (IOException)
			{
			}
			catch (UnauthorizedAccessException)
			{
			}
		}
	}
}
