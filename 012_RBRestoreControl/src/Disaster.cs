using System;
using Microsoft.Win32;

namespace RBRestoreControl
{
	/// <summary>The defaults the disaster-recovery panel shows for the SQL Server the catalog is restored into.</summary>
	public static class Disaster
	{
		/// <summary>This machine's SQL Server: the machine name, with the instance name for a named instance.</summary>
		public static string getInstanceName()
		{
			string strInstance = null;
			try
			{
				using (RegistryKey key = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Microsoft SQL Server"))
				{
					string[] arrInstances = key == null ? null : key.GetValue("InstalledInstances") as string[];
					if (arrInstances != null && arrInstances.Length > 0)
						strInstance = arrInstances[0];
				}
			}
			catch (Exception ex)
			{
				rbManager.WriteLog("Error in getInstanceName() - " + ex.Message, 0);
			}
			if (strInstance == null || strInstance == "" || strInstance.ToUpper() == "MSSQLSERVER")
				return Environment.MachineName;
			return Environment.MachineName + "\\" + strInstance;
		}

		/// <summary>The Data folder under the SQL Server's SQLPath (as rbManager.RestoreDatabase finds it), "" when none is set.</summary>
		public static string GetDataFilePath()
		{
			try
			{
				using (RegistryKey key = Registry.LocalMachine.OpenSubKey("Software\\Microsoft\\MSSQLServer\\Setup"))
				{
					string strPath = key == null ? null : Convert.ToString(key.GetValue("SQLPath"));
					if (strPath != null && strPath != "")
						return rbManager.AppendBS(strPath) + "Data";
				}
			}
			catch (Exception ex)
			{
				rbManager.WriteLog("Error in GetDataFilePath() - " + ex.Message, 0);
			}
			return "";
		}
	}
}
