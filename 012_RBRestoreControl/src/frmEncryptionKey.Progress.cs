/*
 * Reads recovery settings for the encryption-key form and drives its progress display. Two
 * key-file readers look for recovery.dat in a chosen folder. When a Recover.ini sits beside the
 * executable, they load its values, validate them, copy them into the form's controls and fields,
 * and lock those controls. Otherwise they hand recovery.dat to RBRecovery.exe and close the form.
 * The progress helpers set and clamp the prgDisaster bar. ShowDisplay flips between the input and
 * progress panels and sets bStarted, which btnCancel_Click reads. ApplyBitbackup applies a patch
 * through the Pwa functions, and CurrentServer walks a semicolon-separated server list whose
 * position miFailsafeIX keeps across calls.
 */
namespace RBRestoreControl
{
	using System;
	using System.IO;
	using System.Diagnostics;      
	using System.Windows.Forms;
	using System.Data;
	using System.Data.SqlClient;
	using Microsoft.Win32;
	using Restore.UIControls;
	using static Restore.UIControls.RestoreUIControl;
	using Xceed.FileSystem;
	using Xceed.Zip;
	using Dart.PowerTCP.Ftp;
    /// <summary>
    /// Summary description for frmEncryptionKey.
    /// </summary>
    public partial class frmEncryptionKey : System.Windows.Forms.Form
    {
        /// <summary>
        /// Looks for recovery.dat in strPath and, when a Recover.ini sits beside the executable,
        /// loads settings from that INI. It checks each required value, copies it into controls and
        /// fields, and locks those controls. It returns true only when every required value was
        /// found. With no INI it launches RBRecovery.exe on recovery.dat, closes the form and
        /// returns false. Each failure shows a message box and returns false, but controls set
        /// before the failing check keep their new state.
        /// </summary>
        private bool ReadKeyFile_Old1(string strPath)
        {
            bool bStatus = false;
            string strFile = null;
            bool bResult=false ;
            string strEncryptKey =null ;
            string strMethod = null;
            string strFTPLogin = null;
            string strFTPPass = null ;
            string strFTPAcc = null;
            string _strFTPURL = null;
            int iMethod=0;
            string strDecOutput = null;
            string strFTPPort = null;
            // This entry line is written unconditionally; the path details below are logged only
            // when Manager.bsDRLog is set.
            rbManager.WriteLog("ReadKeyFile()...", 0);
            try
            {
                if (Manager.bsDRLog == true)
                {
                    rbManager.WriteLog("strPath : " + strPath, 0);
                }
                // Path.Combine inserts a separator when needed, so strPath may end with or without
                // a backslash.
                strFile = System.IO.Path.Combine(strPath, "recovery.dat");
                if (Manager.bsDRLog == true)
                {
                    rbManager.WriteLog("strFile : " + strFile, 0);
                }
                if (File.Exists(strFile) == true)
                {
                    // Recover.ini is looked up in the executable's folder, not in strPath, so the
                    // INI is independent of the folder the user picked.
                    String _tempPath = Path.GetDirectoryName(Application.ExecutablePath);
                    if (File.Exists(rbManager.AppendBS(_tempPath) + "Recover.ini"))
                    {
                        _tempPath = rbManager.AppendBS(_tempPath) + "Recover.ini";
                        if (File.Exists(_tempPath))
                        {
                            IniFile _iniFile = new IniFile(_tempPath);
                            // The INI's Login values are joined into CR-separated Key=Value text
                            // that the later ReadStringFromVar lookups parse. For example, with
                            // ServerURL a and FTPPort 21 the text begins
                            // "ServerURL=a\rFTPPort=21\rAuth=".
                            strDecOutput = "ServerURL=" + _iniFile.IniReadValue("Login", "ServerURL");
                            strDecOutput = strDecOutput + "\rFTPPort=" + _iniFile.IniReadValue("Login", "FTPPort");
                            strDecOutput = strDecOutput + "\rAuth=" + _iniFile.IniReadValue("Login", "Auth");
                            strDecOutput = strDecOutput + "\rUsername=" + _iniFile.IniReadValue("Login", "Username");
                            strDecOutput = strDecOutput + "\rPassword=" + _iniFile.IniReadValue("Login", "Password");
                            strDecOutput = strDecOutput + "\rEncryptpw=" + _iniFile.IniReadValue("Login", "Encryptpw");
                            strDecOutput = strDecOutput + "\rEncryptMethod=" + _iniFile.IniReadValue("Login", "EncryptMethod");
                            // Setting bResult here makes the decryption step below skip, so INI
                            // values take precedence over recovery.dat.
                            bResult = true;
                            // The INI is deleted once read, so its values are consumed a single
                            // time; unless it is recreated, a later call finds no INI and takes
                            // the RBRecovery.exe branch.
                            if (File.Exists(_tempPath))
                            {
                                File.Delete(_tempPath);
                            }
                        }
                        rbManager.WriteLog("strFile exist", 0);
                        if (bResult == false)
                        {
                            // Decryption runs only when the inner existence check failed and left
                            // bResult false; its output replaces strDecOutput through the ref
                            // parameter.
                            bResult = DecryptFileinMemory(strFile, ref strDecOutput, "RECOVERY_FILE_KEY_PLACEHOLDER", 0, true);
                        }
                        rbManager.WriteLog("DecryptFileinMemory : " + bResult, 0);
                        if (bResult == true)
                        {
                            // An empty result is treated the same as a failed read: the user gets
                            // the invalid-file message and the method returns false.
                            if (strDecOutput != null && strDecOutput != "")
                            {
                                if (Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("strDecOutput length : " + strDecOutput.Length, 0);
                                }
                                //----To read encrypted key from key file-----
                                strEncryptKey = ReadStringFromVar("", "Encryptpw", strDecOutput);
                                // The key is checked before any control changes, so failing here
                                // leaves the form untouched.
                                if (strEncryptKey == null || strEncryptKey == "")
                                {
                                    MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    return false;
                                }
                                // bLocalRestore picks which key controls are filled:
                                // txtEncryptionKey with rbHex for local restore, txtKey with
                                // rbHexFormat otherwise. In both cases the hex option is checked
                                // and locked, the ASCII choice is disabled, and the key box is
                                // hidden in favour of txtEnKey or txtEKey.
                                if (bLocalRestore == true)
                                {
                                    txtEncryptionKey.Enabled = false;
                                    txtEncryptionKey.Text = strEncryptKey;
                                    chkText.Enabled = false;
                                    chkText.Checked = false;
                                    //----To set the visibility of the encryption key text box-----
                                    txtEnKey.Visible = true;
                                    txtEncryptionKey.Visible = false;
                                    rbHex.Checked = true; ;
                                    rbHex.Enabled = false;
                                    rbAscii.Enabled = false;
                                }
                                else
                                {
                                    txtKey.Enabled = false;
                                    txtKey.Text = strEncryptKey;
                                    chkAscii.Enabled = false;
                                    chkAscii.Checked = false;
                                    //----To set the visibility of the encryption key text box-----
                                    txtKey.Visible = false;
                                    txtEKey.Visible = true;
                                    rbHexFormat.Checked = true;
                                    rbHexFormat.Enabled = false;
                                    rbAsciiFormat.Enabled = false;
                                }

                                strMethod = ReadStringFromVar("", "EncryptMethod", strDecOutput);
                                rbManager.WriteLog("strMethod : " + strMethod, 0);
                                // From this check on, a failure returns false after the key
                                // controls above were already filled and disabled.
                                if (strMethod == null || strMethod == "")
                                {
                                    MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    return false;
                                }
                                // Convert.ToInt32 throws on non-numeric text, which lands in the
                                // outer catch and returns false. For example, "2" selects
                                // cmbMethod index 2 and "0" maps to index 1. A negative value
                                // leaves the combo unchanged and still enabled, and an index past
                                // the combo's items throws into the catch.
                                iMethod = Convert.ToInt32(strMethod);
                                if (iMethod > 0)
                                {
                                    frmMyServer.cmbMethod.SelectedIndex = iMethod;
                                    frmMyServer.cmbMethod.Enabled = false;
                                }
                                else if (iMethod == 0)
                                {
                                    frmMyServer.cmbMethod.SelectedIndex = 1;
                                    frmMyServer.cmbMethod.Enabled = false;
                                }

                                rbManager.WriteLog("bLocalRestore : " + bLocalRestore, 0);
                                // Login, password, account and server URL are read only for
                                // non-local restores; a local restore goes straight to the port
                                // check.
                                if (bLocalRestore == false)
                                {

                                    // Each login value has a primary key and an alternate key
                                    // name, Username and then FTPLogin; whichever is found fills
                                    // and locks txtFTPUser.
                                    strFTPLogin = strMethod = ReadStringFromVar("", "Username", strDecOutput);
                                    if (strFTPLogin == null || strFTPLogin == "")
                                    {
                                        strFTPLogin = strMethod = ReadStringFromVar("", "FTPLogin", strDecOutput);
                                        if (strFTPLogin == null || strFTPLogin == "")
                                        {
                                            MessageBox.Show("Key File does not have Login Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            return false;
                                        }
                                        else
                                        {
                                            txtFTPUser.Text = strFTPLogin;
                                            txtFTPUser.Enabled = false;
                                        }

                                    }
                                    else
                                    {
                                        txtFTPUser.Text = strFTPLogin;
                                        txtFTPUser.Enabled = false;
                                    }

                                    // The password falls back from Password to FTPPassword in the
                                    // same way and locks txtFTPPassword.
                                    strFTPPass = strMethod = ReadStringFromVar("", "Password", strDecOutput);
                                    if (strFTPPass == null || strFTPPass == "")
                                    {
                                        strFTPPass = strMethod = ReadStringFromVar("", "FTPPassword", strDecOutput);
                                        if (strFTPPass == null || strFTPPass == "")
                                        {
                                            MessageBox.Show("Key File does not have Password Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            return false;
                                        }
                                        else
                                        {
                                            txtFTPPassword.Text = strFTPPass;
                                            txtFTPPassword.Enabled = false;
                                        }
                                    }
                                    else 
                                    {
                                        txtFTPPassword.Text = strFTPPass;
                                        txtFTPPassword.Enabled = false;
                                    }

                                    // A value found under Auth is shown in txtFTPAccountGroup and
                                    // stored in sAccount. A value found under Authentication sets
                                    // only sAccount and leaves the text box as it was.
                                    strFTPAcc = strMethod = ReadStringFromVar("", "Auth", strDecOutput);
                                    if (strFTPAcc == null || strFTPAcc == "")
                                    {
                                        strFTPAcc = strMethod = ReadStringFromVar("", "Authentication", strDecOutput);
                                        if (strFTPAcc == null || strFTPAcc == "")
                                        {
                                            MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            return false;
                                        }
                                        else
                                        {
                                            sAccount = strFTPAcc;
                                        }
                                    }
                                    else
                                    {
                                        txtFTPAccountGroup.Text = strFTPAcc;
                                        sAccount= strFTPAcc;
                                    }

                                    // A ServerURL value found on the first lookup sets both
                                    // txtFTPURL and sFTPurl.
                                    _strFTPURL = strMethod = ReadStringFromVar("", "ServerURL", strDecOutput);
                                    if (_strFTPURL == null || _strFTPURL == "")
                                    {
                                        _strFTPURL = strMethod = ReadStringFromVar("", "ServerURL", strDecOutput);
                                        if (_strFTPURL == null || _strFTPURL == "")
                                        {
                                            MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            return false;
                                        }
                                        else
                                        {
                                            sFTPurl = _strFTPURL;
                                        }
                                    }
                                    else
                                    {
                                        txtFTPURL.Text = _strFTPURL;
                                        sFTPurl = _strFTPURL;
                                    }
                                }

                                // FTPPort is required for local and remote restores alike, so a
                                // missing port returns false even after every other value was
                                // applied. Only the first lookup branch also fills txtFTPPort.
                                strFTPPort = strMethod = ReadStringFromVar("", "FTPPort", strDecOutput);
                                if (strFTPPort == null || strFTPPort == "")
                                {
                                    strFTPPort = strMethod = ReadStringFromVar("", "FTPPort", strDecOutput);
                                    if (strFTPPort == null || strFTPPort == "")
                                    {
                                        MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                        return false;
                                    }
                                    else
                                    {
                                        sFTPport = strFTPPort;
                                    }
                                }
                                else
                                {
                                    txtFTPPort.Text = strFTPPort;
                                    sFTPport = strFTPPort;
                                }
                               
                                
                                
                                // Reached only after every required value for the current restore
                                // mode was found.
                                bStatus = true;
                            }
                            else
                            {
                                MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                bStatus = false;
                            }
                        }
                        else
                        {
                            MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            bStatus = false;
                        }
                    }
                    else
                    {
                        // With no Recover.ini, recovery.dat is passed to RBRecovery.exe. In DR
                        // mode the single argument becomes the path plus "$$$DR", e.g.
                        // C:\keys\recovery.dat$$$DR.
                        if (Manager.sCommArg == "DR")
                        {
                            if (Manager.bsDRLog == true)
                            {
                                rbManager.WriteLog("Process.Start().", 0);
                            }
                            // Process.Start gets a bare file name here; if it can't be found, the
                            // exception goes to the catch below, which retries with the full path.
                            Process.Start("RBRecovery.exe", strFile + "$$$" + Manager.sCommArg);
                        }
                        else
                        {
                            if (Manager.bsDRLog == true)
                            {
                                rbManager.WriteLog("Process.Start()...", 0);
                            }
                            Process.Start("RBRecovery.exe", strFile);
                        }
                        if (Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("Process.End().", 0);
                        }
                        // The form closes after the launch while bStatus stays false, so the
                        // caller sees false even when the launch succeeded.
                        Close();
                        if (Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("Close().", 0);
                        }
                        this.Hide();
                        if (Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("Hide().", 0);
                        }
                    }
                }
                else
                {
                    MessageBox.Show("Key File(recovery.dat)  doesn't exist in this location, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    bStatus = false;
                }
            }
            catch (Exception eRD)
            {
                 // Every exception from the body ends here, so the method returns false whatever
                 // happens in this handler.
                 String  errMsg = eRD.Message;
                 if (Manager.bsDRLog == true)
                 {
                     rbManager.WriteLog("Error in ReadKeyFile(). Err -- " + errMsg, 0);
                 }
                 try
                 {
                     // Only this exact message text triggers the retry. It matches the error
                     // Process.Start raises when the bare executable name isn't found; other
                     // errors are only logged.
                     if (errMsg == "The system cannot find the file specified")
                     {
                         // The retry builds the full path to RBRecovery.exe in the executable's
                         // folder and passes the same argument as the first attempt.
                         String _exePath = System.IO.Path.GetDirectoryName(Application.ExecutablePath);
                         _exePath = rbManager.AppendBS(_exePath) + "RBRecovery.exe";
                         if (Manager.sCommArg == "DR")
                         {
                             if (Manager.bsDRLog == true)
                             {
                                 rbManager.WriteLog("Process.Start().", 0);
                             }
                             Process.Start(_exePath, strFile + "$$$" + Manager.sCommArg);
                         }
                         else
                         {
                             if (Manager.bsDRLog == true)
                             {
                                 rbManager.WriteLog("Process.Start()...", 0);
                             }
                             Process.Start(_exePath, strFile);
                         }
                         if (Manager.bsDRLog == true)
                         {
                             rbManager.WriteLog("Process.End().", 0);
                         }
                         Close();
                         if (Manager.bsDRLog == true)
                         {
                             rbManager.WriteLog("Close().", 0);
                         }
                         this.Hide();
                         if (Manager.bsDRLog == true)
                         {
                             rbManager.WriteLog("Hide().", 0);
                         }
                     }
                 }
                 catch (Exception ex)
                 {
                     // A failed retry is shown to the user only when Manager.bsDRLog is set;
                     // otherwise nothing reports it.
                     if (Manager.bsDRLog == true)
                     {
                         MessageBox.Show("Error in reading Key File, Please reinstall the application and try again.", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                         rbManager.WriteLog("Error in ReadKeyFile()... Err -- " + ex.Message.ToString(), 0);
                     }
                 }
            }
            return bStatus;
        }

        /// <summary>
        /// Runs the same Recover.ini, decryption and validation sequence as ReadKeyFile_Old1, with
        /// the same partial update of controls on failure. It differs only in two places. It
        /// launches RBRecovery.exe by bare name, without logging and without a full-path retry. Its
        /// catch shows the reinstall message for every exception.
        /// </summary>
        private bool ReadKeyFile_old(string strPath)
        {
            bool bStatus = false;
            string strFile = null;
            bool bResult = false;
            string strEncryptKey = null;
            string strMethod = null;
            string strFTPLogin = null;
            string strFTPPass = null;
            string strFTPAcc = null;
            string _strFTPURL = null;
            int iMethod = 0;
            string strDecOutput = null;
            string strFTPPort = null;
            rbManager.WriteLog("ReadKeyFile()...", 0);
            try
            {
                if (Manager.bsDRLog == true)
                {
                    rbManager.WriteLog("strPath : " + strPath, 0);
                }
                strFile = System.IO.Path.Combine(strPath, "recovery.dat");
                if (Manager.bsDRLog == true)
                {
                    rbManager.WriteLog("strFile : " + strFile, 0);
                }
                if (File.Exists(strFile) == true)
                {
                    String _tempPath = Path.GetDirectoryName(Application.ExecutablePath);
                    // As above, the INI comes from the executable's folder, takes precedence over
                    // recovery.dat and is deleted after reading.
                    if (File.Exists(rbManager.AppendBS(_tempPath) + "Recover.ini"))
                    {
                        _tempPath = rbManager.AppendBS(_tempPath) + "Recover.ini";
                        if (File.Exists(_tempPath))
                        {
                            IniFile _iniFile = new IniFile(_tempPath);
                            strDecOutput = "ServerURL=" + _iniFile.IniReadValue("Login", "ServerURL");
                            strDecOutput = strDecOutput + "\rFTPPort=" + _iniFile.IniReadValue("Login", "FTPPort");
                            strDecOutput = strDecOutput + "\rAuth=" + _iniFile.IniReadValue("Login", "Auth");
                            strDecOutput = strDecOutput + "\rUsername=" + _iniFile.IniReadValue("Login", "Username");
                            strDecOutput = strDecOutput + "\rPassword=" + _iniFile.IniReadValue("Login", "Password");
                            strDecOutput = strDecOutput + "\rEncryptpw=" + _iniFile.IniReadValue("Login", "Encryptpw");
                            strDecOutput = strDecOutput + "\rEncryptMethod=" + _iniFile.IniReadValue("Login", "EncryptMethod");
                            bResult = true;
                            if (File.Exists(_tempPath))
                            {
								File.Delete(_tempPath);
                            }
                        }
                        rbManager.WriteLog("strFile exist", 0);
                        if (bResult == false)
                        {
                            // Decryption runs only when the inner existence check fails, leaving
                            // bResult false.
                            bResult = DecryptFileinMemory(strFile, ref strDecOutput, "RECOVERY_FILE_KEY_PLACEHOLDER", 0, true);
                        }
                        rbManager.WriteLog("DecryptFileinMemory : " + bResult, 0);
                        if (bResult == true)
                        {
                            if (strDecOutput != null && strDecOutput != "")
                            {
                                if (Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("strDecOutput length : " + strDecOutput.Length, 0);
                                }
                                //----To read encrypted key from key file-----
                                strEncryptKey = ReadStringFromVar("", "Encryptpw", strDecOutput);
                                // A missing key returns before any control is touched.
                                if (strEncryptKey == null || strEncryptKey == "")
                                {
                                    MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    return false;
                                }
                                if (bLocalRestore == true)
                                {
                                    txtEncryptionKey.Enabled = false;
                                    txtEncryptionKey.Text = strEncryptKey;
                                    chkText.Enabled = false;
                                    chkText.Checked = false;
                                    //----To set the visibility of the encryption key text box-----
                                    txtEnKey.Visible = true;
                                    txtEncryptionKey.Visible = false;
                                    rbHex.Checked = true; ;
                                    rbHex.Enabled = false;
                                    rbAscii.Enabled = false;
                                }
                                else
                                {
                                    txtKey.Enabled = false;
                                    txtKey.Text = strEncryptKey;
                                    chkAscii.Enabled = false;
                                    chkAscii.Checked = false;
                                    //----To set the visibility of the encryption key text box-----
                                    txtKey.Visible = false;
                                    txtEKey.Visible = true;
                                    rbHexFormat.Checked = true;
                                    rbHexFormat.Enabled = false;
                                    rbAsciiFormat.Enabled = false;
                                }

                                strMethod = ReadStringFromVar("", "EncryptMethod", strDecOutput);
                                rbManager.WriteLog("strMethod : " + strMethod, 0);
                                if (strMethod == null || strMethod == "")
                                {
                                    MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                    return false;
                                }
                                // This uses the same mapping as above: "0" selects index 1 and
                                // positive values select that index. Negative values leave the
                                // combo enabled, and non-numeric text throws into the catch.
                                iMethod = Convert.ToInt32(strMethod);
                                if (iMethod > 0)
                                {
                                    frmMyServer.cmbMethod.SelectedIndex = iMethod;
                                    frmMyServer.cmbMethod.Enabled = false;
                                }
                                else if (iMethod == 0)
                                {
                                    frmMyServer.cmbMethod.SelectedIndex = 1;
                                    frmMyServer.cmbMethod.Enabled = false;
                                }

                                rbManager.WriteLog("bLocalRestore : " + bLocalRestore, 0);
                                if (bLocalRestore == false)
                                {

                                    strFTPLogin = strMethod = ReadStringFromVar("", "Username", strDecOutput);
                                    if (strFTPLogin == null || strFTPLogin == "")
                                    {
                                        strFTPLogin = strMethod = ReadStringFromVar("", "FTPLogin", strDecOutput);
                                        if (strFTPLogin == null || strFTPLogin == "")
                                        {
                                            MessageBox.Show("Key File does not have Login Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            return false;
                                        }
                                        else
                                        {
                                            txtFTPUser.Text = strFTPLogin;
                                            txtFTPUser.Enabled = false;
                                        }

                                    }
                                    else
                                    {
                                        txtFTPUser.Text = strFTPLogin;
                                        txtFTPUser.Enabled = false;
                                    }

                                    strFTPPass = strMethod = ReadStringFromVar("", "Password", strDecOutput);
                                    if (strFTPPass == null || strFTPPass == "")
                                    {
                                        strFTPPass = strMethod = ReadStringFromVar("", "FTPPassword", strDecOutput);
                                        if (strFTPPass == null || strFTPPass == "")
                                        {
                                            MessageBox.Show("Key File does not have Password Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            return false;
                                        }
                                        else
                                        {
                                            txtFTPPassword.Text = strFTPPass;
                                            txtFTPPassword.Enabled = false;
                                        }
                                    }
                                    else
                                    {
                                        txtFTPPassword.Text = strFTPPass;
                                        txtFTPPassword.Enabled = false;
                                    }

                                    strFTPAcc = strMethod = ReadStringFromVar("", "Auth", strDecOutput);
                                    if (strFTPAcc == null || strFTPAcc == "")
                                    {
                                        strFTPAcc = strMethod = ReadStringFromVar("", "Authentication", strDecOutput);
                                        if (strFTPAcc == null || strFTPAcc == "")
                                        {
                                            MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            return false;
                                        }
                                        else
                                        {
                                            sAccount = strFTPAcc;
                                        }
                                    }
                                    else
                                    {
                                        txtFTPAccountGroup.Text = strFTPAcc;
                                        sAccount = strFTPAcc;
                                    }

                                    _strFTPURL = strMethod = ReadStringFromVar("", "ServerURL", strDecOutput);
                                    if (_strFTPURL == null || _strFTPURL == "")
                                    {
                                        _strFTPURL = strMethod = ReadStringFromVar("", "ServerURL", strDecOutput);
                                        if (_strFTPURL == null || _strFTPURL == "")
                                        {
                                            MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                            return false;
                                        }
                                        else
                                        {
                                            sFTPurl = _strFTPURL;
                                        }
                                    }
                                    else
                                    {
                                        txtFTPURL.Text = _strFTPURL;
                                        sFTPurl = _strFTPURL;
                                    }
                                }

                                // The port is required for local and remote restores alike, as
                                // above.
                                strFTPPort = strMethod = ReadStringFromVar("", "FTPPort", strDecOutput);
                                if (strFTPPort == null || strFTPPort == "")
                                {
                                    strFTPPort = strMethod = ReadStringFromVar("", "FTPPort", strDecOutput);
                                    if (strFTPPort == null || strFTPPort == "")
                                    {
                                        MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                        return false;
                                    }
                                    else
                                    {
                                        sFTPport = strFTPPort;
                                    }
                                }
                                else
                                {
                                    txtFTPPort.Text = strFTPPort;
                                    sFTPport = strFTPPort;
                                }



                                bStatus = true;
                            }
                            else
                            {
                                MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                                bStatus = false;
                            }
                        }
                        else
                        {
                            MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                            bStatus = false;
                        }
                    }
                    else
                    {
                        // This launch is the same as above, but if the executable can't be found
                        // the exception reaches the catch, which shows the reinstall message
                        // instead of retrying.
                        if (Manager.sCommArg == "DR")
                        {
                            Process.Start("RBRecovery.exe", strFile + "$$$" + Manager.sCommArg);
                        }
                        else
                        {
                            Process.Start("RBRecovery.exe", strFile);
                        }
                        Close();
                        this.Hide();
                    }
                }
                else
                {
                    MessageBox.Show("Key File(recovery.dat)  doesn't exist in this location, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    bStatus = false;
                }
            }
            catch (Exception eRD)
            {
                // Every exception, including a bad EncryptMethod number or an out-of-range combo
                // index, shows this message and returns false.
                MessageBox.Show("Error in reading Key File, Please reinstall the application and try again.", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                String errMsg = eRD.Message;
            }
            return bStatus;
        }

		/// <summary>
		/// Keeps strDisplayText and lblProgress holding the same status text; btnCancel_Click uses
		/// it to show "Cancelling...".
		/// </summary>
		public void setDisplayText(string strText)
		{
			strDisplayText=strText;
			lblProgress.Text=strText;
		}
		/// <summary>
		/// Adds to the bar and clamps at ProgressMax. With Value 95, increment 10 and maximum 100,
		/// the result 105 is not below 100, so the bar is set to 100. A result below the bar's
		/// Minimum makes the Value setter throw; the empty catch then leaves the bar unchanged.
		/// </summary>
		public void IncrementProgress(int intIncrement)
		{
			try
			{
				int _intTemp = prgDisaster.Value + intIncrement;
				if (_intTemp < ProgressMax)
					prgDisaster.Value = _intTemp;
				else
					prgDisaster.Value = ProgressMax;

			}
			catch (Exception err)
			{
			}
		}
		/// <summary>
		/// Applies the same clamping as IncrementProgress to the same prgDisaster bar.
		/// </summary>
		public void IncrementProgressForDR(int intIncrement)
		{
			try
			{
				int _intTemp = prgDisaster.Value + intIncrement;
				if (_intTemp < ProgressMax)
					prgDisaster.Value = _intTemp;
				else
					prgDisaster.Value = ProgressMax;

			}
			catch (Exception err)
			{
			}
		}
		/// <summary>
		/// Both branches assign intValue as given, so no clamping happens here. A value outside
		/// Minimum..Maximum makes the setter throw, and the catch drops it, leaving the previous
		/// value.
		/// </summary>
		public void SetProgressValue(int intValue)
		{
			try
			{
				if (intValue < ProgressMax)
					prgDisaster.Value = intValue;
				else
					prgDisaster.Value = intValue;

			}
			catch (Exception err)
			{
			}
		}
		/// <summary>
		/// Reads and writes prgDisaster.Maximum directly, so the clamps in the increment methods
		/// follow any change made through this property.
		/// </summary>
		public int ProgressMax
		{
			get
			{
				return prgDisaster.Maximum;
			}
			set
			{
				prgDisaster.Maximum = value;
			}
		}
		/// <summary>
		/// Switches between the input panels and the progress panel: true shows inputs and hides
		/// progress, false does the reverse. bStarted is set to the opposite, and btnCancel_Click
		/// reads it to choose between flagging cancellation and closing the form.
		/// </summary>
		public void ShowDisplay(bool bInputPanel)
		{
			this.Cursor = Cursors.Arrow;
			if(bLocalRestore)
			{
				grpProgress.Visible = !bInputPanel;
								
				// On local step 1, a prior step-2 failure (bLocalFailureStep2) reopens grpInput
				// with Back and clears the flag. Otherwise grpWebInput is shown and
				// bWebRestoreInitialStage is set, which the non-local branch reads to choose its
				// prompt.
				if(bLocalStep1)
				{
                    if (bLocalFailureStep2)
                    {
                        grpInput.Visible = bInputPanel;
                        btnBack.Visible = bInputPanel;
                        bLocalFailureStep2 = false;
                    }
                    else
                    {
                        grpWebInput.Visible = bInputPanel;
                        bWebRestoreInitialStage = true;
                    }
					
				}
				else
				{
					grpInput.Visible = bInputPanel;
					btnBack.Visible=bInputPanel;
					bLocalFailureStep2=false;
				}
				// grpInput is set here after the branch above, so its visibility matches
				// bInputPanel in every local case.
				grpInput.Visible = bInputPanel;
				btnNext.Visible = bInputPanel;
				bStarted = !bInputPanel;
				lblHead.Visible =bInputPanel;
				chkText.Enabled = bInputPanel;
				txtEncryptionKey.Enabled = bInputPanel;
				// cmbMethod lives on frmMyServer, so showing inputs re-enables the combo that the
				// key-file readers lock.
				frmMyServer.cmbMethod.Enabled = bInputPanel;
				lblHead.Text ="Please enter the following fields.";
			}
			else
			{
				
				grpProgress.Visible = !bInputPanel;
				
				// bWebRestoreInitialStage chooses between the option selection in grpWebInput and
				// field entry in grpRestore with Back.
				if(bWebRestoreInitialStage)
				{
					lblHead.Text ="Please select an option.";
					grpWebInput.Visible=bInputPanel;
				}
				else
				{
					lblHead.Text ="Please enter the following fields.";
					grpRestore.Visible=bInputPanel ;
					btnBack.Visible=bInputPanel;
				}
				btnNext.Visible = bInputPanel;
				bStarted = !bInputPanel;
				lblHead.Visible =bInputPanel;
				// When inputs show, the remote key, user and password controls are re-enabled,
				// undoing any lock set by the key-file readers.
				chkAscii.Enabled = bInputPanel;
				txtKey.Enabled = bInputPanel;
				frmMyServer.cmbMethod.Enabled = bInputPanel;
				txtFTPUser.Enabled = bInputPanel;
				txtFTPPassword.Enabled = bInputPanel;
			}
		}
		/// <summary>
		/// Reads the letter after the first '(' in strFile. For example, "data(P).bin" yields 'P'
		/// and returns true, while 'B' or any other letter returns false. A name with no '(' or
		/// with '(' at index 0 also returns false. A name ending in '(' makes Substring throw,
		/// since no letter follows.
		/// </summary>
		private bool isPatch(string strFile)
		{
			int a_int;
			int b_int;
			bool _isPatch = false;
			string _ext="P";
			//Possible file types B = BaseFile P = PataFile

			// Check if the File provided is a Patch or Base
			a_int = strFile.IndexOf('(');
			b_int = strFile.IndexOf(')');
			if(a_int>0)
			{
				_ext = strFile.Substring(a_int+1,1);
				if(_ext == "P")
					_isPatch = true;
				else if(_ext == "B")
					_isPatch = false;
			}
			return _isPatch;
		}
		/// <summary>
		/// Applies strPatch to strSource through the Pwa functions, writing strDest, and judges the
		/// outcome from PwaGetRunningStatus rather than from PwaApplyPatch's return value. Success
		/// also needs a non-empty strDest; only then are the patch and source files deleted. Any
		/// exception is logged when developer logging is on and returns false.
		/// </summary>
		public bool ApplyBitbackup(string strSource,string strPatch,string strDest)
		{
			long _result = 0;
			long _stat = 0;
			bool _patchStatus = false;
			try
			{
				// call dll/ api to decompreess the bitbackup base file
				if(Manager.DevLog.ToUpper()=="TRUE" || Manager.DevLog.ToUpper()=="SREST")Manager.WriteLog("Calling ApplyBitbackup()...",3);
				if(Manager.DevLog.ToUpper()=="TRUE" || Manager.DevLog.ToUpper()=="SREST")
				{
					Manager.WriteLog("strSource - " + strSource,3);
					Manager.WriteLog("strSource - " + strPatch,3);
					Manager.WriteLog("strSource - " + strDest,3);
				}
				PwaEnableThreadMode(0);
				_result = PwaApplyPatch(strPatch, strSource, strDest);

				_stat = PwaGetRunningStatus();
				// The status is compared as text against one fixed negative value, which counts as
				// success. This test must come before the _stat < 0 branch, which would otherwise
				// treat that value as an error.
				if(_stat.ToString() =="-4294901761")
				{
					FileInfo _fileinfo = new FileInfo(strDest);
					if (_fileinfo.Exists)
					{
						// Inputs are deleted only once a non-empty output exists, so a failed
						// patch leaves both files in place for another attempt.
						if (_fileinfo.Length > 0)
						{
							_patchStatus = true;
							if(File.Exists(strPatch))File.Delete(strPatch);
							if(File.Exists(strSource))File.Delete(strSource);
						}
					}
				}
				else if(_stat <0)
				{
					// Any other negative status is logged as an error and returns false with both
					// input files kept.
					if(Manager.DevLog.ToUpper()=="TRUE" || Manager.DevLog.ToUpper()=="SREST")Manager.WriteLog("Error on Applying Patch: couldn't apply patch, ERROR CODE: "+ _stat +" Filename: " + strSource, 3);
					return false;
				}
				else
				{
					// Non-negative statuses below 100 fall through and return false without
					// deleting anything. Statuses of 100 and above count as finished, subject to
					// the same non-empty output test.
					if(_stat >=100)
					{
						FileInfo _fileinfo = new FileInfo(strDest);
						if (_fileinfo.Exists)
						{
							if (_fileinfo.Length > 0)
							{
								_patchStatus = true;
								if(File.Exists(strPatch))File.Delete(strPatch);
								if(File.Exists(strSource))File.Delete(strSource);
							}
						}
					}
				}
			}
			catch(Exception err)
			{
				if(Manager.DevLog.ToUpper()=="TRUE" || Manager.DevLog.ToUpper()=="SREST")Manager.WriteLog("Error in applying Patch to the Base File, File: "+ strSource +" Error: "+ err.Message,3);
				return false;
			}
			return _patchStatus;
		}
		/// <summary>
		/// e.UserData carries the bool flag attached to each zip item; the guard tests its text
		/// form before the cast, and the flag is read without further action here.
		/// </summary>
		private void zEvents_ByteProgression(object source, ByteProgressionEventArgs e)
		{
			if(!(((object)e.UserData).ToString()=="" || (object)e.UserData.ToString()==null))
			{
				bool bAppFile = (bool)e.UserData; //used to differentiate between app files and non app files
			}
		}
		private void zEvents_ItemProgression(object source, ItemProgressionEventArgs e)
		{
			// The cast requires every queued item to carry a bool in UserData; anything else
			// throws here.
			bool bAppFile = (bool)e.UserData; //used to differentiate between app files and non app files
		}
		/// <summary>
		/// Logs the item's exception with wording chosen by the flag: true produces the base-file
		/// message, false the general one.
		/// </summary>
		private void zEvents_ItemException(object source, ItemExceptionEventArgs e)
		{
			bool bAppFile = (bool)e.UserData; //used to differentiate between app files and non app files
			if(bAppFile==true)
				Manager.WriteLog("Error in Decompressing Base File, Error Info: " + e.Exception.Message,0);
			else
				Manager.WriteLog("Error in Decompressing File, Error Info: " + e.Exception.Message,0);
		}
		/// <summary>
		/// The shared fldrBrowserDlg keeps its SelectedPath between uses, so each browse starts
		/// from the last folder picked by any browse button. Cancel leaves txtRoot unchanged.
		/// </summary>
		private void btnBrowseRoot_Click(object sender, System.EventArgs e)
		{
			if(DialogResult.OK == fldrBrowserDlg.ShowDialog())
			{
				txtRoot.Text = fldrBrowserDlg.SelectedPath;
			}
		}

		/// <summary>
		/// Uses the same shared dialog as btnBrowseRoot_Click; only OK writes the chosen folder
		/// into txtTemp.
		/// </summary>
		private void btnBrowseTemp_Click(object sender, System.EventArgs e)
		{
			if(DialogResult.OK == fldrBrowserDlg.ShowDialog())
			{
				txtTemp.Text = fldrBrowserDlg.SelectedPath;
			}
		}

		/// <summary>
		/// bStarted is true while ShowDisplay has the progress panel up. During a run, Cancel only
		/// raises bCancelled and shows "Cancelling...", leaving the form open; otherwise it closes
		/// the form.
		/// </summary>
		private void btnCancel_Click(object sender, System.EventArgs e)
		{
			if(bStarted)
			{
				bCancelled = true;
				setDisplayText("Cancelling...");
			}
			else
				Close();
		}

		/// <summary>
		/// Hands the selected folder to ReadKeyFile; the returned status is ignored here.
		/// </summary>
		private void btnKeyFile_Click(object sender, System.EventArgs e)
		{
			if(DialogResult.OK == fldrBrowserDlg.ShowDialog())
			{
				ReadKeyFile(fldrBrowserDlg.SelectedPath);
			}
		}

		/// <summary>
		/// Shows the progress panel and steps the bar from 0 to 100 in one synchronous loop on the
		/// UI thread. lblProgress shows 0 to 99 and stays at "99" while the bar ends at 100.
		/// </summary>
		private void button5_Click(object sender, System.EventArgs e)
		{
			grpInput.Visible = false;
			grpProgress.Visible = true;
			prgDisaster.Maximum =100;
			for(int cnt=0;cnt<=100;cnt++)
			{
				if(cnt < 100)
					lblProgress.Text = Convert.ToString(cnt);
				prgDisaster.Value=cnt;
			}
		}

		/// <summary>
		/// Does the same as btnKeyFile_Click: the chosen folder goes to ReadKeyFile and the result
		/// is ignored.
		/// </summary>
		private void btnKey_Click(object sender, System.EventArgs e)
		{
			if(DialogResult.OK == fldrBrowserDlg.ShowDialog())
			{
				ReadKeyFile(fldrBrowserDlg.SelectedPath);
			}
		}

		/// <summary>
		/// Returns the server to use from the semicolon-separated strFTPURL, moving to the next
		/// entry when bFailsafe is true. With "a;b;c", a first call with false splits the list,
		/// sets miFailsafeCount to 3 and returns "a". Calls with true then return "b", "c", and
		/// then null while resetting miFailsafeIX to 0. A null or empty strFTPURL returns null and
		/// leaves the state untouched.
		/// </summary>
		private String CurrentServer(bool bFailsafe)
		{
			String strCurrentIP = null;

			if (strFTPURL != null && strFTPURL != "")
			{
				// Only this branch fills mIPArray and miFailsafeCount, so a call with false must
				// come before the first failover call. After a failover, calls with false return
				// the current entry instead of restarting.
				if (miFailsafeIX == 0 && bFailsafe==false)
				{
					mIPArray = strFTPURL.Split(';');
					miFailsafeCount = mIPArray.Length;
					// A list without ';' uses the whole string. For example, "a" returns "a" with
					// miFailsafeCount 1, so the next failover call returns null.
					if (strFTPURL.IndexOf(";") > 0)
						strCurrentIP = mIPArray.GetValue(miFailsafeIX).ToString();
					else
						strCurrentIP = strFTPURL;
				}
				else
				{
					if (bFailsafe)
					{
						miFailsafeIX += 1;
						// Running past the last entry wraps the index to 0 and returns null to
						// signal that the list is exhausted; the next call with false re-splits
						// the list and starts again at the first entry.
						if (miFailsafeIX >= miFailsafeCount)
						{
							miFailsafeIX = 0;
							strCurrentIP = null;
						}
						else
							strCurrentIP = mIPArray.GetValue(miFailsafeIX).ToString();
					}
					else
						strCurrentIP = mIPArray.GetValue(miFailsafeIX).ToString();
				}
			}

			return strCurrentIP;
		}

	}
}
