using System;
using System.Collections;
using System.IO;

namespace Restore.UIControls
{
    /// <summary>
    /// The restore engine's fetch side: the restore timer hands one file at a time (RestoreClass) to RestoreFTP, or,
    /// for a patch whose base is needed, first to RestoreBaseFTP. Each brings the stored copy from where
    /// UpdateLocations found it (the Have-a-Disk folder, the local mirror or a disk restore's root, the cloud
    /// folder, or the server) into RefPath (a base into PatchRefPath), and keeps the counters the timer steps by.
    /// </summary>
    public partial class colRestore
    {
        /// <summary>Files whose base has been fetched.</summary>
        private readonly ArrayList mBaseFetched = new ArrayList();

        /// <summary>The server source (the web restore's): fetches sSubFolder/sStoreName from the backup server into
        /// sLocalFile, updating the file's DownloadCompleted (bDownloadCompleted for a base); sets bDone, or sError.</summary>
        partial void DownloadFromServer(cRestore cRest, string sSubFolder, string sStoreName, string sLocalFile, bool bBase, ref bool bDone, ref string sError);

        /// <summary>Fetches the current file's stored copy into RefPath.</summary>
        public void RestoreFTP(object state)
        {
            cRestore cRest = cRestoreClass;
            try
            {
                string sError = null;
                if (Fetch(cRest, cRest.SubFolder, cRest.StoreName, Manager.AppendBS(RefPath) + cRest.StoreName, false, ref sError))
                {
                    lock (mCol)
                    {
                        cRest.Status = RestoreStatus.DownloadPatchFinish;
                        DownloadDoneCount++;
                    }
                }
                else
                    FileFailed(cRest, sError, true);
            }
            finally
            {
                DownloadinProgress = false;
            }
        }

        /// <summary>Fetches the stored copy of the current file's base into PatchRefPath; the file's own copy comes next.</summary>
        public void RestoreBaseFTP(object state)
        {
            cRestore cRest = cRestoreClass;
            try
            {
                string sError = null;
                UpdateLocations(cRest.bSubFolder, cRest.bStoreName);
                if (Fetch(cRest, cRest.bSubFolder, cRest.bStoreName, Manager.AppendBS(PatchRefPath) + cRest.bStoreName, true, ref sError))
                {
                    lock (mCol)
                    {
                        cRest.Status = RestoreStatus.Idle;
                        mBaseFetched.Add(cRest);
                        BaseDownloadDoneCount++;
                    }
                }
                else
                {
                    lock (mCol)
                        BaseDownloadErrorCount++;
                    FileFailed(cRest, sError, true);
                }
            }
            finally
            {
                DownloadinProgress = false;
            }
        }

        private bool Fetch(cRestore cRest, string sSubFolder, string sStoreName, string sTarget, bool bBase, ref string sError)
        {
            cRest.Status = RestoreStatus.DownloadPatch;
            try
            {
                string sTargetFile = Manager.SystemPath(sTarget);
                Directory.CreateDirectory(Path.GetDirectoryName(sTargetFile));
                if (!bLocal && !bCloud)
                {
                    bool bDone = false;
                    DownloadFromServer(cRest, sSubFolder, sStoreName, sTarget, bBase, ref bDone, ref sError);
                    if (!bDone && sError == null)
                        sError = "The backup server is not a source of this program";
                    return bDone;
                }

                string sDir = bLocal ? LocalDir : CloudDir;
                if (bBase)
                {
                    cRest.BaseLocalFile = bLocal;
                    cRest.BaseCSFile = bCloud;
                }
                else
                {
                    cRest.LocalFile = bLocal;
                    cRest.CSFile = bCloud;
                }
                if (bLocal)
                    cRest.LocalPath = sDir;
                else
                    cRest.CloudPath = sDir;
                string sSource = StorePath(sDir ?? "", sSubFolder, sStoreName);
                if (string.IsNullOrEmpty(sDir) || !File.Exists(Manager.SystemPath(sSource)))
                {
                    sError = "Stored copy not found: " + sSource;
                    return false;
                }
                cRest.SubStatus = "Copying from " + sDir;
                CopyFile(Manager.SystemPath(sSource), sTargetFile, cRest, bBase);
                return true;
            }
            catch (Exception ex)
            {
                sError = ex.Message;
                return false;
            }
        }

        /// <summary>Copies a stored copy, the file's download progress following it. The source stays where it is.</summary>
        private static void CopyFile(string sSource, string sTarget, cRestore cRest, bool bBase)
        {
            byte[] buffer = new byte[65536];
            double dblDone = 0;
            using (FileStream from = File.OpenRead(sSource))
            using (FileStream to = File.Create(sTarget))
            {
                int n;
                while ((n = from.Read(buffer, 0, buffer.Length)) > 0)
                {
                    to.Write(buffer, 0, n);
                    dblDone += n;
                    if (bBase)
                        cRest.bDownloadCompleted = dblDone;
                    else
                        cRest.DownloadCompleted = dblDone;
                }
            }
        }

        /// <summary>A file restored: counted, and marked so that the window reports it restored (an Exchange entry, once
        /// extracted, waits for the Exchange restore to give it its outcome).</summary>
        internal void FileRestored(cRestore cRest)
        {
            lock (mCol)
            {
                cRest.Status = cRest.ExchangeItem != null ? RestoreStatus.ExtractPatch : RestoreStatus.ExtractPatchFinish;
                RestoreDoneCount++;
            }
        }

        /// <summary>A file that cannot be restored: an error with its reason, counted as not restored (and, when its
        /// copy could not be fetched, as a failed download, so the timer moves on).</summary>
        internal void FileFailed(cRestore cRest, string sError, bool bDownload)
        {
            Manager.WriteLog("Error restoring " + cRest.FileName + ": " + sError, (int)Manager.Log_Level.Log_Standard);
            lock (mCol)
            {
                cRest.Status = RestoreStatus.Error;
                cRest.SubStatus = sError;
                if (bDownload)
                    DownloadErrorCount++;
                RestoreErrorCount++;
            }
        }
    }
}
