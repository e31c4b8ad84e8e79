/*
 * Restores a backup catalog either from a local root folder or from an FTP server, and checks the
 * form's input before that. DoDisaster and DoServerDisaster each find the newest catalog
 * (GetLatestFolder scans subfolders on disk, GetServerLatestFolder walks FTP listings), decrypt it
 * to dec1backup.mdb in the temp folder and decompress it to backup.mdb. When the catalog is a
 * patch, a base catalog named in a session info file is also decrypted and decompressed, then
 * passed with the patch to ApplyBitbackup, whose output path is backup.mdb. Both restore paths
 * share the bCancelled flag, the progress bar, and the temp location and method combo on
 * frmMyServer. Each returns the final catalog path, or null after showing a message. ValidateInput
 * checks and stores the local or FTP settings and creates the temp folder when it is missing.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Security.Cryptography;
using System.Net.NetworkInformation;
using Microsoft.Win32;

using Dart.PowerTCP.Ftp;

using Restore.UIControls;

namespace RBRestoreControl
{
	public partial class frmEncryptionKey : System.Windows.Forms.Form
	{
        #region Disaster Recovery Methods

        /// <summary>
        /// Local restore. Returns the path of the usable catalog in the temp folder (backup.mdb),
        /// or null on cancel or any failure. Each failure branch shows a message and calls
        /// ShowDisplay(true) instead of throwing, and exceptions raised inside are caught and shown
        /// the same way. The key text and the chkText state go unchanged to every decrypt and
        /// decompress call.
        /// </summary>
        public string DoDisaster()
        {
            string strFinalPath=null;
            string strLatestFolder=null;
            string strLatestMDB=null;
            string strTempPath = txtTemp.Text;
            string strCatalogFile = null;
            bool bPatch = false;
            string strBackupMDB = null;
            int intMethodIndex = 0;
            string strCatalogBase = null;
            string strCatalogFinal = null;
            string strCatalogTemp = null;
            
            bool bDec = false;
            bool bUnZip = false;

            bool bDetmDBySuccess=false;
            int intDetmD=0;

            try
            {
                // All intermediate files (dec1backup.mdb, dec2backup.mdb, backup.mdb and the
                // renamed patch and base copies) go in the temp location set on frmMyServer, which
                // replaces the txtTemp value read above.
                strTempPath = frmMyServer.txtTempLocation.Text;
                // strLatestMDB comes back as the newest catalog's full path and the return value
                // is its folder. Null means nothing was found, and GetLatestFolder has already
                // told the user why.
                strLatestFolder = GetLatestFolder(txtRoot.Text,ref strLatestMDB);

                Manager.WriteLog("Calling DoDisaster()..." + strTempPath, 0);
                Manager.WriteLog("Retreving catalog file from " + System.IO.Path.Combine(txtRoot.Text,strLatestMDB), 0);

                Manager.WriteLog("strTempPath - " + strTempPath, 0);
                Manager.WriteLog("strLatestFolder - " + strLatestFolder, 0);
                                
                Manager.WriteLog("Step 1 - " + bCancelled.ToString(), 0);
                // A cancel at this point happens before any file is written, so the form just
                // closes and no path is returned.
                if(bCancelled)
                {
                    this.Close();
                    return null;
                }
                Manager.WriteLog("Step 2 - " + strLatestFolder, 0);
                if (strLatestFolder != null)
                {
                    setDisplayText("Decrypting Catalog...");
                    // For a patch catalog, the base catalog name is read now from the session info
                    // file in the same folder; the base step further down uses it once the patch
                    // has been decompressed.
                    if (isPatch(strLatestMDB))
                    {
                        Manager.WriteLog("Step 3 - " + strLatestMDB, 0);
                        bPatch = true;
                        strCatalogBase = ReadBaseInfo(System.IO.Path.Combine(strLatestFolder,"%session$info.ini"));
                        ProgressMax = 100;
                        SetProgressValue(0);
                    }
                        
                    // The temp folder is created here if needed, because every output file below
                    // is written into it.
                    if (!System.IO.Directory.Exists(strTempPath))
                        System.IO.Directory.CreateDirectory(strTempPath);

                    strCatalogTemp = System.IO.Path.Combine(strTempPath, "dec1backup.mdb");

                    Manager.WriteLog("Step 4 - " + strCatalogTemp, 0);

                    int intMethodIndex1 = frmMyServer.cmbMethod.SelectedIndex;
                    setDisplayText("Decrypting Catalog...");
                    
                    Manager.WriteLog("Step 5 - " + intMethodIndex1.ToString(), 0);
                    // Combo index 0 means try every method. The loop walks combo indexes 1 to
                    // Count-1 and maps combo index 1 to method 0 and each higher index to itself,
                    // so with four items it tries methods 0, 2 and 3. The first success selects
                    // that combo item and keeps its method for the base catalog.
                    if (intMethodIndex1 == 0)
                    {
                        for (int i = 1; i < frmMyServer.cmbMethod.Items.Count; i++)
                        {
                            if (i == 1)
                                intDetmD = 0;
                            else
                                intDetmD = i;

                            bDetmDBySuccess = Manager.DecryptFile(strLatestMDB, strCatalogTemp, txtEncryptionKey.Text, intDetmD, chkText.Checked,true);

                            if (bDetmDBySuccess)
                            {
                                frmMyServer.cmbMethod.SelectedIndex = i;
                                intMethodIndex = intDetmD;
                                break;
                            }
                        }
                        // bDec is set even if every try failed. The single decrypt below is then
                        // skipped, and bDetmDBySuccess holds the result of the last try.
                        bDec = true;
                    }
                    else if (intMethodIndex1 == 1)
                        intMethodIndex = 0;
                    else
                        intMethodIndex = intMethodIndex1;

                    // A chosen method is decrypted once here, with the last argument false where
                    // the detection loop passes true. Combo index 1 gives method value 0, and
                    // combo index 3 gives method 3.
                    if (!bDec)
                    {
                        bDetmDBySuccess = Manager.DecryptFile(strLatestMDB, strCatalogTemp, txtEncryptionKey.Text, intMethodIndex, chkText.Checked, false);
                    }

                    Manager.WriteLog("Step 6 - " + bDetmDBySuccess.ToString(), 0);
                    if (bDetmDBySuccess)
                    {
                        if (bCancelled)
                            this.Close();

                        IncrementProgress(100);

                        // The decompressed catalog is written as backup.mdb. For a catalog that is
                        // not a patch, this file is the final result.
                        strCatalogFile = System.IO.Path.Combine(strTempPath, "backup.mdb");
                        setDisplayText("Decompressing Catalog...");                        
                        bUnZip = DecompressFile(strCatalogTemp, strCatalogFile, txtEncryptionKey.Text,chkText.Checked,false);

                        if (bCancelled)
                            this.Close();

                        Manager.WriteLog("Step 7 - " + bUnZip.ToString(), 0);
                        if (bUnZip)
                        {
                            IncrementProgress(100);
                            // In the patch case, backup.mdb is renamed to backup-patch.mdb first.
                            // The base catalog is later decompressed to the same backup.mdb name,
                            // and ApplyBitbackup writes its output there as well.
                            if (bPatch)
                            {
                                strCatalogFile = File_Rename(strCatalogFile, System.IO.Path.Combine(strTempPath, "backup-patch.mdb"));

                                // If the session file gave no base name, sUnZipFile is used
                                // instead. Either way, the name is taken relative to the user root
                                // folder.
                                if (strCatalogBase == null)
                                    strCatalogBase = sUnZipFile;

                                strCatalogBase = System.IO.Path.Combine(txtRoot.Text,strCatalogBase);
                                
                                // A missing base file ends the restore with a File Not Found
                                // message, and null is returned.
                                if (System.IO.File.Exists(strCatalogBase))
                                {
                                    setDisplayText("Decrypting Base Catalog...");
                                    // A separate temp name keeps the base's decrypted copy apart
                                    // from dec1backup.mdb. The base uses the method found or
                                    // chosen for the patch, so a detect run that settled on method
                                    // 2 decrypts the base with method 2 too.
                                    strCatalogTemp = System.IO.Path.Combine(strTempPath, "dec2backup.mdb");
                                    if (Manager.DecryptFile(strCatalogBase, strCatalogTemp, txtEncryptionKey.Text, intMethodIndex, chkText.Checked, false))
                                    {
                                        if (bCancelled)
                                            this.Close();

                                        IncrementProgress(100);

                                        strCatalogFinal = System.IO.Path.Combine(strTempPath, "backup.mdb");
                                        setDisplayText("Decompressing Base Catalog...");
                                        bUnZip = DecompressFile(strCatalogTemp, strCatalogFinal, txtEncryptionKey.Text,chkText.Checked,true);

                                        if (bCancelled)
                                            this.Close();
                                        
                                        if (bUnZip)
                                        {
                                            IncrementProgress(100);
                                            // Renaming the decompressed base to backup-base.mdb
                                            // frees the backup.mdb name for the merged output.
                                            strCatalogFinal = File_Rename(strCatalogFinal, System.IO.Path.Combine(strTempPath, "backup-base.mdb"));

                                            strBackupMDB = System.IO.Path.Combine(strTempPath, "backup.mdb");
                                            // Any leftover backup.mdb is removed so that
                                            // ApplyBitbackup starts with no file at its output
                                            // path.
                                            if (System.IO.File.Exists(strBackupMDB))
                                                System.IO.File.Delete(strBackupMDB);

                                            setDisplayText("Applying BitBackup...");                                            
                                            // ApplyBitbackup gets the base, then the patch, then
                                            // the output path. Only on success does backup.mdb
                                            // become the returned path.
                                            bUnZip = ApplyBitbackup(strCatalogFinal, strCatalogFile, strBackupMDB);
                                            if (bCancelled)
                                                this.Close();
                                            
                                            if (bUnZip)
                                            {
                                                IncrementProgress(100);
                                                strFinalPath = System.IO.Path.Combine(strTempPath, "backup.mdb");
                                            }
                                            else
                                            {
                                                MessageBox.Show("Error in integrating catalog file, delete files in your temp path and try again", "BitBackup", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                                ShowDisplay(true);
                                            }
                                        }
                                        else
                                        {
                                            MessageBox.Show("Error in decompressing base catalog file, delete files in your temp path and try again", "Decompression", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            ShowDisplay(true);
                                        }
                                    }
                                    else
                                    {
                                        MessageBox.Show("Error in decrypting base catalog file, Please enter the correct Encryption Key and Method", "Decryption", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                        ShowDisplay(true);
                                    }
                                }
                                else
                                {
                                    Manager.WriteLog("Base catalog file doesn't exists", 0);
                                    MessageBox.Show("Base Catalog File not found", "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    ShowDisplay(true);
                                }
                            }
                            else
                                strFinalPath = strCatalogFile;
                        }
                        else
                        {
                            MessageBox.Show("Error in decompressing catalog file, delete files in your temp path and try again", "Decompression", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            ShowDisplay(true);
                        }
                    }
                    else
                    {
                        MessageBox.Show("Error in decrypting catalog file, Please enter the correct Encryption Key and Method", "Decryption", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        ShowDisplay(true);
                    }

                }
                else
                {                
                    Manager.WriteLog("Step 8 - " + strLatestFolder, 0);
                    // No catalog folder was found; GetLatestFolder has already shown the reason.
                    // The flag records that this restore failed at the folder step.
                    bLocalFailureStep2 = true;
                    ShowDisplay(true);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error: " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                ShowDisplay(true);
            }
            // HandOnKey runs only after a catalog was produced. It gets the key, the checkbox
            // state and the root folder.
            if (strFinalPath != null)
                HandOnKey(txtEncryptionKey.Text, chkText.Checked, txtRoot.Text);
            return strFinalPath;            
        }

        /// <summary>
        /// FTP restore. It logs in and downloads the newest catalog into the temp location; for a
        /// patch it also downloads the session file and the base catalog. It then decrypts,
        /// decompresses and merges them as DoDisaster does, but with txtKey and chkAscii instead of
        /// the local key fields. Downloaded files are deleted once they are decrypted. Returns the
        /// path of backup.mdb in the temp folder, or null, and each failure shows a message and
        /// calls ShowDisplay(true).
        /// </summary>
        public string DoServerDisaster()
        {
            string strFinalPath=null;
            string strLatestFolder=null;
            string strLatestMDB=null;
            string strTempPath = txtTemp.Text;
            string strCatalogFile = null;
            bool bPatch = false;
            string strBackupMDB = null;
            int intMethodIndex = 0;
            string strCatalogBase = null;
            string strCatalogFinal = null;
            string strCatalogTemp = null;
            string strBasePath=null;
            string strBaseFile=null;
            string[] strBase;
            bool bSkimmer = false;
            bool bDetmDBySuccess=false;
            int intDetmD=0;
            bool bDec = false;
            bool bUnZip = false;
            bool rtn = false;



            strTempPath = frmMyServer.txtTempLocation.Text;

            try
            {
                Manager.WriteLog("Calling DoServerDisaster()...", 0);

                // DoLogin returns whether the connection worked and sets bSkimmer through ref. If
                // the connection fails, a No Connection message is shown. If it connects but
                // bSkimmer is false, the Not Authorized message is shown and the session is logged
                // out.
                rtn = DoLogin(true,ref bSkimmer);
                Manager.WriteLog("rtn - " + rtn.ToString(), 0);
                if (rtn)
                {
                    if (bSkimmer)
                    {
                        Manager.WriteLog("strLatestMDB - " + strLatestMDB, 0);
                        // Returns the remote folder name and sets strLatestMDB to the remote file
                        // name, which is a name and not a path. Null means nothing was found, the
                        // scan was cancelled, or the listing failed.
                        strLatestFolder = GetServerLatestFolder(ref strLatestMDB);
                        if(bCancelled)
                            this.Close();

                        Manager.WriteLog("strLatestFolder - " + strLatestFolder, 0);

                        if (strLatestFolder != null)
                        {
                            setDisplayText("Downloading Latest Catalog");
                            ProgressMax = 100;
                            // DlFile takes the local target, the remote file name and the remote
                            // folder. The local target goes through GetPathInFolder, so a remote
                            // name that resolves outside the temp folder throws, and the catch at
                            // the end of this method reports it.
                            rtn = DlFile(GetPathInFolder(frmMyServer.txtTempLocation.Text, strLatestMDB), strLatestMDB, strLatestFolder);
                            Manager.WriteLog("rtn - " + rtn.ToString(), 0);

                            if (rtn)
                            {
                                IncrementProgress(45);
                                // From here on, strLatestMDB holds the local downloaded path,
                                // which is what isPatch and DecryptFile receive.
                                strLatestMDB = GetPathInFolder(frmMyServer.txtTempLocation.Text, strLatestMDB);
                                if (isPatch(strLatestMDB))
                                {
                                    bPatch = true;
                                    setDisplayText("Downloading Session File...");
                                    rtn = DlFile(System.IO.Path.Combine(frmMyServer.txtTempLocation.Text, "%session$info.ini"), "%session$info.ini", strLatestFolder);
                                    IncrementProgress(20);
                                    if (rtn)
                                    {
                                        // The session file is read and then deleted at once, so
                                        // only its base value stays in memory.
                                        strCatalogBase = ReadBaseInfo(System.IO.Path.Combine(frmMyServer.txtTempLocation.Text, "%session$info.ini"));
                                        if (System.IO.File.Exists(System.IO.Path.Combine(frmMyServer.txtTempLocation.Text, "%session$info.ini")))
                                            System.IO.File.Delete(System.IO.Path.Combine(frmMyServer.txtTempLocation.Text, "%session$info.ini"));
                                        // The base value is expected as folder/file. For
                                        // "folderA/base1", the download uses remote folder folderA
                                        // and file base1, and any segments after the second are
                                        // ignored. A value with no slash, or a null value (through
                                        // the empty-string fallback), ends the restore with Base
                                        // Catalog File not found.
                                        strBase = (strCatalogBase ?? "").Split(new char[]{'/'});
                                        if(strBase.Length > 1)
                                        {
                                            strBasePath = strBase[0];
                                            strBaseFile = strBase[1];
                                        }
                                        else
                                        {
                                            MessageBox.Show("Base Catalog File not found", "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            ShowDisplay(true);
                                            return null;
                                        }
                                        setDisplayText("Downloading Base Catalog...");
                                        // This download's result is not checked here. The
                                        // File.Exists check on strCatalogBase further down decides
                                        // whether the base step can run.
                                        rtn = DlFile(GetPathInFolder(frmMyServer.txtTempLocation.Text, strBaseFile), strBaseFile, strBasePath);
                                        IncrementProgress(100);
                                        if (rtn)
                                            bSkimmer = true;

                                        strCatalogBase = GetPathInFolder(frmMyServer.txtTempLocation.Text, strBaseFile);
                                    }
                                }
                                // The bar is reset so that the decrypt and decompress stages fill
                                // it again from zero.
                                SetProgressValue(0);
                                strCatalogTemp = System.IO.Path.Combine(strTempPath, "dec1backup.mdb");

                                int intMethodIndex1 = frmMyServer.cmbMethod.SelectedIndex;
                                setDisplayText("Decrypting Catalog...");
                                // This is the same auto-detect mapping as in DoDisaster: combo
                                // index 1 tries method 0, each higher index tries its own number,
                                // and the first success fixes the method for the base catalog.
                                if (intMethodIndex1 == 0)
                                {
                                    for (int i = 1; i < frmMyServer.cmbMethod.Items.Count; i++)
                                    {
                                        if (i == 1)
                                            intDetmD = 0;
                                        else
                                            intDetmD = i;

                                        bDetmDBySuccess = Manager.DecryptFile(strLatestMDB, strCatalogTemp, txtKey.Text, intDetmD, chkAscii.Checked, true);

                                        if (bDetmDBySuccess)
                                        {
                                            frmMyServer.cmbMethod.SelectedIndex = i;
                                            intMethodIndex = intDetmD;
                                            break;
                                        }
                                    }
                                    bDec = true;
                                }
                                else if(intMethodIndex1 == 1)
                                    intMethodIndex = 0;
                                else
                                    intMethodIndex = intMethodIndex1;

                                if (!bDec)
                                {
                                    bDetmDBySuccess = Manager.DecryptFile(strLatestMDB, strCatalogTemp, txtKey.Text, intMethodIndex, chkAscii.Checked, false);
                                }

                                if (bDetmDBySuccess)
                                {
                                    // The downloaded catalog is removed as soon as its decrypted
                                    // copy exists in dec1backup.mdb.
                                    if (System.IO.File.Exists(strLatestMDB))
                                        System.IO.File.Delete(strLatestMDB);

                                    if (bCancelled)
                                        this.Close();

                                    IncrementProgress(50);

                                    strCatalogFile = System.IO.Path.Combine(strTempPath, "backup.mdb");
                                    // Any earlier backup.mdb is removed before decompressing into
                                    // it.
                                    if (System.IO.File.Exists(strCatalogFile))
                                        System.IO.File.Delete(strCatalogFile);
                                    setDisplayText("Decompressing Catalog...");
                                    bUnZip = DecompressFile(strCatalogTemp, strCatalogFile, txtKey.Text, chkAscii.Checked, false);
                                   
                                    if (bCancelled)
                                        this.Close();

                                    if (bUnZip)
                                    {
                                        IncrementProgress(100);

                                        if (bPatch)
                                        {
                                            SetProgressValue(0);

                                            strCatalogFile = File_Rename(strCatalogFile, System.IO.Path.Combine(strTempPath, "backup-patch.mdb"));

                                            // strCatalogBase is still null here only when the
                                            // session file download failed. In that case
                                            // sUnZipFile is used. Unlike the local path, the name
                                            // is not combined with a root folder.
                                            if (strCatalogBase == null)
                                                strCatalogBase = sUnZipFile;

                                            if (System.IO.File.Exists(strCatalogBase))
                                            {
                                                setDisplayText("Decrypting Base Catalog...");
                                                strCatalogTemp = System.IO.Path.Combine(strTempPath, "dec2backup.mdb");
                                                if (Manager.DecryptFile(strCatalogBase, strCatalogTemp, txtKey.Text, intMethodIndex, chkAscii.Checked, false))
                                                {
                                                    // The downloaded base catalog is deleted once its
                                                    // decrypted copy is in dec2backup.mdb.
                                                    if (System.IO.File.Exists(strCatalogBase))
                                                        System.IO.File.Delete(strCatalogBase);

                                                    if (bCancelled)
                                                        this.Close();

                                                    IncrementProgress(40);

                                                    strCatalogFinal = System.IO.Path.Combine(strTempPath, "backup.mdb");

                                                    setDisplayText("Decompressing Base Catalog...");

                                                    // backup.mdb was renamed to backup-patch.mdb above,
                                                    // so anything still at this name is a leftover and
                                                    // is cleared before the base is decompressed into
                                                    // it.
                                                    if (System.IO.File.Exists(strCatalogFinal))
                                                        System.IO.File.Delete(strCatalogFinal);

                                                    bUnZip = DecompressFile(strCatalogTemp, strCatalogFinal, txtKey.Text, chkAscii.Checked, true);
                                                    if (bCancelled)
                                                        this.Close();

                                                    if (bUnZip)
                                                    {
                                                        IncrementProgress(30);
                                                        // Renaming the base frees backup.mdb again, and the
                                                        // merge below writes there.
                                                        strCatalogFinal = File_Rename(strCatalogFinal, System.IO.Path.Combine(strTempPath, "backup-base.mdb"));

                                                        strBackupMDB = System.IO.Path.Combine(strTempPath, "backup.mdb");
                                                        if (System.IO.File.Exists(strBackupMDB))
                                                            System.IO.File.Delete(strBackupMDB);

                                                        setDisplayText("Applying BitBackup...");
                                                        // The base is passed first, then the patch, then the
                                                        // output path, in the same order as in DoDisaster.
                                                        bUnZip = ApplyBitbackup(strCatalogFinal, strCatalogFile, strBackupMDB);
                                                        if (bCancelled)
                                                            this.Close();

                                                        if (bUnZip)
                                                        {
                                                            IncrementProgress(100);
                                                            strFinalPath = System.IO.Path.Combine(strTempPath, "backup.mdb");
                                                        }
                                                        else
                                                        {
                                                            MessageBox.Show("Error in integrating catalog file, delete files in your temp path and try again", "BitBackup", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                                            ShowDisplay(true);
                                                        }
                                                    }
                                                    else
                                                    {
                                                        MessageBox.Show("Error in decompressing base catalog file, delete files in your temp path and try again", "Decompression", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                                        ShowDisplay(true);
                                                    }
                                                }
                                                else
                                                {
                                                    MessageBox.Show("Error in decrypting base catalog file, Please enter the correct Encryption Key and Method", "Decryption", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                                    ShowDisplay(true);
                                                }
                                            }
                                            else
                                            {
                                                Manager.WriteLog("Base catalog file doesn't exists", 0);
                                                MessageBox.Show("Base Catalog File not found", "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                                ShowDisplay(true);
                                            }
                                        }
                                        else
                                            strFinalPath = strCatalogFile;
                                    }
                                    else
                                    {
                                        MessageBox.Show("Error in decompressing catalog file, delete files in your temp path and try again", "Decompression", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                        ShowDisplay(true);
                                    }
                                }
                                else
                                {
                                    MessageBox.Show("Error in decrypting catalog file, Please enter the correct Encryption Key and Method", "Decryption", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    ShowDisplay(true);
                                }
                            }
                            else
                                ShowDisplay(true);
                        }
                        else
                            ShowDisplay(true);
                    }
                    else
                    {
                        MessageBox.Show("The server is not authrorized to run the Restore Agent, Please contact your provider.", "Not Authorized", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        setDisplayText("Logging out...");
                        Logout();
                        ShowDisplay(true);
                    }
                }
                else
                {
                    // The message depends on the stage. In the initial web-restore stage the
                    // settings came from a key file, so the user is told to pick another one;
                    // otherwise the user is sent to the Advanced button.
                    if (bWebRestoreInitialStage)
                        MessageBox.Show("Connection to Server could not be Established, Please try a different key file.", "No Connection", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    else
                        MessageBox.Show("Connection to Server could not be Established, Please check the Server Address and Port by clicking on the Advanced button.", "No Connection", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    
                    ShowDisplay(true);
                }
            }
            catch(Exception ex)
            {
			    Manager.WriteLog("Error in DoServerDisaster() - " + ex.Message.ToString(), 0);
                MessageBox.Show("Error: " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                ShowDisplay(true);
            }
            // Unlike the local restore, no root folder is passed to HandOnKey.
            if (strFinalPath != null)
                HandOnKey(txtKey.Text, chkAscii.Checked, null);

            return strFinalPath;
            
        }    

        /// <summary>
        /// Combines folder and name and returns the combined path, not the full path. First it
        /// resolves both to absolute form and throws InvalidOperationException unless the result
        /// lies strictly inside the folder. The folder gets exactly one trailing separator, so a
        /// sibling such as C:\TempX does not pass for C:\Temp. With folder C:\Temp, "a.mdb" passes,
        /// while "..\a.mdb" resolves to C:\a.mdb and throws. An empty name resolves to the folder
        /// itself and throws too. The comparison ignores case.
        /// </summary>
        private static string GetPathInFolder(string strFolder, string strName)
        {
            string strPath = System.IO.Path.Combine(strFolder, strName);
            string strFull = System.IO.Path.GetFullPath(strPath);
            string strBaseDir = System.IO.Path.GetFullPath(strFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
            if (!strFull.StartsWith(strBaseDir, StringComparison.OrdinalIgnoreCase))
                throw new InvalidOperationException("Invalid file name received from server: " + strName);
            return strPath;
        }

        /// <summary>
        /// Lists the FTP root and, in each directory, the catalog files named for that directory,
        /// and keeps the one with the latest parsed timestamp. It returns that directory's name and
        /// sets strLatestMDB to the file name. Exceptions during the scan are swallowed, so
        /// whatever was found before the failure is returned. A cancel returns null without a
        /// message.
        /// </summary>
        private string GetServerLatestFolder(ref string strLatestMDB)
        {
            Listing rtn = null;
            Listing rtn1 = null;
            DateTime varTime = DateTime.MinValue;
            DateTime varTime1 = DateTime.MinValue;
            string varPath = null;
            string[] strTime;
            string strTemp=null;
            setDisplayText("Searching for latest catalog on Server(frmEK)...");
                        
            try
            {
                rtn = DoFTPListing("*");
                if (rtn.Count > 0)
                {
                    // Progress counts one step per root entry, whether or not the entry is a
                    // directory.
                    ProgressMax = rtn.Count;
                    foreach (ListEntry le in rtn)
                    {
                        if (le.Type == EntryType.Directory)
                        {
                            // Catalogs in folder X are files named backup!mdb*.X, so each folder
                            // is listed with its own name as the extension.
                            rtn1 = DoFTPListing(Manager.AppendFS(sFTPDirectory, le.Name) + "backup!mdb*." + le.Name);
                            if (rtn1 != null)
                            {
                                foreach (ListEntry le1 in rtn1)
                                {
                                    // An empty timestamp counts as DateTime.MinValue. A timestamp
                                    // containing a colon is split on spaces and rebuilt through
                                    // ListingTimeStamp from its first three parts, with a fixed
                                    // fallback string when it has fewer than two parts. Any other
                                    // timestamp is parsed as it stands, and a parse failure also
                                    // gives MinValue.
                                    if (le1.TimeStamp == "")
                                        varTime1 = DateTime.MinValue;
                                    else
                                    {
                                        try
                                        {
                                            if (le1.TimeStamp.IndexOf(":") > 0)
                                            {
                                                strTime = le1.TimeStamp.Split(new char[]{' '});
                                                if (strTime.Length >= 2)
                                                    strTemp = ListingTimeStamp(strTime[0], strTime[1], strTime[2]);
                                                else
                                                    strTemp = "Jan 01 1990 12:00";
                                            }
                                            else
                                                strTemp = le1.TimeStamp;

                                            varTime1 = Convert.ToDateTime(strTemp);
                                            
                                        }
                                        catch (Exception)
                                        {
                                            varTime1 = DateTime.MinValue;
                                        }
                                    }

                                    // The >= comparison means that on a tie the later entry in
                                    // listing order wins. It also means an entry with a MinValue
                                    // time is still chosen when nothing newer has been seen, so a
                                    // single catalog with no usable timestamp is still found.
                                    if (varTime1 >= varTime)
                                    {
                                        varTime = varTime1;
                                        varPath = le.Name;
                                        strLatestMDB = le1.Name;
                                    }

                                    if(bCancelled)
                                        return null;
                                }
                            }                        
                        }
                        IncrementProgress(1);
                        if(bCancelled)
                            return null;
                    }
                }
            }
            catch (Exception)
            {
            }

            // A null result also covers a listing that threw before any catalog was seen.
            if (varPath == null)
                MessageBox.Show("No Catalog found on the Server", "Catalog Error", MessageBoxButtons.OK, MessageBoxIcon.Error);

            return varPath;
        }

        /// <summary>
        /// Scans each direct subfolder of the root for files named backup!mdb*.&lt;subfolder
        /// name&gt; and keeps the one with the newest LastWriteTime. It returns that subfolder's
        /// full path and sets strLatestMDB to the file's full path. Each empty case shows its own
        /// message and returns null: a missing root, a root with no subfolders, and subfolders with
        /// no catalog.
        /// </summary>
        private string GetLatestFolder(string strPath,ref string strLatestMDB)
        {
            DirectoryInfo di;
            DirectoryInfo[] rgdi;
            FileInfo[] rgfi;
            DateTime varTime = DateTime.MinValue;
            string varPath = null;
                                    
            try
            {
                di = new DirectoryInfo(strPath);
                if (di.Exists)
                {
                    rgdi = di.GetDirectories();
                    if (rgdi.Length > 0)
                    {
                        setDisplayText("Scanning Root Folder...");
                        ProgressMax = 100;
                        foreach (DirectoryInfo rdi in rgdi)
                        {
                            // Only files directly in each subfolder are searched; deeper folders
                            // are not.
                            rgfi = rdi.GetFiles("backup!mdb*." + rdi.Name, SearchOption.TopDirectoryOnly);
                            foreach (FileInfo fi in rgfi)
                            {
                                // A strict comparison means that on equal write times the first
                                // file found is kept.
                                if (fi.LastWriteTime > varTime)
                                {
                                    varTime = fi.LastWriteTime;
                                    varPath = rdi.FullName;
                                    strLatestMDB = fi.FullName;
                                }
                            }

                            if(bCancelled)
                                return null;

                            // ProgressMax is set to 100 above, and each subfolder adds one step.
                            IncrementProgress(1);
                        }
                        
                        if (varPath == null)
                            MessageBox.Show("Selected Folder doesn't have any Catalog File, Please select a different folder", "User Root Folder", MessageBoxButtons.OK, MessageBoxIcon.Error);

                    }
                    else
                        MessageBox.Show("User Root Folder doesn't have any data in it, Please select a different folder", "User Root Folder", MessageBoxButtons.OK, MessageBoxIcon.Error);
                
                }
                else
                    MessageBox.Show("User Root Folder doesn't exist, Please select a different folder", "User Root Folder", MessageBoxButtons.OK, MessageBoxIcon.Error);

            }
            catch (Exception ex)
            {
                // An exception in mid-scan is shown, and whatever folder was best so far is still
                // returned, or null if none.
                MessageBox.Show("Error in retrieving latest folder, Error: " + ex.Message);
            }

            return varPath;
        }

        #endregion 

		#region UI CODE
        /// <summary>
        /// Returns true when the fields needed for the chosen restore mode are present. As a side
        /// effect, it stores the FTP user, password, account, address and port in fields for later
        /// use. Failures show a message, focus the field concerned and return false; any exception,
        /// including a bad port, is shown by the outer catch and also gives false.
        /// </summary>
        private bool ValidateInput()
		{
            try
            {
                
                // Local mode needs an existing root folder and a non-empty encryption key. The FTP
                // fields are not looked at.
                if (bLocalRestore)
                {
                    if (txtRoot.Text == null || txtRoot.Text == "")
                    {
                        MessageBox.Show("Please enter a valid User Root Folder", "User Root Folder", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        txtRoot.Focus();
                        return false;
                    }

                    if (!(System.IO.Directory.Exists(txtRoot.Text)))
                    {
                        MessageBox.Show("Please enter a valid User Root Folder", "User Root Folder", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        txtRoot.Focus();
                        return false;
                    }

                    if (txtEncryptionKey.Text == null || txtEncryptionKey.Text == "")
                    {
                        MessageBox.Show("Please enter a valid Encryption Key", "Encryption Key", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        txtEncryptionKey.Focus();
                        return false;
                    }
                }
                else
                {
                    // In FTP mode, the message wording depends on whether the values came from a
                    // key file (initial web-restore stage) or were typed in.
                    if (txtFTPUser.Text == null || txtFTPUser.Text == "")
                    {
                        if (bWebRestoreInitialStage)
                        {
                            MessageBox.Show("Key file doesn't have a FTP Login, Please select a valid key file", "Client Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        else
                        {
                            MessageBox.Show("Please enter the FTP Login", "Client Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        }
                        txtFTPUser.Focus();
                        return false;
                    }

                    // Username and password are stored as soon as each passes its check. A later
                    // failure returns false but leaves them set.
                    sUsername = txtFTPUser.Text;

                    if (txtFTPPassword.Text == null || txtFTPPassword.Text == "")
                    {
                        if (bWebRestoreInitialStage)
                            MessageBox.Show("Key file doesn't have a FTP password, Please select a valid key file", "Client Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        else
                            MessageBox.Show("Please enter the FTP Password", "Client Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        
                        txtFTPPassword.Focus();
                        return false;
                    }
                    sPassword = txtFTPPassword.Text;

                    // An empty account defaults to "TryAllAccounts".
                    if (sAccount == null || sAccount == "")
                        sAccount = "TryAllAccounts";

                    // Values already stored in strFTPURL and strFTPPort win. The text boxes fill
                    // them only when they are empty.
                    if (strFTPURL == null || strFTPURL == "")
                    {
                        strFTPURL = txtFTPURL.Text;
                    }

                    if (strFTPPort == null || strFTPPort == "")
                    {
                        strFTPPort = txtFTPPort.Text;
                    }

                    if ((strFTPURL == null || strFTPURL == ""))
                    {
                        MessageBox.Show("Please enter the Server Address, Click Advanced and Access Server Address", "Client Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return false;
                    }

                    if ((strFTPPort == null || strFTPPort == ""))
                    {
                        MessageBox.Show("Please enter the Server Port, Click Advanced and Access Server Port", "Client Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return false;
                    }


                    // Convert.ToInt32 throws for "12a" (FormatException) or "99999999999"
                    // (OverflowException). The wrapped exception is caught by the outer catch,
                    // which shows it and returns false.
                    try
                    {
                        intPort = Convert.ToInt32(strFTPPort);
                    }
                    catch (Exception exk)
                    {
                        throw new Exception("Please Enter a valid Port Number, Click Advanced and Access Server Port. Error: " + exk.Message);
                    }
                    

                    if (txtKey.Text == null || txtKey.Text == "")
                    {
                        if (bWebRestoreInitialStage)
                            MessageBox.Show("Key file doesn't have a Encryption Key, Please select a valid key file", "Client Restore", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        else
                            MessageBox.Show("Please enter the Encryption Key", "Encryption Key", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        txtKey.Focus();
                        return false;
                    }
                }

                // The temp location is required in both modes, because both restores write all
                // their intermediate files there.
                if (frmMyServer.txtTempLocation.Text == null || frmMyServer.txtTempLocation.Text == "")
                {
                    MessageBox.Show("Please enter a valid Temp Location", "Temporary Location", MessageBoxButtons.OK, MessageBoxIcon.Information);
                    return false;
                }

                // A missing temp folder is created and then checked again. If CreateDirectory
                // throws, for example on an invalid path, the outer catch reports it and returns
                // false.
                if (!(System.IO.Directory.Exists(frmMyServer.txtTempLocation.Text)))
                {
                    System.IO.Directory.CreateDirectory(frmMyServer.txtTempLocation.Text);
                    if (!(System.IO.Directory.Exists(frmMyServer.txtTempLocation.Text)))
                    {
                        MessageBox.Show("Please enter a valid Temp Location, Click on the Advanced button to change the Temp Location", "Temporary Location", MessageBoxButtons.OK, MessageBoxIcon.Information);
                        return false;
                    }
                }                
                
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in Validation, Error: " + ex.Message, "Error in Validation", MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
            return true;
		}
		#endregion
	}
}
