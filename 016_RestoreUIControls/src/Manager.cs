using System;
using System.Data;
using System.IO;
using Microsoft.Win32;

namespace Restore.UIControls
{
    /// <summary>
    /// The restore settings, logging and helpers the control and its hosts (012, 010) share. The
    /// code they have in common is the restore program's rbManager (012's rbManager.cs, compiled
    /// into this assembly): Manager is built on it, so both names reach one copy.
    /// </summary>
    public partial class Manager : RBRestoreControl.rbManager
    {
        private const string SettingsKey = @"Software\FennoVik, Inc.\Remote Backup\Settings";

        /// <summary>Values of DBType, as the restore program names them.</summary>
        public static class AccessType
        {
            public const int Access = (int)RestoreGenWindows.Utility.DatabaseType.Access;
            public const int SqlServer = (int)RestoreGenWindows.Utility.DatabaseType.MSSQLServer;
        }

        /// <summary>Values of DBType, as the delete dialog names them.</summary>
        public enum DBTYPE
        {
            MSAccess = RestoreGenWindows.Utility.DatabaseType.Access,
            MSSQLServer = RestoreGenWindows.Utility.DatabaseType.MSSQLServer
        }

        #region catalog
        private static string sDBPath;

        /// <summary>0 Access (the catalog file), 1 SQL Server.</summary>
        public static int DBType { get; set; }
        public static string DBServer { get; set; }
        public static string DBName { get; set; }
        public static string DBUser { get; set; }
        public static string DBPass { get; set; }

        /// <summary>The catalog file: the one set, else backup.mdb in the ClientDB folder the settings name.</summary>
        public static string DBPath
        {
            get
            {
                if (!string.IsNullOrEmpty(sDBPath))
                    return sDBPath;
                try
                {
                    using (RegistryKey key = Registry.LocalMachine.OpenSubKey(SettingsKey))
                        return Path.Combine(key.GetValue("ClientDB").ToString(), "backup.mdb");
                }
                catch (Exception)
                {
                    return null;
                }
            }
            set { sDBPath = value; }
        }
        #endregion

        #region the development log (registry value DLog): one setting under three names
        public static string sDEVLOG
        {
            get { return DevLog; }
            set { DevLog = value; }
        }

        public static bool bsDRLog
        {
            get { return DevLogOn; }
            set { DevLog = value ? "TRUE" : "FALSE"; }
        }
        #endregion

        #region restore state
        public static bool bSReConnect { get; set; }
        public static string RestoreLocation { get; set; }
        public static string BmrRestoreLocation { get; set; }
        public static bool IsVhdRestore { get; set; }
        /// <summary>The cloud backup (CS) is on, and its folder.</summary>
        public static bool CSBackup { get; set; }
        public static string CSBackupDir { get; set; }
        public static string strHaveDiskPath { get; set; }
        public static string sDPathNew { get; set; }
        public static string sDPathTemps { get; set; }
        public static string sCommArg { get; set; }
        public static string strVMBackupPath { get; set; }
        public static string strVMFilePath { get; set; }
        public static string strHVFilePath { get; set; }
        public static bool bSIsVMBackup { get; set; }
        public static bool bSIsHVBackup { get; set; }
        /// <summary>The catalog IDs of the last search, and the backup set searched, for the long-path tables.</summary>
        public static string strLPBSID { get; set; }
        public static string strLPID { get; set; }
        public static DataTable objds256 { get; set; }
        public static DataTable objdsTempPath { get; set; }
        public static bool SPNewRestore { get; set; }
        public static string StsAdmTool { get; set; }
        #endregion

        #region the file being restored (see ProcessRestore)
        public colRestore cRestoreList { get; set; }
        public cRestore CRestoreClass { get; set; }
        #endregion

        #region helpers
        public static string UnAppendBS(string strA)
        {
            if (strA != null && strA.EndsWith("\\"))
                return strA.Substring(0, strA.Length - 1);
            return strA;
        }

        /// <summary>The name of the last folder of a path ("Site Collections" for ...\SharePoint\Site Collections).</summary>
        public static string GetUpOneFolderLevel(string sPath)
        {
            if (string.IsNullOrEmpty(sPath))
                return "";
            string[] parts = sPath.TrimEnd('\\', '/').Split('\\', '/');
            return parts[parts.Length - 1];
        }

        /// <summary>
        /// A SharePoint site as a backup file names it and as a URL: "@" stands for ":" and "_" for "/",
        /// as in the permission files' names. bToSite turns the file form into the URL, else the reverse.
        /// </summary>
        public static string ConvertSPWebsite(string sWebsite, bool bToSite)
        {
            if (string.IsNullOrEmpty(sWebsite))
                return sWebsite;
            if (bToSite)
                return sWebsite.Replace("@", ":").Replace("_", "/");
            return sWebsite.Replace(":", "@").Replace("/", "_");
        }

        /// <summary>Finds SharePoint's STSADM tool through its setup keys; sets StsAdmTool when found.</summary>
        public static bool isSharePointInstalled()
        {
            string[] versions = { "16.0", "15.0", "14.0", "12.0" };
            foreach (string v in versions)
            {
                try
                {
                    using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Shared Tools\Web Server Extensions\" + v))
                    {
                        if (key == null)
                            continue;
                        string sTool = AppendBS(AppendBS(key.GetValue("Location").ToString()) + "BIN") + "STSADM.EXE";
                        if (File.Exists(sTool))
                        {
                            StsAdmTool = sTool;
                            return true;
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
            return false;
        }
        #endregion
    }
}
