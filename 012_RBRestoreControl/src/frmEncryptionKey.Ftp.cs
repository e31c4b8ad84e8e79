/*
 * Downloads backup files over FTP, drives the restore wizard's key and database options, and
 * rebuilds a catalog database from an encrypted, compressed backup. Login and DownloadFile share
 * the form's ftpClient and report failures through the shared sFTPError field, and DlFile wraps
 * DownloadFile in a retry loop that logs in again when the connection has dropped. The Load
 * handler prepares local folders, reads the command-line mode and any saved key location, stops
 * processes by name and launches a helper program. DoServerDisaster_SQL finds the latest backup
 * folder, then decrypts and decompresses the catalog, and for a patch backup the base catalog as
 * well. It passes the results to objMan.RestoreDatabase and returns a path on success or "Error".
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using System.Diagnostics;
using System.IO;
using DESBytes;
using System.Data.SqlClient;
using ADODB;
using Dart.PowerTCP.Ftp;

namespace RBRestoreControl
{
    public partial class frmEncryptionKey : Form
    {
        /// <summary>
        /// Sets the server, port and credentials on ftpClient, then logs in with raw REIN, USER and
        /// PASS commands, checking each reply code in turn. Returns true once PASS is accepted. Any
        /// earlier mismatch throws an exception whose message carries the server's reply.
        /// </summary>
        private bool Login(string strURL, int intPort, string sUser, string sPass)
        {
            string sFTPReply = null;
            string sFtpCode = null;
            bool status = false;
            try
            {
                //Change these details to your own server
                ftpClient.Server = strURL; //URL
                ftpClient.ServerPort = intPort; //Server Port

                //Change to the username and password for your server
                ftpClient.Username = sUser;
                ftpClient.Password = sPass;

                // REIN must answer 220 (service ready). A null reply gives a null code from
                // getFtpCode, so the comparison fails and login stops here.
                sFTPReply = SendCommandToServer("REIN");
                sFtpCode = getFtpCode(sFTPReply);
                if (sFtpCode != "220") throw new Exception("Server did not respond Properly, Response: " + sFTPReply);

                // USER must answer 331 (user name okay, need password), which is the only reply
                // that lets PASS follow.
                sFTPReply = SendCommandToServer("USER " + sUser);
                sFtpCode = getFtpCode(sFTPReply);
                if (sFtpCode != "331") throw new Exception("Server did not respond Properly, Response: " + sFTPReply);

                // 230 is the standard "user logged in" code. Any other code, such as 530, aborts
                // the login.
                sFTPReply = SendCommandToServer("PASS " + sPass);
                sFtpCode = getFtpCode(sFTPReply);
                if (sFtpCode != "230") throw new Exception("Server did not respond Properly, Response: " + sFTPReply);

                // status is set before PWD and SYST. An exception from either of those is then
                // swallowed by the catch, and the method still returns true. Their replies are not
                // checked.
                status = true;

                sFTPReply = ftpClient.SendCommand("PWD");
                sFTPReply = ftpClient.SendCommand("SYST");
            }
            catch (Exception ex)
            {
                // Only a failure before login completed is passed on, rethrown with just the
                // original message text.
                if (!status) throw new Exception(ex.Message);
            }
            return status;
        }
        /// <summary>
        /// Extracts the three-character FTP reply code. "230 Logged in" yields "230". A reply that
        /// starts with a carriage return skips three leading characters, so "\r\n\n331 Need
        /// password" yields "331". A null reply returns null. A reply too short for Substring
        /// throws ArgumentOutOfRangeException, which is logged here and turned into null, so
        /// Login's comparison then fails.
        /// </summary>
        private string getFtpCode(string sReply)
        {
            string sFtpCode = null;
            try
            {
                if (sReply != null)
                {
                    if (sReply.StartsWith("\r")) sFtpCode = sReply.Substring(3, 3);
                    else sFtpCode = sReply.Substring(0, 3);
                }
            }
            catch (Exception ex)
            {
                Restore.UIControls.Manager.WriteLog("Error in reading FTP reply string, Reply: " + sReply + ", Error:" + ex.Message, 0);
                sFtpCode = null;
            }
            return sFtpCode;
        }
        /// <summary>
        /// Returns the listing for sListSpec, or null on any error. On error the message is stored
        /// in sFTPError, so callers must check for null before using the result.
        /// </summary>
        private Listing DoFTPListing(string sListSpec)
        {
            Listing colFileData = null;
            rbManager.WriteLog("Calling DoFTPListing(frmEK)", 0);
            try
            {
                rbManager.WriteLog("STEP 1", 0);
                colFileData = ftpClient.List(sListSpec,true);
                rbManager.WriteLog("STEP 2", 0);
            }
            catch (Exception exc)
            {
                colFileData = null;
                sFTPError = "Error in listing directory, Error Information: " + exc.Message;
            }
            return colFileData;
        }
        /// <summary>
        /// Tries DownloadFile until it succeeds or intDownloadRetryCount failures are counted. For
        /// example, with a count of 3 there are at most three attempts. With 0 or 1 there is still
        /// exactly one attempt, because the count is checked only after an attempt fails. Shows a
        /// message box on final failure and returns the last status.
        /// </summary>
        private bool DlFile(string sDownload, string sHostFile, string sSubFolder)
        {
            bool bStatus = false;
            int intTry = 0;
            bool bNoConnectRetry = false;
            try
            {
                do
                {
                    // DownloadFile's failure path calls Logout, so after a failed attempt the
                    // connection is closed and this line logs in again before the next try.
                    if (!ftpClient.Connected) DoLogin(false, ref bNoConnectRetry);
                    bStatus = DownloadFile(sDownload, sHostFile, sSubFolder);
                    if (!bStatus)
                    {
                        intTry++;
                        if (intTry >= intDownloadRetryCount) break;
                    }
                } while (!bStatus);
                if (!bStatus)
                {
                    MessageBox.Show("Error in downloading file, File:" + sHostFile + sFTPError, "Error in download", MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error in downloading file, File:" + sHostFile + ex.Message, "Error in download", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            return bStatus;
        }
        /// <summary>
        /// Fetches one remote file into the local path sDownload in binary mode. The remote path is
        /// built from sFTPDirectory and sSubFolder. Success is judged only by
        /// File.Exists(sDownload) after Get returns, not by the returned FtpFile.
        /// </summary>
        private bool DownloadFile(string sDownload, string sHostFile,string sSubFolder)
        {
            long iCompTotal = 0; //total bytes
            long iCompCount = 0; // compress count

            Listing oList = null;
            FtpFile ftpDownloadFile = null;

            string strLocalFile = sDownload;
            string sRemoteFile;
            // Cleared so the catch block can tell whether an error text was already recorded
            // during this call.
            sFTPError = "";

            // Logs the call only when DevLog, compared in upper case, is neither "TRUE" nor
            // "SREST".
            if (!(Restore.UIControls.Manager.DevLog.ToUpper() == "TRUE") && !(Restore.UIControls.Manager.DevLog.ToUpper() == "SREST"))
                Restore.UIControls.Manager.WriteLog("Calling DownloadFile()...", 3);
            try
            {
                ftpClient.FileType = FileType.Binary;
                sFTPError = "";
                ftpClient.Restart = true;
                // Four path cases. An empty subfolder, or a host file starting with "/", uses the
                // AppendFS result followed by the file name. A subfolder equal to the file name
                // uses the AppendFS result alone, so the name is not repeated. Otherwise it is
                // again the AppendFS result plus the file name. For example, directory "/bk",
                // subfolder "set1" and file "a.mdf" request AppendFS("/bk","set1") followed by
                // "a.mdf".
                if (sSubFolder == "") ftpDownloadFile = ftpClient.Get(Restore.UIControls.Manager.AppendFS(sFTPDirectory, sSubFolder) + sHostFile, sDownload);
                else if (sHostFile.StartsWith("/")) ftpDownloadFile = ftpClient.Get(Restore.UIControls.Manager.AppendFS(sFTPDirectory, sSubFolder) + sHostFile, sDownload);
                else if (sSubFolder == sHostFile)
                {
                    sRemoteFile = Convert.ToString(Restore.UIControls.Manager.AppendFS(sFTPDirectory, sSubFolder));
                    ftpDownloadFile = ftpClient.Get(sRemoteFile, sDownload);
                }
                else
                {
                    sRemoteFile = Convert.ToString(Restore.UIControls.Manager.AppendFS(sFTPDirectory, sSubFolder) + sHostFile);
                    ftpDownloadFile = ftpClient.Get(sRemoteFile, sDownload);
                }
            }
            catch (Exception exc)
            {
                // On failure the connection is closed so that DlFile reconnects on its next
                // attempt. An sFTPError already set is kept; otherwise one is built from the
                // exception's message and source, then shown and logged.
                Restore.UIControls.Manager.WriteLog(exc.Message, 0);
                this.Logout();
                if (sFTPError == "") sFTPError = exc.Message + ", Source: " + exc.Source;
                setDisplayText(sFTPError);
                Restore.UIControls.Manager.WriteLog("Error in DownloadFile(), File: " + sHostFile + " Error=" + sFTPError, 0);
                return false;
            }

            if (File.Exists(sDownload)) return true; else return false;


        }
        /// <summary>
        /// Closes the session only if it is connected. Returns false, with the message in
        /// sFTPError, when Close throws.
        /// </summary>
        public bool Logout()
        {
            try
            {
                if (ftpClient.Connected) ftpClient.Close();
                return true;
            }
            catch (Exception exc)
            {
                sFTPError = exc.Message;
                return false;
            }

        }
        /// <summary>
        /// Hands the current URL and port to the server dialog through General's static fields.
        /// After the modal dialog closes, it reads them back so any edits made there become the
        /// form's values.
        /// </summary>
        private void btnAdvanced_Click(object sender, EventArgs e)
        {
            General.FTPURL = this.strFTPURL;//Default Url
            General.FTPPort = this.strFTPPort;  //Default Port
            frmMyServer.PopulateInfo(false);
            frmMyServer.ShowDialog();
            this.strFTPURL = General.FTPURL;
            this.strFTPPort = General.FTPPort;
        }

        /// <summary>
        /// Selecting this option enables Next and the key-file browse controls. It does nothing
        /// when the button is unchecked; the manual option's handler disables the browse controls
        /// instead.
        /// </summary>
        private void rdBtn_CheckedChanged(object sender, EventArgs e)
        {
            if (rdBtn.Checked)
            {
                btnNext.Enabled = true;
                label1.Enabled = true;
                btnWebBrowseKey.Enabled = true;
            }
        }

        /// <summary>
        /// The manual-entry option keeps Next enabled but disables the key-file label and browse
        /// button.
        /// </summary>
        private void rdManualBtn_CheckedChanged(object sender, EventArgs e)
        {
            if (rdManualBtn.Checked)
            {
                btnNext.Enabled = true;
                label1.Enabled =  false;
                btnWebBrowseKey.Enabled = false;
            }
        }

        /// <summary>
        /// ReadKeyFile receives the chosen folder, not the file path. The text box then shows that
        /// folder with "\recovery.dat" appended.
        /// </summary>
        private void btnWebBrowseKey_Click(object sender, EventArgs e)
        {
            if (DialogResult.OK == fldrBrowserDlg.ShowDialog())
            {
                this.ReadKeyFile(fldrBrowserDlg.SelectedPath);
                txtWebKeyLocation.Text = fldrBrowserDlg.SelectedPath + @"\recovery.dat";                
            }

        }

        /// <summary>
        /// Has no effect once bStarted is true. Otherwise it returns to the first option page,
        /// hides the restore and input groups, and clears the local-step and new-DR flags.
        /// </summary>
        private void btnBack_Click(object sender, EventArgs e)
        {
            if (!this.bStarted)
            {
                grpWebInput.Visible = true;
                grpRestore.Visible = false;
                grpInput.Visible = false;
                btnBack.Visible = false;
                bWebRestoreInitialStage = true;
                lblHead.Text = "Please select an option";
                bLocalStep1 = false;
                bLocalFailureStep2 = false;
                bsNewDR = false;
            }
        }

        private void btnLocalAdvanced_Click(object sender, EventArgs e)
        {            
            // Passing true here, versus false in btnAdvanced_Click, selects how PopulateInfo fills
            // the dialog. No values are copied back afterwards.
            frmMyServer.PopulateInfo(true);
            frmMyServer.ShowDialog();
        }

        private void btnHelp_Click(object sender, EventArgs e)
        {
            Process.Start(AppDomain.CurrentDomain.BaseDirectory + @"restoreagent.chm");
        }

        /// <summary>
        /// Runs once when the form opens. It prepares the working folders, applies the command-line
        /// mode, sets control defaults, loads a saved key location and stops the named processes,
        /// then starts the helper with the "REGIS" argument.
        /// </summary>
        private void frmEncryptionKey_Load(object sender, EventArgs e)
        {
            string sPath = LocalPath(@"C:\RestoreAgent");
            if (!Directory.Exists(sPath))
                Directory.CreateDirectory(sPath);

            //Clear temp
            string sdir = LocalPath(@"C:\Temp\DR\");
            // The temp folder is deleted recursively and recreated, so files left by an earlier
            // run are gone before any new download or decryption.
            if (!Directory.Exists(sdir))
            {
                Directory.CreateDirectory(sdir);
            }
            else 
            {
                Directory.Delete(sdir, true);
                Directory.CreateDirectory(sdir);
            }
            
            
            rbManager.WriteLog("Calling frmEncryptionKey_Load()...", 0);
            string[] args = Environment.GetCommandLineArgs();
            rbManager.WriteLog("Calling GetCommandLineArgs()...", 0);
            // args[0] is the executable itself, so args[1] is the first real argument. Only the
            // value "DR" changes the form: it turns off local restore and shows the FTP group in
            // place of the local input group. Any other value is stored but changes nothing here.
            if (args.Length > 1)
            {
                rbManager.WriteLog("args.Length :" + args.Length, 0);
                Restore.UIControls.Manager.sCommArg = args[1];
                rbManager.WriteLog("Manager.sCommArg :" + Restore.UIControls.Manager.sCommArg, 0);
                if (Restore.UIControls.Manager.sCommArg == "DR")
                {
                    bLocalRestore = false;
                    this.Text = "Disaster Recovery";
                    grpInput.Visible = false;
                    gbFTP.Visible = true;
                    btnHelp.Visible = false;

                }
            }

            //Default Value Assignments
            rbAccess.Checked = true;
            // Starts with Access selected, so the SQL group is hidden. Windows authentication is
            // selected, so the SQL user and password boxes stay read-only until SQL authentication
            // is chosen.
            gbSQL.Visible = rbSQL.Checked;
            rbUseWindowsAuthendication.Checked = true;
            txtSQLUsername.ReadOnly = true;
            txtSQLPassword.ReadOnly = true;
            txtSQLDatabase.Text = "rbbackup";
            txtSQLServerName.Text = Disaster.getInstanceName();
            txtSQLDataFilePath.Text = Disaster.GetDataFilePath();
            txtKey.Visible = true;
            txtEKey.Visible = false;
            txtEncryptionKey.Visible = true;
            txtEnKey.Visible = false;

            //Read Login details to the Serverm
            string sAppPath = Path.GetDirectoryName(Application.ExecutablePath);
            string fileName = rbManager.AppendBS(sAppPath) + @"Recover.ini";
            // When Recover.ini exists, its Login/sFileName value has "recovery.dat" removed to
            // leave the folder. That folder selects the key-file option and is passed to
            // ReadKeyFile, the same way the browse button does.
            if (File.Exists(fileName))
            {
                IniFile oIni = new IniFile(fileName);
                string sFileName = oIni.IniReadValue("Login", "sFileName");
                sFileName = sFileName.Replace("recovery.dat", "");
                txtWebKeyLocation.Text = sFileName;
                rdBtn.Checked = true;
                ReadKeyFile(sFileName);
            }

            string strDRLogPath = rbManager.AppendBS(sAppPath) + @"DRLog.ini";
            if (File.Exists(strDRLogPath))
            {
                Restore.UIControls.Manager.bsDRLog = true;                    
            }
            // This assignment runs in every case, so bsDRLog ends up true whether or not DRLog.ini
            // exists. That turns on the extra logging in DoServerDisaster_SQL.
            Restore.UIControls.Manager.bsDRLog = true;
            try
            {
                // Kills every running process with this name. Each name has its own try block, so
                // a failure here does not stop the next name from being handled. An exception ends
                // the loop for the remaining processes of this name.
                Process[] processes = Process.GetProcessesByName("rbackup");
                for (int i = 0; i < processes.Length; i++)
                {
                    Process process = processes[i];
                    process.Kill();
                }
            }
            catch (Exception ex)
            {
                rbManager.WriteLog("Error in kill rbackup.exe. Err : " + ex.Message.ToString(), 0);
            }
            try
            {
                Process[] processes = Process.GetProcessesByName("rbClient");
                for (int i = 0; i < processes.Length; i++)
                {
                    Process process = processes[i];
                    process.Kill();
                }
            }
            catch (Exception ex)
            {
                rbManager.WriteLog("Error in kill rbClient.exe. Err : " + ex.Message.ToString(), 0);
            }

            rbManager.WriteLog("Process.Start()...", 0);
            try
            {
                // First starts the helper by bare name. Only a failure whose message is exactly
                // the missing-file text triggers a retry with the full path in the executable's
                // folder. Other failures are ignored, while an exception from the retry leaves
                // this handler.
                Process.Start("RBRecovery.exe", "REGIS");
            }
            catch (Exception ex)
            {
                
                if (ex.Message.ToString() == "The system cannot find the file specified")
                { 
                    string sAppPath2 = Path.GetDirectoryName(Application.ExecutablePath);
                    sAppPath2 = rbManager.AppendBS(sAppPath2) + @"RBRecovery.exe";
                    Process.Start(sAppPath2, "REGIS");
                }
            }
            rbManager.WriteLog("Process.End()...", 0);
        }
        private void rbSQL_CheckedChanged(object sender, EventArgs e)
        {
            // Both database radio handlers set visibility from rbSQL.Checked, so the SQL group
            // follows the SQL option whichever button raised the event.
            gbSQL.Visible = rbSQL.Checked;
        }

        private void rbAccess_CheckedChanged(object sender, EventArgs e)
        {
            gbSQL.Visible = rbSQL.Checked;
        }

        private void rbUseSQLAuthendication_CheckedChanged(object sender, EventArgs e)
        {
            // CheckedChanged fires on both check and uncheck. This handler sets the fields without
            // looking at the new state.
            txtSQLUsername.ReadOnly = false;
            txtSQLPassword.ReadOnly = false;
        }

        private void rbUseWindowsAuthendication_CheckedChanged(object sender, EventArgs e)
        {
            txtSQLUsername.ReadOnly = true;
            txtSQLPassword.ReadOnly = true;
        }

        private void chkAscii_CheckedChanged(object sender, EventArgs e)
        {
            // Only the caption changes with the checkbox. Its Checked value is read elsewhere to
            // decide how the key is interpreted.
            if (chkAscii.Checked)
            {
                chkAscii.Text = "ASCII Format";
            }
            else
            {
                chkAscii.Text = "Hex Format";
            }
        }

        private void chkText_CheckedChanged(object sender, EventArgs e)
        {
            // Mirrors chkAscii_CheckedChanged for the second key-format checkbox.
            if (chkText.Checked)
            {
                chkText.Text = "ASCII Format";
            }
            else
            {
                chkText.Text = "Hex Format";
            }
        }

        /// <summary>
        /// Decrypts only when the whole input is hexadecimal; any other input returns an empty
        /// string. For example, "zz" returns "" without creating the decryptor. s is passed by ref,
        /// so DecryptBYTES can change only this method's copy. A null input throws from
        /// Regex.IsMatch.
        /// </summary>
        public static string DecryptString(string s)
        {
            string sEn = string.Empty;
            if (IsStringInHex(s))
            {
                clsDESBytesClass objDES = new clsDESBytesClass();
                sEn = objDES.DecryptBYTES(ref s);
            }
            return sEn;
        }
        public static bool IsStringInHex(string input)
        {
            // Requires one or more hex digits and nothing else, anchored with \A and \Z. "0A1f"
            // matches, while "0A 1f" and "" do not. \Z also accepts a single trailing newline.
            return System.Text.RegularExpressions.Regex.IsMatch(input, @"\A\b[0-9a-fA-F]+\b\Z");
        }
        // Do SQL Server Disaster 
        public string DoServerDisaster_SQL(string sTemPath, string sRootFolder, string sEncrypKey
            , bool chkTextKey, int cmbMethodIndex, string FTPTimeout, bool bForcePassie
        ,
        string DBServer, string DBDatabase, string DBUser, string DBPass, string sDataFil
            )
        {
            // Rebuilds the catalog database from the newest backup under sRootFolder. It decrypts
            // and decompresses the catalog, and the base catalog too for a patch backup, then
            // calls RestoreDatabase. Returns the rbbackup.baksql path in sTempPath on success and
            // "Error" on any failure. Failures also update the display, and most show a message
            // box.
            string sBaseLatestMDF = null;
            string sTempFolderName = null;
            string sTempPath = "";
            string sLatestFolder = null;
            string sReturn = null;
            bool bPatch = false;
            string sPatchSQLFile = null;

            string sBaseSQLFile = null;
            string sBaseReturn = null;

            string sLocalPatchSQLFile = null;

            bool bCodeSuccs = false;
            int iCodeVal = 0;
            // With ProgressMax set to 100, the milestones reached are 10, 20, 30, 40, 50, 60 or
            // 70, then 95, and always 100 at exit.
            ProgressMax = 100;

            try
            {
                sTempPath = sTemPath;
                // The caller's method index is written to the dialog's combo and read back below,
                // so the probe loop can record the method that worked.
                frmMyServer.cmbMethod.SelectedIndex = cmbMethodIndex;
                bool bCodeAlreadyFound = false;
                // With no override root, GetLatestFolderSQL picks the folder. Otherwise
                // GetLatestFolderSQLNew uses the override. Both fill sTempFolderName by ref, and
                // that value is the catalog file later given to DecryptFile.
                if (rbManager.strOverrideRoot == null || rbManager.strOverrideRoot == "")
                {
                    sLatestFolder = GetLatestFolderSQL(sRootFolder, ref sTempFolderName);
                }
                else
                {
                    string strTempLatestFolder = rbManager.strOverrideRoot;
                    sLatestFolder = GetLatestFolderSQLNew(sRootFolder, ref sTempFolderName, strTempLatestFolder);
                }
                IncrementProgress(10);
                if (sLatestFolder != null)
                {
                    rbManager.WriteLog("Calling DoServerDisaster_SQL()..." + sTempPath,0);
                    rbManager.WriteLog("Retreving catalog file from " + Path.Combine(sRootFolder, sTempFolderName),0);
                    rbManager.WriteLog("strTempPath - " + sTempPath, 0);
                    rbManager.WriteLog("strLatestFolder - " + sLatestFolder, 0);
                    rbManager.WriteLog("Step 1 - " + this.bCancelled, 0);
                    // For a patch backup, the base catalog's name comes from %session$info.ini in
                    // the latest folder. If that yields null, sUnZipFile is used further down.
                    if (isPatch(sTempFolderName))
                    {
                        rbManager.WriteLog("Step 3 - Latest MDF : " + sTempFolderName, 0);
                        bPatch = true;
                        sBaseLatestMDF = ReadBaseInfo(Path.Combine(sLatestFolder, "%session$info.ini"));
                        rbManager.WriteLog("Base MDF" + sBaseLatestMDF, 0);
                    }
                    if (!Directory.Exists(sTempPath)) Directory.CreateDirectory(sTempPath);

                    IncrementProgress(20);
                    // The patch catalog is decrypted to dec1backup.mdf, and the base catalog later
                    // to dec2backup.mdf, so the two never overwrite each other.
                    sLocalPatchSQLFile = Path.Combine(sTempPath, "dec1backup.mdf");                     
                    if (Restore.UIControls.Manager.bsDRLog)
                    {
                        rbManager.WriteLog("Step 4 - Decrypted File : " + sLocalPatchSQLFile, 0);
                    }
                    
                    int iCmbVal = frmMyServer.cmbMethod.SelectedIndex;
                    rbManager.WriteLog("Decrypting Patch Catalog...", 0);
                    setDisplayText("Decrypting Patch Catalog...");
                    rbManager.WriteLog("Step 5 - " + iCmbVal, 0);
                    // Index 0 means "try each method". The loop runs from index 1 to Count-1,
                    // where index 1 maps to method code 0 and every other index to itself. With
                    // four items it tries codes 0, 2 and 3. The first success selects that index
                    // and keeps its code for the base file. If none succeed, bCodeSuccs holds the
                    // last result and iCodeVal stays 0. Only this probe passes true as the last
                    // argument.
                    if (iCmbVal == 0)
                    {
                        for (int iCounter = 1; iCounter < frmMyServer.cmbMethod.Items.Count; iCounter++)
                        {
                            int iConCounter;
                            if (iCounter == 1) iConCounter = 0; else iConCounter = iCounter;
                            bCodeSuccs = rbManager.DecryptFile(sTempFolderName, sLocalPatchSQLFile, sEncrypKey, iConCounter, chkTextKey, true);
                            if (bCodeSuccs == true)
                            {
                                rbManager.WriteLog("Patch Decryption successful", 0);
                                setDisplayText("Patch Decryption successful...");
                                frmMyServer.cmbMethod.SelectedIndex = iCounter;
                                iCodeVal = iConCounter;
                                break;
                            }
                        }
                        bCodeAlreadyFound = true;
                    }
                    else
                    {
                        // An explicit selection maps the same way: index 1 gives code 0, and index
                        // 3 gives code 3.
                        if (iCmbVal == 1) iCodeVal = 0; else iCodeVal = iCmbVal;
                    }

                    if (!bCodeAlreadyFound)
                    {
                        // Decrypts once with the chosen code. Its result is tested at Step 6
                        // below.
                        bCodeSuccs = rbManager.DecryptFile(sTempFolderName, sLocalPatchSQLFile, sEncrypKey, iCodeVal, chkTextKey, false);
                        rbManager.WriteLog("Patch Decryption successful.", 0);
                        setDisplayText("Patch Decryption successful...");
                    }

                    rbManager.WriteLog("Step 6 - " + bCodeSuccs, 0);
                    if (bCodeSuccs)
                    {
                        sPatchSQLFile = Path.Combine(sTempPath, "rbbackup.baksql");
                        IncrementProgress(30);
                        rbManager.WriteLog("Decompressing Patch Catalog...", 0);
                        setDisplayText("Decompressing Patch Catalog...");
                        // The decompressed catalog goes to rbbackup.baksql. The last argument is
                        // false here and true for the base catalog.
                        bCodeSuccs = DecompressFileDR(sLocalPatchSQLFile, sPatchSQLFile, sEncrypKey, chkTextKey, false);
                        rbManager.WriteLog("Step 7 - " + bCodeSuccs, 0);
                        if (bCodeSuccs)
                        {
                            IncrementProgress(40);
                            rbManager.WriteLog("Patch Decompression successful.", 0);
                            setDisplayText("Patch Decompression successful.");
                        
                            if (bPatch)
                            {
                                // The file renamed is the one named by strDecompFile, a value set
                                // outside this method. Its new name becomes the patch path. The
                                // rename must happen before the base catalog is decompressed,
                                // because that step writes to the same rbbackup.baksql name.
                                sPatchSQLFile = File_Rename(strDecompFile, Path.Combine(sTempPath, "rbbackup-patch.rbsql"));
                                if (Restore.UIControls.Manager.bsDRLog) 
                                {
                                    rbManager.WriteLog("strPatchDecompressedFile : " + sPatchSQLFile, 0);
                                }

                                IncrementProgress(50);
                                // The base name is joined to sRootFolder. Path.Combine returns the
                                // name unchanged if it is already rooted.
                                if (sBaseLatestMDF == null) sBaseLatestMDF = sUnZipFile;
                                sBaseLatestMDF = Path.Combine(sRootFolder, sBaseLatestMDF);
                                if (File.Exists(sBaseLatestMDF))
                                {
                                    rbManager.WriteLog("Decrypting Base Catalog...", 0);
                                    setDisplayText("Decrypting Base Catalog.");
                                    sBaseSQLFile = Path.Combine(sTempPath, "dec2backup.mdf");
                                    // The base catalog is decrypted with the same iCodeVal that
                                    // worked for the patch, so a probe run also applies to the
                                    // base file.
                                    if (rbManager.DecryptFile(sBaseLatestMDF, sBaseSQLFile, sEncrypKey, iCodeVal, chkTextKey, false))
                                    {

                                        rbManager.WriteLog("Decrypting base file successful.", 0);
                                        setDisplayText("Decrypting base file successful.");
                                        sBaseReturn = Path.Combine(sTempPath, "rbbackup.baksql");
                                        rbManager.WriteLog("Decompressing Base Catalog...", 0);
                                        setDisplayText("Decompressing Base Catalog.");
                                        bCodeSuccs = DecompressFileDR(sBaseSQLFile, sBaseReturn, sEncrypKey, chkTextKey, true);

                                        if (bCodeSuccs)
                                        {
                                            IncrementProgress(60);
                                            rbManager.WriteLog("Decompressiin base file successful.", 0);
                                            setDisplayText("Decompressiin base file successful.");
                                            // After both renames the intermediate rbbackup.baksql
                                            // is deleted below, leaving the base and patch .rbsql
                                            // files as RestoreDatabase's inputs.
                                            sBaseReturn = File_Rename(sBaseReturn, Path.Combine(sTempPath, "rbbackup-base.rbsql"));
                                            if (Restore.UIControls.Manager.bsDRLog)
                                            {
                                                rbManager.WriteLog("strBaseDecompressedFile : " + sBaseReturn, 0);
                                            }

                                            string s = Path.Combine(sTempPath, "rbbackup.baksql");
                                            if (File.Exists(s)) File.Delete(s);

                                            rbManager.WriteLog("Applying base and patch file...", 0);
                                            setDisplayText("Applying base and patch file.");

                                            string DBServer1 = DBServer;
                                            string DBDatabase1 = DBDatabase;
                                            string DBUser1 = DBUser;
                                            string DBPass1 = DBPass;
                                            // Applies the base catalog and then the patch catalog
                                            // to the chosen server and database, using sDataFil as
                                            // the data file path.
                                            bCodeSuccs = objMan.RestoreDatabase( sBaseReturn, sPatchSQLFile, DBServer1, DBDatabase1, DBUser1, DBPass1 , sDataFil );
                                            if (bCodeSuccs)
                                            {
                                                IncrementProgress(95);
                                                sReturn = Path.Combine(sTempPath, "rbbackup.baksql");
                                                // The registry is written only in disaster-recovery
                                                // mode, which Load sets from the "DR" argument.
                                                if (Restore.UIControls.Manager.sCommArg == "DR")
                                                {
                                                    WriteRegistry();
                                                }
                                            }
                                            else
                                            {
                                                sReturn = "Error";
                                                rbManager.WriteLog("Error in integrating catalog file, delete files in your temp path and try again.", 0);
                                                setDisplayText("Error in integrating catalog file, delete files in your temp path and try again.");

                                                MessageBox.Show("Error in integrating catalog file, delete files in your temp path and try again", "DrateRel", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                                ShowDisplay(true);
                                            }
                                        }
                                        else
                                        {
                                            sReturn = "Error";
                                            setDisplayText("Error in decompressing base catalog file, delete files in your temp path and try again.");
                                            rbManager.WriteLog("Error in decompressing base catalog file, delete files in your temp path and try again", 0);

                                            MessageBox.Show("Error in decompressing base catalog file, delete files in your temp path and try again", "Decompression", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            ShowDisplay(true);
                                        }
                                    }
                                    else
                                    {
                                        sReturn = "Error";
                                        setDisplayText("Error in decrypting base catalog file, Please enter the correct Encryption Key and Method.");
                                        rbManager.WriteLog("Error in decrypting base catalog file, Please enter the correct Encryption Key and Method", 0);

                                        MessageBox.Show("Error in decrypting base catalog file, Please enter the correct Encryption Key and Method", "Decryption", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                        ShowDisplay(true);
                                    }
                                }
                                else
                                {
                                    sReturn = "Error";
                                    setDisplayText("Base Catalog File not found.");
                                    rbManager.WriteLog("Base Catalog File not found", 0);

                                    MessageBox.Show("Base Catalog File not found", "File Not Found", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    ShowDisplay(true);
                                }
                            }
                            else
                            {
                                // A non-patch backup uses the decompressed rbbackup.baksql
                                // directly as the only catalog and passes an empty patch path.
                                // Unlike the other failures, a failure here shows no message box.
                                sReturn = sPatchSQLFile;
                                IncrementProgress(70);
                                string DBServer1 = DBServer;
                                string DBDatabase1 = DBDatabase;
                                string DBUser1 = DBUser;
                                string DBPass1 = DBPass;
                                bCodeSuccs = objMan.RestoreDatabase(sReturn, "", DBServer1, DBDatabase1, DBUser1, DBPass1, sDataFil );
                                if (bCodeSuccs)
                                {
                                    IncrementProgress(95);
                                    sReturn = Path.Combine(sTempPath, "rbbackup.baksql");
                                    if (Restore.UIControls.Manager.sCommArg == "DR")
                                    {
                                        WriteRegistry();
                                    }
                                }
                                else
                                {
                                    sReturn = "Error";
                                    setDisplayText("Error in integrating catalog file, delete files in your temp path and try again.");
                                    rbManager.WriteLog("Error in integrating catalog file, delete files in your temp path and try again..", 0);
                                }
                            }
                        }
                        else
                        {
                            sReturn = "Error";
                            setDisplayText("Error in decompressing catalog file, delete files in your temp path and try again.");
                            rbManager.WriteLog("Error in decompressing catalog file, delete files in your temp path and try again", 0);
                            MessageBox.Show("Error in decompressing catalog file, delete files in your temp path and try again", "Decompression", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            ShowDisplay(true);
                        }
                    }
                    else
                    {
                        sReturn = "Error";
                        setDisplayText("Error in decrypting catalog file, Please enter the correct Encryption Key and Method.");
                        rbManager.WriteLog("Error in decrypting catalog file, Please enter the correct Encryption Key and Method", 0);
                        MessageBox.Show("Error in decrypting catalog file, Please enter the correct Encryption Key and Method", "Decryption", MessageBoxButtons.OK, MessageBoxIcon.Error);
                        ShowDisplay(true);
                    }
                }
                else
                {
                    // No latest folder was found. bLocalFailureStep2 records this so the wizard
                    // can tell that this step failed.
                    sReturn = "Error";
                    MessageBox.Show("Unable to get latest folder", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    rbManager.WriteLog("Unable to get latest folder", 0);
                    setDisplayText("Unable to get latest folder.");
                    bLocalFailureStep2 = true;

                }
            }
            catch (Exception ex)
            {
                // Any exception thrown in the steps above ends the restore with "Error" and a
                // message box showing the exception text.
                sReturn = "Error";
                MessageBox.Show("Error: " + ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);

                rbManager.WriteLog("Error in DoServerDisaster_SQL(): " + ex.Message.ToString(), 0);
            }

            // Guarantees callers never receive null; they only need to compare the result with
            // "Error".
            if (sReturn == null)
            {
                sReturn = "Error";
            }
            // Progress is pushed to 100 on both success and failure, so the progress display
            // always finishes.
            IncrementProgress(100);
            return sReturn;
        }
        
    }
}
