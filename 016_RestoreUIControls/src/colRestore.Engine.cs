using System;
using System.IO;
using Dart.PowerTCP.Ftp;

namespace Restore.UIControls
{
    /// <summary>
    /// The transfer side of the selection, as the restore timer calls it: the queue order, where a
    /// file's stored copy comes from (the server, a local mirror, a cloud folder, a Have-a-Disk
    /// folder), and the server connection. The transfers themselves are in colRestore.Transfer.cs.
    /// </summary>
    public partial class colRestore
    {
        private Ftp ftp;
        private string sFtpError = "";
        private cRestore cRestoreClass;

        public string FTPUser { get; set; }
        public string FTPPass { get; set; }
        public string FTPAccount { get; set; }
        public string RefPath { get; set; }
        public string PatchRefPath { get; set; }
        /// <summary>The local mirror (LocalTransfer) is on, and where it is.</summary>
        public bool LocalBackup { get; set; }
        public string LocalBackupDir { get; set; }
        public int DownloadRetryCount { get; set; }
        public bool DownloadinProgress { get; set; }

        /// <summary>The file being transferred.</summary>
        public cRestore RestoreClass
        {
            get { return cRestoreClass; }
            set { cRestoreClass = value; }
        }

        /// <summary>The current file comes from the local mirror / the cloud folder, not the server.</summary>
        public bool bLocal { get; set; }
        public bool bCloud { get; set; }
        /// <summary>Override.ini says to restore from the mirror or cloud without asking the server.</summary>
        public bool bSkipServerAuth { get; set; }

        private bool bOverrideLocal;
        private bool bOverrideCloud;
        private string sOverrideLocalPath = "";
        private string sOverrideCloudPath = "";

        public string FtpError
        {
            get { return sFtpError ?? ""; }
        }

        #region queue
        /// <summary>The next marked file the host has not yet given its full information for.</summary>
        public cRestore getNextFile()
        {
            lock (mCol)
            {
                foreach (cRestore c in mCol)
                    if (c.HasFullInformation == 0 && c.Status == RestoreStatus.Idle)
                        return c;
            }
            return null;
        }

        /// <summary>Patched files whose base copy must be fetched as well (the client's own copy of the base is not here).</summary>
        public int BaseCount
        {
            get
            {
                int n = 0;
                lock (mCol)
                {
                    foreach (cRestore c in mCol)
                        if (NeedsBase(c))
                            n++;
                }
                return n;
            }
        }

        private static bool NeedsBase(cRestore c)
        {
            return c.PatchType == 2 && !string.IsNullOrEmpty(c.bStoreName) && !c.bBaseExists;
        }

        public cRestore getNextBaseDownload()
        {
            lock (mCol)
            {
                foreach (cRestore c in mCol)
                    if (NeedsBase(c) && !mBaseFetched.Contains(c) && c.Status == RestoreStatus.Idle)
                        return c;
            }
            return null;
        }

        public cRestore getNextDownload()
        {
            lock (mCol)
            {
                foreach (cRestore c in mCol)
                    if (c.Status == RestoreStatus.Idle)
                        return c;
            }
            return null;
        }

        public cRestore getNextExtract()
        {
            lock (mCol)
            {
                foreach (cRestore c in mCol)
                    if (c.Status == RestoreStatus.DownloadPatchFinish && !c.ExtractinProgress)
                        return c;
            }
            return null;
        }
        #endregion

        #region sources
        /// <summary>Reads [Restore] Local/LocalPath and Cloud/CloudPath from the override file in the given folder.</summary>
        public void GetOverrideVaues(string sFolder, string sIniFile)
        {
            string sFile = Path.Combine(sFolder ?? "", sIniFile);
            bOverrideLocal = false;
            bOverrideCloud = false;
            sOverrideLocalPath = "";
            sOverrideCloudPath = "";
            if (File.Exists(sFile))
            {
                bOverrideLocal = string.Equals(Manager.ReadString("Restore", "Local", sFile), "True", StringComparison.OrdinalIgnoreCase);
                sOverrideLocalPath = Manager.ReadString("Restore", "LocalPath", sFile) ?? "";
                bOverrideCloud = string.Equals(Manager.ReadString("Restore", "Cloud", sFile), "True", StringComparison.OrdinalIgnoreCase);
                sOverrideCloudPath = Manager.ReadString("Restore", "CloudPath", sFile) ?? "";
            }
            bSkipServerAuth = bOverrideLocal || bOverrideCloud;
        }

        /// <summary>Picks where the stored copy SubFolder\StoreName is read from for the current file.</summary>
        public void UpdateLocations(string sSubFolder, string sStoreName)
        {
            bLocal = false;
            bCloud = false;
            if (!string.IsNullOrEmpty(LocalDir) && File.Exists(Manager.SystemPath(StorePath(LocalDir, sSubFolder, sStoreName))))
                bLocal = true;
            else if (!string.IsNullOrEmpty(CloudDir) && File.Exists(Manager.SystemPath(StorePath(CloudDir, sSubFolder, sStoreName))))
                bCloud = true;
            else if (bSkipServerAuth)
            {
                // No server to ask: the copy is looked for where it should be, and its absence reported.
                bLocal = !string.IsNullOrEmpty(LocalDir);
                bCloud = !bLocal;
            }
        }

        /// <summary>The local source: the Have-a-Disk folder, the override's local path, or the local mirror.</summary>
        private string LocalDir
        {
            get
            {
                return !string.IsNullOrEmpty(Manager.strHaveDiskPath) ? Manager.strHaveDiskPath
                    : bOverrideLocal ? sOverrideLocalPath : LocalBackup ? LocalBackupDir : null;
            }
        }

        private string CloudDir
        {
            get { return bOverrideCloud ? sOverrideCloudPath : Manager.CSBackup ? Manager.CSBackupDir : null; }
        }

        private static string StorePath(string sRoot, string sSubFolder, string sStoreName)
        {
            return Manager.AppendBS(Manager.AppendBS(sRoot) + (sSubFolder ?? "")) + sStoreName;
        }
        #endregion

        #region server connection
        public void SetFtpProperties()
        {
            if (ftp == null)
                ftp = new Ftp();
            ftp.Username = FTPUser ?? "";
            ftp.Password = FTPPass ?? "";
            ftp.Account = string.IsNullOrEmpty(FTPAccount) ? AllAccounts : FTPAccount;
        }

        /// <summary>Connects and logs in as the restore program does (REIN, USER name$V.version and PASS passed through
        /// DxStringEncrypt with the greeting's key, ACCT when the server asks for it); FtpError gets the refusing reply.</summary>
        public bool ConnectToServer(string sServer, int iPort)
        {
            sFtpError = "";
            sLastServer = sServer;
            iLastPort = iPort;
            try
            {
                SetFtpProperties();
                Response greet = ftp.RawConnect(sServer, iPort);
                if (greet.Code != 220)
                    return Failed(greet.ToString());
                string sKey = LoginKey(greet.Text);
                string sReply = ftp.SendCommand("REIN");
                if (sReply.StartsWith("220"))
                    sReply = ftp.SendCommand("USER " + LoginText(ftp.Username + LoginVersion, sKey));
                if (sReply.StartsWith("331"))
                    sReply = ftp.SendCommand("PASS " + LoginText(ftp.Password, sKey));
                if (sReply.StartsWith("332"))
                    sReply = ftp.SendCommand("ACCT " + ftp.Account);
                if (!sReply.StartsWith("230") && !sReply.StartsWith("202"))
                    return Failed(sReply);
                return true;
            }
            catch (Exception ex)
            {
                return Failed("000 " + ex.Message);
            }
        }

        private bool Failed(string sReply)
        {
            sFtpError = sReply;
            Logout();
            return false;
        }

        public bool FTPConnected()
        {
            return ftp != null && ftp.Connected;
        }

        public void Logout()
        {
            if (ftp != null)
                ftp.Close();
        }

        public void ReleaseFTPComponent()
        {
            if (ftp != null)
            {
                ftp.Dispose();
                ftp = null;
            }
        }
        #endregion
    }
}
