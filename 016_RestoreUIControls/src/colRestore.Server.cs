using System;
using System.IO;
using Dart.PowerTCP.Ftp;

namespace Restore.UIControls
{
    /// <summary>
    /// The restore engine's backup-server source (the web restore's): the login's dialect, as the restore program's own
    /// login speaks it, and the downloads of the stored copies into RefPath / PatchRefPath.
    /// </summary>
    public partial class colRestore
    {
        private const string LoginVersion = "$V.11.12.0";
        private const string AllAccounts = "TryAllAccounts";
        private string sLastServer;
        private int iLastPort;

        /// <summary>The login key the greeting carries after two 0xFF characters (13 times the key, then one character); null when it carries none.</summary>
        private static string LoginKey(string sGreeting)
        {
            int iPos = sGreeting.LastIndexOf("\u00FF\u00FF");
            if (iPos < 0)
                return null;
            return Convert.ToString(Convert.ToInt64(sGreeting.Substring(iPos + 2, sGreeting.Length - iPos - 3)) / 13);
        }

        /// <summary>A login name or password as it is sent: passed through DxStringEncrypt with the login key, when there is one.</summary>
        private static string LoginText(string sText, string sKey)
        {
            return sKey == null ? sText : Manager.DxStringEncrypt(sText, sKey);
        }

        /// <summary>Downloads /SubFolder/StoreName into sLocalFile, trying DownloadRetryCount times: a try after a dropped
        /// connection logs in again to the same server and resumes what the last one got.</summary>
        partial void DownloadFromServer(cRestore cRest, string sSubFolder, string sStoreName, string sLocalFile, bool bBase, ref bool bDone, ref string sError)
        {
            string sRemote = Manager.AppendFS("/", (sSubFolder ?? "").Replace('\\', '/')) + sStoreName;
            string sTarget = Manager.SystemPath(sLocalFile);
            if (File.Exists(sTarget))
                File.Delete(sTarget);
            for (int i = 0; i < Math.Max(1, DownloadRetryCount) && !bDone; i++)
            {
                try
                {
                    if (!FTPConnected() && !ConnectToServer(sLastServer, iLastPort))
                    {
                        sError = FtpError;
                        continue;
                    }
                    cRest.SubStatus = "Downloading from server";
                    ftp.FileType = FileType.Binary;
                    ftp.Restart = true;
                    ftp.Get(sRemote, sTarget);
                    double dblSize = new FileInfo(sTarget).Length;
                    if (bBase)
                        cRest.bDownloadCompleted = dblSize;
                    else
                        cRest.DownloadCompleted = dblSize;
                    bDone = true;
                }
                catch (Exception ex)
                {
                    sError = "Error in downloading " + sRemote + ": " + ex.Message;
                }
            }
            if (!bDone && File.Exists(sTarget))
                File.Delete(sTarget);
        }
    }
}
