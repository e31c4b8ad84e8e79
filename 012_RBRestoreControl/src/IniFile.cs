using System;
using System.IO;
using System.Text;

namespace RBRestoreControl
{
	/// <summary>
	/// Reads an INI file as GetPrivateProfileString does (the kernel32 call is not to be had here): the value of a
	/// key in a section, section and key names without regard to case, "" when the file, section or key is missing.
	/// </summary>
	public class IniFile
	{
		private readonly string strPath;

		public IniFile(string INIPath)
		{
			strPath = INIPath;
		}

		public string IniReadValue(string Section, string Key)
		{
			if (!File.Exists(strPath))
				return "";
			bool bInSection = false;
			foreach (string strRaw in File.ReadAllLines(strPath, Encoding.Default))
			{
				string strLine = strRaw.Trim();
				if (strLine.StartsWith("[") && strLine.EndsWith("]"))
				{
					bInSection = string.Equals(strLine.Substring(1, strLine.Length - 2).Trim(), Section, StringComparison.OrdinalIgnoreCase);
					continue;
				}
				int intEq = strLine.IndexOf('=');
				if (bInSection && intEq > 0 && string.Equals(strLine.Substring(0, intEq).Trim(), Key, StringComparison.OrdinalIgnoreCase))
					return Unquote(strLine.Substring(intEq + 1).Trim());
			}
			return "";
		}

		private static string Unquote(string strValue)
		{
			if (strValue.Length >= 2 && (strValue[0] == '"' || strValue[0] == '\'') && strValue[strValue.Length - 1] == strValue[0])
				return strValue.Substring(1, strValue.Length - 2);
			return strValue;
		}
	}
}
