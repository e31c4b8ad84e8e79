/*
 * Rebuilds a backup catalog from an encrypted, compressed backup, either from a local root folder
 * (Access) or from an FTP server followed by a SQL database restore. Both methods follow the same
 * path: find the latest backup folder, check whether its catalog is a patch, decrypt it, then
 * decompress it. For a patch, they then fetch, decrypt and decompress the base catalog named in
 * the %session$info.ini file. The Access method then merges base and patch with ApplyBitbackup,
 * while the SQL method passes them to objMan.RestoreDatabase. Both methods share state with the
 * frmMyServer combo box (the encryption method) and the form's progress counter, and write fixed
 * file names in the temp folder, so each rename and delete must happen in the order shown. Each
 * method returns the resulting file path, or the string "Error".
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Net.Sockets;
using Restore.UIControls;
using Xceed.Zip;
using Xceed.FileSystem;
using Dart.PowerTCP.Ftp;
using System.Security.Cryptography;

using ADODB;
using RBSysLibNet82;

namespace RBRestoreControl
{
    public partial class frmEncryptionKey : Form
    {
        #region Public vars
        /// <summary>
        /// Restores a catalog from a local root folder and returns the path of the usable catalog
        /// file in sTemPath, or "Error". cmbMethodIndex is the combo index, where 0 means try every
        /// method. chkTextKey and sEncrypKey go unchanged to every DecryptFile and DecompressFileDR
        /// call.
        /// </summary>
        public string DoServerDisaster_Access(string sTemPath, string sRootFolder, string sEncrypKey, bool chkTextKey, int cmbMethodIndex, string FTPTimeout, bool bForcePassie)
        {
            string sLatestFolder = null;
            string sBaseCatalog = null;
            string sLatest_MDB = null;
            string sTempPath = "";
            string sFile = null;
            bool bIsPatch = false;
            string sOutMdf = null;
            int cmbIndex = 0;
            string sPatchDecrypted = null;
            string sBaseEncrypted = null;
            string sBaseDecrypted = null;
            bool bChk = false;
            bool bDate = false;
            bool bRtn = false;
            int intEncryptionMethod = 0;

            // IncrementProgress gets rising values (10, 20, … 90) as each stage passes. The call
            // with 100 after the try/catch runs on success and on every error path.
            ProgressMax = 100;
            try
            {
                sTempPath = sTemPath;
                frmMyServer.cmbMethod.SelectedIndex = cmbMethodIndex;

                bool bookstatus = false;
                // A non-empty strOverrideRoot is passed as the starting folder to
                // GetLatestFolder_AccessNew. Otherwise the latest folder is searched under
                // sRootFolder. Both calls fill sLatest_MDB by ref, and a null folder leads to the
                // "Unable to get latest folder" branch.
                if ((rbManager.strOverrideRoot != null) && (rbManager.strOverrideRoot != ""))
                {
                    sLatestFolder = rbManager.strOverrideRoot;
                    sLatestFolder = GetLatestFolder_AccessNew(sRootFolder, ref sLatest_MDB, sLatestFolder);
                }
                else
                {
                    sLatestFolder = GetLatestFolder_Access(sRootFolder, ref sLatest_MDB);
                }
                IncrementProgress(10);
                if (sLatestFolder != null)
                {
                    rbManager.WriteLog("Calling DoServerDisaster_Access()..." + sTempPath, 0);
                    rbManager.WriteLog("Retreving catalog file from " + System.IO.Path.Combine(sRootFolder, sLatest_MDB), 0);
                    rbManager.WriteLog("strTempPath - " + sTempPath, 0);
                    rbManager.WriteLog("strLatestFolder - " + sLatestFolder, 0);
                    rbManager.WriteLog("Step 1 - " + this.bCancelled.ToString(), 0);

                    if (isPatch(sLatest_MDB) == true)
                    {
                        rbManager.WriteLog("Step 3 - Latest MDB : " + sLatest_MDB, 0);
                        bIsPatch = true;
                        sBaseCatalog = ReadBaseInfo(System.IO.Path.Combine(sLatestFolder, "%session$info.ini"));
                        rbManager.WriteLog("Base MDB" + sBaseCatalog, 0);

                        IncrementProgress(20);
                    }

                    // The temp folder must exist before any output is written. Every intermediate
                    // file below uses a fixed name in it, so a new run overwrites or deletes files
                    // left by the previous one.
                    if (System.IO.Directory.Exists(sTempPath) == false)
                        System.IO.Directory.CreateDirectory(sTempPath);

                    sOutMdf = System.IO.Path.Combine(sTempPath, "dec1backup.mdb");
                    if (Restore.UIControls.Manager.bsDRLog == true)
                    {
                        rbManager.WriteLog("Step 4 - Decrypted File" + sOutMdf, 0);
                    }

                    cmbIndex = frmMyServer.cmbMethod.SelectedIndex;
                    rbManager.WriteLog("Decrypting Patch Catalog...", 0);

                    rbManager.WriteLog("Step 5 - " + cmbIndex.ToString(), 0);

                    if (cmbIndex == 0)
                    {
                        for (int i = 1; i < frmMyServer.cmbMethod.Items.Count; i++)
                        {
                            if (i == 1) intEncryptionMethod = 0;
                            else intEncryptionMethod = i;

                            bRtn = rbManager.DecryptFile(sLatest_MDB, sOutMdf, sEncrypKey, intEncryptionMethod, chkTextKey, true);

                            if (bRtn == true)
                            {
                                rbManager.WriteLog("Patch Decryption successful", 0);
                                frmMyServer.cmbMethod.SelectedIndex = i;
                                cmbMethodIndex = intEncryptionMethod;
                                break;
                            }
                        }
                        // bChk marks that probing already ran, so the single decryption below is
                        // skipped. If every probe failed, bRtn is still false and flow reaches the
                        // decryption error branch.
                        bChk = true;
                    }
                    else
                    {
                        if (cmbIndex == 1) cmbMethodIndex = 0;
                        else cmbMethodIndex = cmbIndex;
                    }

                    // An explicit method gets exactly one DecryptFile call, and its result alone
                    // decides success.
                    if (bChk == false)
                    {
                        bRtn = rbManager.DecryptFile(sLatest_MDB, sOutMdf, sEncrypKey, cmbMethodIndex, chkTextKey, false);
                        rbManager.WriteLog("Patch Decryption successful.", 0);
                    }

                    if (Restore.UIControls.Manager.bsDRLog == true)
                    {
                        rbManager.WriteLog("Step 6 - Decryption : " + bRtn.ToString(), 0);
                    }

                    // The decrypted file is decompressed into backup.mdb. For a non-patch catalog,
                    // that file is already the final result.
                    if (bRtn == true)
                    {
                        IncrementProgress(30);
                        sPatchDecrypted = System.IO.Path.Combine(sTempPath, "backup.mdb");

                        rbManager.WriteLog("Decompressing Patch Catalog...", 0);
                        bDate = DecompressFileDR(sOutMdf, sPatchDecrypted, sEncrypKey, chkTextKey, false);
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("Step 7 - Decompress : " + bDate.ToString(), 0);
                        }
                        if (bDate == true)
                        {
                            IncrementProgress(50);
                            rbManager.WriteLog("Patch Decompression successful.", 0);
                            // The decompressed patch is renamed to backup-patch.mdb before the
                            // base is decompressed. This frees the name backup.mdb for the base
                            // output, which would otherwise overwrite the patch.
                            if (bIsPatch == true)
                            {
                                sPatchDecrypted = File_Rename(sPatchDecrypted, System.IO.Path.Combine(sTempPath, "backup-patch.mdb"));

                                if (sBaseCatalog == null) sBaseCatalog = sUnZipFile;

                                // The base catalog name is resolved against sRootFolder, not
                                // against the latest folder that held the session info.
                                sBaseCatalog = System.IO.Path.Combine(sRootFolder, sBaseCatalog);
                                if (System.IO.File.Exists(sBaseCatalog) == true)
                                {
                                    rbManager.WriteLog("Decrypting Base Catalog...", 0);
                                    sBaseEncrypted = System.IO.Path.Combine(sTempPath, "dec2backup.mdb");

                                    // The base is decrypted into dec2backup.mdb using the method
                                    // number already chosen for the patch, with no probing. A base
                                    // encrypted with a different method therefore fails here.
                                    if (rbManager.DecryptFile(sBaseCatalog, sBaseEncrypted, sEncrypKey, cmbMethodIndex, chkTextKey, false) == true)
                                    {
                                        IncrementProgress(60);
                                        rbManager.WriteLog("Decrypting base file successful.", 0);

                                        sBaseDecrypted = System.IO.Path.Combine(sTempPath, "backup.mdb");

                                        rbManager.WriteLog("Decompressing Base Catalog...", 0);
                                        bDate = DecompressFileDR(sBaseEncrypted, sBaseDecrypted, sEncrypKey, chkTextKey, true);

                                        if (bDate == true)
                                        {
                                            IncrementProgress(70);

                                            rbManager.WriteLog("Decompressiin base file successful.", 0);
                                            sBaseDecrypted = File_Rename(sBaseDecrypted, System.IO.Path.Combine(sTempPath, "backup-base.mdb"));

                                            string bitbackup = System.IO.Path.Combine(sTempPath, "backup.mdb");
                                            if (System.IO.File.Exists(bitbackup) == true)
                                                System.IO.File.Delete(bitbackup);

                                            rbManager.WriteLog("Applying base and patch file...", 0);
                                            // ApplyBitbackup takes the decompressed base and patch
                                            // and writes their combination to bitbackup. Its
                                            // boolean result decides between success and the
                                            // integration error.
                                            bDate = ApplyBitbackup(sBaseDecrypted, sPatchDecrypted, bitbackup);

                                            if (bDate == true)
                                            {
                                                IncrementProgress(90);
                                                sFile = System.IO.Path.Combine(sTempPath, "backup.mdb");
                                            }
                                            else
                                            {
                                                // Each failure branch follows the same pattern: set
                                                // sFile to "Error", log, show a message box, then
                                                // call ShowDisplay(true). Callers detect failure by
                                                // comparing the return value to "Error".
                                                sFile = "Error";
                                                rbManager.WriteLog("Error in integrating catalog file, delete files in your temp path and try again..", 0);
                                                System.Windows.Forms.MessageBox.Show("Error in integrating catalog file, delete files in your temp path and try again", "BitBackup", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                                ShowDisplay(true);
                                            }
                                        }
                                        else
                                        {
                                            sFile = "Error";
                                            rbManager.WriteLog("Error in decompressing base catalog file, delete files in your temp path and try again", 0);
                                            System.Windows.Forms.MessageBox.Show("Error in decompressing base catalog file, delete files in your temp path and try again", "Decompression", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            ShowDisplay(true);
                                        }
                                    }
                                    else
                                    {
                                        sFile = "Error";
                                        rbManager.WriteLog("Error in decrypting base catalog file, Please enter the correct Encryption Key and Method", 0);
                                        System.Windows.Forms.MessageBox.Show("Error in decrypting base catalog file, Please enter the correct Encryption Key and Method", "Decryption", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                        ShowDisplay(true);
                                    }
                                }
                                else
                                {
                                    sFile = "Error";
                                    rbManager.WriteLog("Base Catalog File not found", 0);
                                    System.Windows.Forms.MessageBox.Show("Base Catalog File not found", "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    ShowDisplay(true);
                                }
                            }
                            else
                            {
                                IncrementProgress(90);
                                sFile = sPatchDecrypted;
                            }
                        }
                        else
                        {
                            sFile = "Error";
                            rbManager.WriteLog("Error in decompressing catalog file, delete files in your temp path and try again", 0);
                            System.Windows.Forms.MessageBox.Show("Error in decompressing catalog file, delete files in your temp path and try again", "Decompression", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            ShowDisplay(true);
                        }
                    }
                    else
                    {
                        sFile = "Error";
                        rbManager.WriteLog("Error in decrypting catalog file, Please enter the correct Encryption Key and Method", 0);
                        System.Windows.Forms.MessageBox.Show("Error in decrypting catalog file, Please enter the correct Encryption Key and Method", "Decryption", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        ShowDisplay(true);
                    }
                }
                else
                {
                    sFile = "Error";
                    rbManager.WriteLog("Unable to get latest folder", 0);
                    // bLocalFailureStep2 is set only on this branch, recording for the rest of the
                    // form that no latest folder was found.
                    bLocalFailureStep2 = true;
                    System.Windows.Forms.MessageBox.Show("Unable to get latest folder", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    ShowDisplay(true);
                }
            }
            catch (Exception ex)
            {
                // Any exception in the steps above, including file I/O during renames and deletes,
                // ends as "Error" with a message box.
                sFile = "Error";
                rbManager.WriteLog("Error in DoServerDisaster_Access(): " + ex.Message.ToString(), 0);
                System.Windows.Forms.MessageBox.Show("Error: " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                ShowDisplay(true);
            }
            IncrementProgress(100);
            // The return value is never null. A path that left sFile unset is reported as "Error".
            if (sFile == null)
            {
                sFile = "Error";
            }
            return sFile;
        }

        /// <summary>
        /// Downloads the latest catalog over FTP, decrypts and decompresses it, and for a patch
        /// also the base catalog. It then restores them into the SQL database named by the DB*
        /// arguments using SQLdataFile. It returns the restored file path, or "Error". FTPUrl,
        /// Port, Username, Password and AccGroup are stored on the form before login.
        /// </summary>
        public string DoDisaster_SQL(string sTemPath, string sRootFolder, string sEncrypKey, bool chkTextKey, int cmbMethodIndex, string FTPTimeout, bool bForcePassie, string FTPUrl, string Port, string Username, string Password, string AccGroup, string DBServer, string DBDatabase, string DBUser, string DBPass, string SQLdataFile)
        {
            string sLatestFolder = null;
            string sBaseCatalog = null;
            string sLatest_SQL = null;
            string sTempPath = "";
            string sFile = null;
            bool bIsPatch = false;
            string sOutMdf = null;
            int cmbIndex = 0;
            string sPatchDecrypted = null;
            string sBaseEncrypted = null;
            string sBaseDecrypted = null;
            bool bChk = false;
            bool bMethodChk = false;
            bool bDate = false;
            bool bRtn = false;
            bool IsLatestDir = false;
            int intEncryptionMethod = 0;
            frmEncryptionKey frmEK = new frmEncryptionKey();

            ProgressMax = 100;
            // The temp path is written into frmMyServer.txtTempLocation. The download paths below
            // are built from that text box, while decryption and decompression outputs use
            // sTempPath, which holds the same value.
            frmMyServer.txtTempLocation.Text = sTemPath;
            sTempPath = frmMyServer.txtTempLocation.Text;
            try
            {
                sTempPath = sTemPath;
                frmMyServer.cmbMethod.SelectedIndex = cmbMethodIndex;
                rbManager.WriteLog("Calling DoDisaster_SQL()...", 0);
                // A new FTP client and the connection values are placed in form fields before
                // DoLogin_DR runs. DoLogin_DR takes only the passive flag, the timeout and the ref
                // flag as arguments.
                ftpClient = new Dart.PowerTCP.Ftp.Ftp();
                this.strFTPURL = FTPUrl;
                this.strFTPPort = Port;
                this.sUsername = Username;
                this.sPassword = Password;
                this.sAccount = AccGroup;

                bool bWebRestoreInitialStageIsLatestDir = false;

                // DoLogin_DR returns whether login succeeded, and through ref whether the
                // latest-folder stage may proceed. A failed login goes to the "No Connection"
                // branch. A successful login with the flag false goes to the not-authorized
                // branch, which logs out.
                bChk = DoLogin_DR(true, ref bWebRestoreInitialStageIsLatestDir, FTPTimeout, bForcePassie);
                IncrementProgress(10);

                if (Restore.UIControls.Manager.bsDRLog == true)
                {
                    rbManager.WriteLog("Login - " + bChk.ToString(), 0);
                }

                if (bChk == true)
                {

                    if (bWebRestoreInitialStageIsLatestDir == true)
                    {
                        if ((rbManager.strOverrideRoot != null) && (rbManager.strOverrideRoot != ""))
                        {
                            sLatestFolder = rbManager.strOverrideRoot;
                            // Like the Access method, a non-empty strOverrideRoot is passed as the
                            // starting folder; otherwise the default lookup is used. Both fill
                            // sLatest_SQL by ref with the catalog's name in the remote folder.
                            sLatestFolder = GetServerLatestFolderDRNew(ref sLatest_SQL, sLatestFolder);
                        }
                        else
                        {
                            sLatestFolder = GetServerLatestFolderDR(ref sLatest_SQL);
                        }

                        IncrementProgress(20);

                        if (sLatestFolder != null)
                        {
                            rbManager.WriteLog("strLatestMDF - " + sLatest_SQL, 0);

                            rbManager.WriteLog("Calling DoDisaster_SQL()..." + sTempPath, 0);
                            rbManager.WriteLog("strTempPath - " + sTempPath, 0);
                            rbManager.WriteLog("strLatestFolder - " + sLatestFolder, 0);
                            rbManager.WriteLog("Step 1 - " + this.bCancelled.ToString(), 0);

                            rbManager.WriteLog("Downloading Latest Catalog", 0);

                            // The catalog is downloaded into the temp location under its own name.
                            // On success, sLatest_SQL is replaced with that local full path, so
                            // isPatch, DecryptFile and the later delete all work on the local
                            // copy.
                            bChk = DlFile(System.IO.Path.Combine(frmMyServer.txtTempLocation.Text, sLatest_SQL), sLatest_SQL, sLatestFolder);
                            rbManager.WriteLog("Downloading Latest Catalog - rtn - " + bChk.ToString(), 0);
                            if (bChk == true)
                            {
                                IncrementProgress(30);
                                sLatest_SQL = System.IO.Path.Combine(frmMyServer.txtTempLocation.Text, sLatest_SQL);
                                rbManager.WriteLog("Step 3 - Latest MDF : " + sLatest_SQL, 0);

                                if (isPatch(sLatest_SQL) == true)
                                {
                                    bIsPatch = true;

                                    rbManager.WriteLog("Downloading Session File...", 0);
                                    // The session info file is downloaded, read for the base name
                                    // and then deleted, so it does not remain in the temp folder.
                                    bChk = DlFile(System.IO.Path.Combine(frmMyServer.txtTempLocation.Text, "%session$info.ini"), "%session$info.ini", sLatestFolder);
                                    rbManager.WriteLog("Downloading Session Info - rtn - " + bChk.ToString(), 0);

                                    if (bChk == true)
                                    {
                                        rbManager.WriteLog("Calling ReadBaseInfo()...", 0);
                                        sBaseCatalog = ReadBaseInfo(System.IO.Path.Combine(frmMyServer.txtTempLocation.Text, "%session$info.ini"));
                                        rbManager.WriteLog("strBaseMDF : " + sBaseCatalog.ToString(), 0);
                                        if (System.IO.File.Exists(System.IO.Path.Combine(frmMyServer.txtTempLocation.Text, "%session$info.ini")))
                                            System.IO.File.Delete(System.IO.Path.Combine(frmMyServer.txtTempLocation.Text, "%session$info.ini"));
                                        // The session value holds a remote folder and a file name
                                        // separated by '/'. For example, "base/cat.rbsql" gives
                                        // strFTPPath "base" and sBaseCatalog "cat.rbsql", which is
                                        // downloaded from folder "base" into temp\cat.rbsql.
                                        String[] arrBaseCatalog = sBaseCatalog.Split(new Char[] { '/' });
                                        string strFTPPath = null;

                                        if (arrBaseCatalog.Length > 0)
                                        {
                                            //separation of folder and file name
                                            strFTPPath = arrBaseCatalog[0];
                                            sBaseCatalog = arrBaseCatalog[1];
                                        }

                                        rbManager.WriteLog("Downloading Patch Catalog...", 0);
                                        bChk = DlFile(System.IO.Path.Combine(frmMyServer.txtTempLocation.Text, sBaseCatalog), sBaseCatalog, strFTPPath);
                                        if (bChk == true)
                                            IsLatestDir = true;

                                        sBaseCatalog = System.IO.Path.Combine(frmMyServer.txtTempLocation.Text, sBaseCatalog);
                                    }
                                }

                                // dec1backup.mdf receives the decrypted but still compressed
                                // catalog, matching dec1backup.mdb in the Access method.
                                sOutMdf = System.IO.Path.Combine(sTempPath, "dec1backup.mdf");

                                IncrementProgress(40);
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("Step 4 - Decrypted File" + sOutMdf, 0);
                                }

                                cmbIndex = frmMyServer.cmbMethod.SelectedIndex;
                                rbManager.WriteLog("Decrypting Catalog...", 0);

                                rbManager.WriteLog("Step 5 - " + cmbIndex.ToString(), 0);
                                // Uses the same index-to-method mapping and probing as the Access
                                // method, with bMethodChk marking that probing ran. If no probe
                                // succeeds, bRtn stays false and the decryption error branch is
                                // taken.
                                if (cmbIndex == 0)
                                {
                                    for (int i = 1; i < frmMyServer.cmbMethod.Items.Count; i++)
                                    {
                                        if (i == 1) intEncryptionMethod = 0;
                                        else intEncryptionMethod = i;

                                        bRtn = rbManager.DecryptFile(sLatest_SQL, sOutMdf, sEncrypKey, intEncryptionMethod, chkTextKey, true);

                                        if (bRtn == true)
                                        {
                                            rbManager.WriteLog("Decryption successful", 0);
                                            frmMyServer.cmbMethod.SelectedIndex = i;
                                            cmbMethodIndex = intEncryptionMethod;
                                            break;
                                        }
                                    }
                                    bMethodChk = true;
                                }
                                else
                                {
                                    if (cmbIndex == 1) cmbMethodIndex = 0;
                                    else cmbMethodIndex = cmbIndex;
                                }

                                if (bMethodChk == false)
                                {
                                    bRtn = rbManager.DecryptFile(sLatest_SQL, sOutMdf, sEncrypKey, cmbMethodIndex, chkTextKey, false);
                                    rbManager.WriteLog("Decryption successful.", 0);
                                }

                                IncrementProgress(50);

                                rbManager.WriteLog("Step 6 - " + bRtn.ToString(), 0);
                                if (bRtn == true)
                                {
                                    // Once decryption succeeds, the downloaded encrypted catalog
                                    // is deleted. The decrypted copy in dec1backup.mdf stays as
                                    // the input to decompression.
                                    if (System.IO.File.Exists(sLatest_SQL))
                                        System.IO.File.Delete(sLatest_SQL);

                                    // rbbackup.baksql is the decompression target for both the
                                    // patch and the base. It is deleted before each use so each
                                    // decompression writes a fresh file.
                                    sPatchDecrypted = System.IO.Path.Combine(sTempPath, "rbbackup.baksql");

                                    if (System.IO.File.Exists(sPatchDecrypted))
                                        System.IO.File.Delete(sPatchDecrypted);

                                    rbManager.WriteLog("Decompressing Catalog...", 0);

                                    bDate = DecompressFileDR(sOutMdf, sPatchDecrypted, sEncrypKey, chkTextKey, false);

                                    IncrementProgress(60);

                                    if (bDate == true)
                                    {

                                        if (bIsPatch == true)
                                        {
                                            // The rename source is the form field strDecompFile,
                                            // not the local sPatchDecrypted. The result becomes
                                            // rbbackup-patch.rbsql, which frees rbbackup.baksql
                                            // for the base.
                                            sPatchDecrypted = File_Rename(strDecompFile, System.IO.Path.Combine(sTempPath, "rbbackup-patch.rbsql"));

                                            if (Restore.UIControls.Manager.bsDRLog == true)
                                            {
                                                rbManager.WriteLog("strPatchDecompressedFile" + sPatchDecrypted, 0);
                                            }

                                            if (sBaseCatalog == null) sBaseCatalog = sUnZipFile;

                                            if (System.IO.File.Exists(sBaseCatalog) == true)
                                            {
                                                rbManager.WriteLog("Decrypting Base Catalog...", 0);
                                                sBaseEncrypted = System.IO.Path.Combine(sTempPath, "dec2backup.mdf");

                                                // The base is decrypted with the method chosen for
                                                // the patch. After success, its downloaded encrypted
                                                // copy is deleted.
                                                if (rbManager.DecryptFile(sBaseCatalog, sBaseEncrypted, sEncrypKey, cmbMethodIndex, chkTextKey, false) == true)
                                                {
                                                    if (System.IO.File.Exists(sBaseCatalog))
                                                        System.IO.File.Delete(sBaseCatalog);

                                                    rbManager.WriteLog("Decrypting base file successful.", 0);

                                                    sBaseDecrypted = System.IO.Path.Combine(sTempPath, "rbbackup.baksql");

                                                    rbManager.WriteLog("Decompressing Base Catalog...", 0);

                                                    if (System.IO.File.Exists(sBaseDecrypted))
                                                        System.IO.File.Delete(sBaseDecrypted);

                                                    bDate = DecompressFileDR(sBaseEncrypted, sBaseDecrypted, sEncrypKey, chkTextKey, true);
                                                    IncrementProgress(70);
                                                    if (bDate == true)
                                                    {
                                                        // The decompressed base becomes rbbackup-base.rbsql,
                                                        // and the leftover rbbackup.baksql is then removed.
                                                        // At this point the temp folder holds the separate
                                                        // base and patch files that RestoreDatabase expects.
                                                        sBaseDecrypted = File_Rename(sBaseDecrypted, System.IO.Path.Combine(sTempPath, "rbbackup-base.rbsql"));
                                                        if (Restore.UIControls.Manager.bsDRLog == true)
                                                        {
                                                            rbManager.WriteLog("strBaseDecompressedFile" + sBaseDecrypted, 0);
                                                        }
                                                        string rbbackup = System.IO.Path.Combine(sTempPath, "rbbackup.baksql");

                                                        if (System.IO.File.Exists(rbbackup) == true)
                                                            System.IO.File.Delete(rbbackup);
                                                        if (bDate == true)
                                                        {
                                                            string DBServerStr = DBServer;
                                                            string DBDatabasestr = DBDatabase;
                                                            string DBUserstr = DBUser;
                                                            string DBPassstr = DBPass;

                                                            // RestoreDatabase receives the base and patch paths
                                                            // plus the server, database, user, password and data
                                                            // file values. On success, the base path is
                                                            // returned, and WriteRegistry runs only when
                                                            // Manager.sCommArg equals "DR".
                                                            if (objMan.RestoreDatabase(sBaseDecrypted, sPatchDecrypted, DBServerStr, DBDatabasestr, DBUserstr, DBPassstr, SQLdataFile) == true)
                                                            {

                                                                IncrementProgress(95);
                                                                sFile = sBaseDecrypted;
                                                                if (Restore.UIControls.Manager.sCommArg == "DR")
                                                                {
                                                                    WriteRegistry();
                                                                }



                                                            }
                                                            else
                                                            {
                                                                sFile = "Error";
                                                                rbManager.WriteLog("Error in integrating catalog file, delete files in your temp path and try again...", 0); setDisplayText("Error in integrating catalog file, delete files in your temp path and try again.");
                                                                System.Windows.Forms.MessageBox.Show("Error in integrating catalog file, delete files in your temp path and try again", "BitBackup", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                                                ShowDisplay(true);

                                                            }

                                                        }
                                                        else
                                                        {
                                                            sFile = "Error";
                                                            rbManager.WriteLog("Error in integrating catalog file, delete files in your temp path and try again....", 0);
                                                            System.Windows.Forms.MessageBox.Show("Error in integrating catalog file, delete files in your temp path and try again", "BitBackup", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                                            ShowDisplay(true);
                                                        }

                                                    }
                                                    else
                                                    {
                                                        sFile = "Error";
                                                        rbManager.WriteLog("Error in decompressing base catalog file, delete files in your temp path and try again", 0);
                                                        System.Windows.Forms.MessageBox.Show("Error in decompressing base catalog file, delete files in your temp path and try again", "Decompression", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                                        ShowDisplay(true);
                                                    }
                                                }
                                                else
                                                {
                                                    // This branch leaves sFile unset, so the null check
                                                    // after the try/catch turns the result into "Error".
                                                    // ShowDisplay(true) is called on both frmEK and this
                                                    // form.
                                                    frmEK.ShowDisplay(true);
                                                    rbManager.WriteLog("Error in decrypting base catalog file, Please enter the correct Encryption Key and Method", 0);
                                                    System.Windows.Forms.MessageBox.Show("Error in decrypting base catalog file, Please enter the correct Encryption Key and Method", "Decryption", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                                    ShowDisplay(true);
                                                }
                                            }
                                            else
                                            {
                                                sFile = "Error";
                                                rbManager.WriteLog("Base catalog file doesn't exists", 0);
                                                System.Windows.Forms.MessageBox.Show("Base Catalog File not found", "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                                ShowDisplay(true);
                                            }
                                        }
                                        else
                                        {
                                            // A non-patch catalog is restored alone: the
                                            // decompressed file is passed as the first path with
                                            // an empty patch path, and that path is returned on
                                            // success.
                                            string DBServerStr = DBServer;
                                            string DBDatabasestr = DBDatabase;
                                            string DBUserstr = DBUser;
                                            string DBPassstr = DBPass;

                                            IncrementProgress(70);

                                            if (objMan.RestoreDatabase(sPatchDecrypted, "", DBServerStr, DBDatabasestr, DBUserstr, DBPassstr, SQLdataFile) == true)
                                            {
                                                sFile = sPatchDecrypted;
                                                IncrementProgress(95);
                                                if (Restore.UIControls.Manager.sCommArg == "DR")
                                                {
                                                    WriteRegistry();
                                                }
                                            }
                                            else
                                            {
                                                sFile = "Error";
                                                rbManager.WriteLog("Error in integrating catalog file, delete files in your temp path and try again", 0);
                                                setDisplayText("Error in integrating catalog file, delete files in your temp path and try again.");
                                                System.Windows.Forms.MessageBox.Show("Error in integrating catalog file, delete files in your temp path and try again", "BitBackup", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                                ShowDisplay(true);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        sFile = "Error";
                                        rbManager.WriteLog("Error in decompressing catalog file, delete files in your temp path and try again", 0);
                                        System.Windows.Forms.MessageBox.Show("Error in decompressing catalog file, delete files in your temp path and try again", "Decompression", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                        ShowDisplay(true);
                                    }
                                }
                                else
                                {
                                    sFile = "Error";
                                    rbManager.WriteLog("Error in decrypting catalog file, Please enter the correct Encryption Key and Method", 0);
                                    System.Windows.Forms.MessageBox.Show("Error in decrypting catalog file, Please enter the correct Encryption Key and Method", "Decryption", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    ShowDisplay(true);
                                }

                            }
                        }
                        else
                        {
                            sFile = "Error";
                            rbManager.WriteLog("Unable to get latest folder", 0);
                            System.Windows.Forms.MessageBox.Show("Unable to get latest folder.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            // This branch calls setDisplayText instead of ShowDisplay.
                            setDisplayText("Unable to get latest folder.");
                        }
                    }
                    else
                    {
                        sFile = "Error";

                        System.Windows.Forms.MessageBox.Show("The server is not authrorized to run the Restore Agent, Please contact your provider.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        rbManager.WriteLog("The server is not authrorized to run the Restore Agent, Please contact your provider.", 0);
                        rbManager.WriteLog("Logging out...", 0);
                        // After the not-authorized message is logged and shown, Logout closes the
                        // FTP session that DoLogin_DR opened.
                        Logout();
                    }
                }
                else
                {
                    // The message wording depends on the form field bWebRestoreInitialStage: one
                    // asks for a different key file, the other for a check of the server address
                    // and port.
                    if (bWebRestoreInitialStage == true)
                        System.Windows.Forms.MessageBox.Show("Connection to Server could not be Established, Please try a different key file.", "No Connection", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    else
                        System.Windows.Forms.MessageBox.Show("Connection to Server could not be Established, Please check the Server Address and Port by clicking on the Advanced button.", "No Connection", MessageBoxButtons.OK, MessageBoxIcon.Error);

                    ShowDisplay(true);

                    sFile = "Error";
                }
            }
            catch (Exception ex)
            {
                // Any exception, such as an FTP, file or database error, ends as "Error" with the
                // exception's message shown.
                sFile = "Error";
                rbManager.WriteLog("Error in DoDisaster_SQL() - " + ex.Message.ToString(), 0);
                System.Windows.Forms.MessageBox.Show("Error: " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                ShowDisplay(true);
            }
            // Progress is brought to 100 and a null sFile becomes "Error", so the caller always
            // receives a path or "Error".
            IncrementProgress(100);
            if (sFile == null)
            {
                sFile = "Error";
            }
            return sFile;
        }
        #endregion
    }
}
