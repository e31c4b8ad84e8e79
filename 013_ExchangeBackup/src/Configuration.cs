namespace ExchangeBackup
{
	public class Configuration
	{
		private Configuration()
		{
		}

		public static string MetaDataFileName { get { return "directory.metadata"; } }
	}
}
