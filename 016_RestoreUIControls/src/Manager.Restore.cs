using System;
using System.IO;

namespace Restore.UIControls
{
    /// <summary>
    /// The restore engine's extract side: ProcessRestore turns the stored copy of one marked file, fetched into
    /// RefPath (and its base, for a patch, into PatchRefPath), back into the file at its original path or under the
    /// chosen restore location. A stored copy is the file, zipped (or not, when the backup set stores without
    /// compression), encrypted with the file's EncryptMethod under the user's key; a patch is applied to its base
    /// by the patch engine (PWCE2A).
    /// </summary>
    public partial class Manager
    {
        /// <summary>The encryption key the user gave the restore program, and whether it is text (else hex).</summary>
        public static string EncryptionKey { get; set; }
        public static bool TextKey { get; set; }

        /// <summary>What the patch engine's status is once a patch is applied.</summary>
        private const long PatchApplied = 100;

        /// <summary>Plug-in items (Exchange, SQL Server, system state, full image, SharePoint, VMs) and permission files
        /// go their own ways: sets bHandled when it restores cRest from its unpacked copy sFile.</summary>
        partial void RestorePlugIn(cRestore cRest, string sFile, ref bool bHandled, ref string sError);

        /// <summary>Decrypts, unpacks, patches and writes CRestoreClass; sets its Status, ExtractCompleted and the counters.</summary>
        public void ProcessRestore(object state)
        {
            cRestore cRest = CRestoreClass;
            string sWork = AppendBS(AppendBS(cRestoreList.RefPath) + "Extract") + cRest.RcdID;
            string sError = null;
            try
            {
                Directory.CreateDirectory(SystemPath(sWork));
                cRest.SubStatus = "Decrypting";
                string sFile = Unpack(AppendBS(cRestoreList.RefPath) + cRest.StoreName, cRest.EncryptMethod, AppendBS(sWork) + "file", ref sError);
                if (sFile != null && cRest.PatchType == 2)
                {
                    cRest.SubStatus = "Applying patch";
                    sFile = ApplyPatch(cRest, sFile, sWork, ref sError);
                }
                if (sFile != null)
                {
                    bool bHandled = false;
                    RestorePlugIn(cRest, sFile, ref bHandled, ref sError);
                    if (!bHandled && sError == null)
                    {
                        if (!string.IsNullOrEmpty(cRest.PlugIn))
                            sError = "The " + cRest.PlugIn + " restore is not part of this program";
                        else
                            WriteFile(cRest, sFile);
                    }
                }
            }
            catch (Exception ex)
            {
                sError = ex.Message;
            }
            finally
            {
                try
                {
                    Directory.Delete(SystemPath(sWork), true);
                    if (DeleteCompressedFiles)
                        File.Delete(SystemPath(AppendBS(cRestoreList.RefPath) + cRest.StoreName));
                }
                catch (Exception)
                {
                }
            }
            if (sError == null)
            {
                WriteLog("Restored " + cRest.FileName, (int)Log_Level.Log_Detailed);
                cRestoreList.FileRestored(cRest);
            }
            else
                cRestoreList.FileFailed(cRest, sError, false);
            cRest.ExtractinProgress = false;
        }

        /// <summary>
        /// Decrypts a stored copy with the method given and unzips it when it is an archive: returns the plain file
        /// (made under sWork), or null with the reason in sError.
        /// </summary>
        private static string Unpack(string sStored, int iEncryptMethod, string sWork, ref string sError)
        {
            string sStoredFile = SystemPath(sStored);
            if (!File.Exists(sStoredFile))
            {
                sError = "Stored copy not found: " + sStored;
                return null;
            }
            Directory.CreateDirectory(SystemPath(sWork));
            string sDecrypted = Path.Combine(SystemPath(sWork), Path.GetFileName(sStoredFile) + ".dec");
            if (!DecryptFile(sStoredFile, sDecrypted, EncryptionKey, iEncryptMethod, TextKey, false))
            {
                sError = "The stored copy does not decrypt with this key (method " + iEncryptMethod + ")";
                return null;
            }
            if (!IsZip(sDecrypted))
                return sDecrypted;

            string sFolder = Path.Combine(SystemPath(sWork), "unzip");
            Directory.CreateDirectory(sFolder);
            string sZipKey = TextKey ? CheckandAddKeyLength(EncryptionKey, iEncryptMethod) : ConvertKeytoText(EncryptionKey);
            string sEntry = null, sBasePath = null, sZipError = null;
            if (!DecompressFile(sDecrypted, sFolder, sZipKey, ref sEntry, ref sBasePath, ref sZipError) || sEntry == null)
            {
                sError = "The stored copy does not unpack: " + sZipError;
                return null;
            }
            return Path.Combine(sFolder, sEntry);
        }

        private static bool IsZip(string sFile)
        {
            byte[] head = new byte[4];
            using (FileStream fs = File.OpenRead(sFile))
                if (fs.Read(head, 0, 4) < 4)
                    return false;
            return head[0] == 'P' && head[1] == 'K' && ((head[2] == 3 && head[3] == 4) || (head[2] == 5 && head[3] == 6));
        }

        /// <summary>Applies the patch sPatch to the file's base: the client's reference copy when it is there, else the
        /// base's stored copy fetched into PatchRefPath. Returns the patched file, or null with the reason.</summary>
        private string ApplyPatch(cRestore cRest, string sPatch, string sWork, ref string sError)
        {
            string sBase;
            if (cRest.bBaseExists && File.Exists(SystemPath(cRest.BasePatchName)))
                sBase = SystemPath(cRest.BasePatchName);
            else
                sBase = Unpack(AppendBS(cRestoreList.PatchRefPath) + cRest.bStoreName, cRest.bEncryptMethod, AppendBS(sWork) + "base", ref sError);
            if (sBase == null)
                return null;
            cRest.bExtractCompleted = new FileInfo(sBase).Length;

            string sPatched = Path.Combine(SystemPath(sWork), "patched");
            RestoreUIControl.PwaEnableThreadMode(0);
            RestoreUIControl.PwaApplyPatch(sPatch, sBase, sPatched);
            long lStatus = RestoreUIControl.PwaGetRunningStatus();
            if (lStatus != PatchApplied || !File.Exists(sPatched))
            {
                sError = "The patch does not apply to its base (patch engine status " + lStatus + ")";
                return null;
            }
            return sPatched;
        }

        /// <summary>Writes the restored file to its original path, or under the restore location (DestPath) with its
        /// folders below the drive.</summary>
        private void WriteFile(cRestore cRest, string sFile)
        {
            string sDest = cRest.FileName;
            if (!string.IsNullOrEmpty(DestPath))
            {
                string sBelowRoot = sDest.Length > 1 && sDest[1] == ':' ? sDest.Substring(2) : sDest;
                sDest = AppendBS(DestPath) + sBelowRoot.TrimStart('\\', '/');
            }
            sDest = SystemPath(sDest);
            Directory.CreateDirectory(Path.GetDirectoryName(sDest));
            File.Copy(sFile, sDest, true);
            cRest.ExtractCompleted = new FileInfo(sDest).Length;
        }

        /// <summary>A path as the code writes it (joined with '\', a drive letter first) as a path of this system.</summary>
        public static string SystemPath(string sPath)
        {
            if (Path.DirectorySeparatorChar == '\\' || sPath == null)
                return sPath;
            sPath = sPath.Replace('\\', '/');
            return sPath.Length > 1 && sPath[1] == ':' ? sPath.Substring(2) : sPath;
        }
    }
}
