/*
 * Two older variants of reading recovery settings for the encryption-key form. Each checks for
 * recovery.dat in the chosen folder, launches RBRecovery.exe on it, and waits in WaitForRecovery
 * with the Next button disabled. Each then reads the Login section of Recover.ini, found beside
 * the executable, into one carriage-return separated key=value string and deletes that file.
 * ReadStringFromVar then pulls the key, method and connection values from that string; they fill
 * and lock either the local-restore or the remote-restore controls and set sAccount, sFTPurl and
 * sFTPport. The two variants differ in how they recover from a launch that cannot find
 * RBRecovery.exe.
 */
using System;
using System.Windows.Forms;
using System.Data.OleDb;
using System.Diagnostics;
using System.IO;
using System.Threading;
using Restore.UIControls;


namespace RBRestoreControl {
  public partial class frmEncryptionKey : System.Windows.Forms.Form {

    /// <summary>
    /// Returns true only after Encryptpw, EncryptMethod and FTPPort were all found, plus the login,
    /// password, account and server values for a remote restore. Each missing value shows its own
    /// message box and returns false at once, leaving any controls already filled as they are. Side
    /// effects: Recover.ini is deleted after it is read, frmMyServer.cmbMethod is set and disabled,
    /// and several text boxes are filled and disabled.
    /// </summary>
    private bool ReadKeyFile_Old3(string strPath)
    {
      // The flag stays false on every path except the one near the end that follows a complete
      // parse.
      bool result = false;
      string strFile = null;
      string strDecOutput = null;
      bool bResult = false;
      string strEncrypt = null;
      string str = null;
      string strEncryptMethod = null;
      int EncryptMethod = 0;
      string strKey = null;
      string strUserName = null;
      string strAuth = null;
      string strServerURL = null;
      string strServerPort = null;
      rbManager.WriteLog("ReadKeyFile()...", 0);
      try
      {
        if (Manager.bsDRLog) rbManager.WriteLog("strPath : " + strPath, 0);

        // Example: strPath "D:\Backup" gives "D:\Backup\recovery.dat". Path.Combine adds the
        // separator only when strPath does not already end with one.
        strFile = Path.Combine(strPath, "recovery.dat");
        if (Manager.bsDRLog) rbManager.WriteLog("strFile : " + strFile, 0);
        // When recovery.dat is absent, nothing is launched and the else branch at the bottom shows
        // the not-found message.
        if (File.Exists(strFile))
        {

          /* decrypt recover.dat to a variable
           */

          System.Diagnostics.Process proc = null;
          // In DR mode the argument is the file path, then "$$$", then the mode, e.g.
          // "D:\Backup\recovery.dat$$$DR"; otherwise only the path is passed. This branch has no
          // local try, so a failed launch here goes straight to the outer catch.
          if (Manager.sCommArg == "DR")
          {
            if (Manager.bsDRLog) rbManager.WriteLog("Process.Start().", 0);
            proc = System.Diagnostics.Process.Start("RBRecovery.exe", strFile + "$$$" + Manager.sCommArg);
          }
          else
          {
            if (Manager.bsDRLog) rbManager.WriteLog("Process.Start()...", 0);
            // When the bare name cannot be found, the failure is caught here and the launch is
            // retried with the full path beside the running executable. Any other launch error is
            // swallowed and proc stays null, which makes WaitForRecovery fall back to a fixed
            // three-second sleep.
            try
            {
              proc = System.Diagnostics.Process.Start("RBRecovery.exe", strFile);
            }
            catch (Exception ex)
            {
              // Only this exact message text triggers the retry. If the retry launch itself fails,
              // it is not caught here and goes to the outer catch.
              if (ex.Message.ToString() == "The system cannot find the file specified")
              {
                string path1 = Path.GetDirectoryName(Application.ExecutablePath);
                path1 = rbManager.AppendBS(path1) + "RBRecovery.exe";

                // This test repeats the one above, but it sits inside the non-DR branch, so here
                // sCommArg is not "DR" and the path-only launch below is the one that runs.
                if (Manager.sCommArg == "DR")
                {
                  if (Manager.bsDRLog) rbManager.WriteLog("Process.Start().", 0);
                  proc = System.Diagnostics.Process.Start(path1, strFile + "$$$" + Manager.sCommArg);
                }
                else
                {
                  if (Manager.bsDRLog) rbManager.WriteLog("Process.Start()...", 0);
                  proc = System.Diagnostics.Process.Start(path1, strFile);
                }

                if (Manager.bsDRLog) rbManager.WriteLog("Process.End().", 0);
              }
            }
          }

          if (Manager.bsDRLog) rbManager.WriteLog("Process.End().", 0);



          /* Button-disable
           */

          btnNext.Enabled = false;
          // WaitForRecovery pumps window messages while it waits, so Next is disabled around the
          // call; a disabled button cannot be clicked during those DoEvents calls. It is
          // re-enabled only when the wait returns normally.
          WaitForRecovery(proc);
          btnNext.Enabled = true;


          // The settings file is looked for in the running executable's folder, not in strPath
          // where recovery.dat was found.
          string SettingFileName1 = "Recover.ini";

          string strPath11 = Path.GetDirectoryName(Application.ExecutablePath);

          // Without this file, all parsing is skipped and only the reinstall message is shown, so
          // result stays false.
          if (File.Exists(rbManager.AppendBS(strPath11) + SettingFileName1) == true)
          {
            strPath11 = rbManager.AppendBS(strPath11) + SettingFileName1;
            if (File.Exists(strPath11) == true)
            {
              // Each Login entry becomes one "Key=value" line, joined by "\r" in a fixed order
              // starting with ServerURL, e.g. "ServerURL=host\rFTPPort=21\rAuth=2...". All seven
              // keys are always written, each with whatever IniReadValue returns for it.
              IniFile MyIni = new IniFile(strPath11);
              strDecOutput = "ServerURL=" + MyIni.IniReadValue("Login", "ServerURL");
              strDecOutput = strDecOutput + "\r" + "FTPPort=" + MyIni.IniReadValue("Login", "FTPPort");
              strDecOutput = strDecOutput + "\r" + "Auth=" + MyIni.IniReadValue("Login", "Auth");
              strDecOutput = strDecOutput + "\r" + "Username=" + MyIni.IniReadValue("Login", "Username");
              strDecOutput = strDecOutput + "\r" + "Password=" + MyIni.IniReadValue("Login", "Password");
              strDecOutput = strDecOutput + "\r" + "Encryptpw=" + MyIni.IniReadValue("Login", "Encryptpw");
              strDecOutput = strDecOutput + "\r" + "EncryptMethod=" + MyIni.IniReadValue("Login", "EncryptMethod");
              // Setting bResult here skips the in-memory decryption below.
              bResult = true;
              if (File.Exists(strPath11) == true)
              {
                // The file is removed as soon as it has been read, so each later call needs a new
                // copy of it to be written first.
                File.Delete(strPath11);
              }
            }

            rbManager.WriteLog("strFile exist", 0);
            // bResult is still false here only when the settings file was not read in the block
            // above. In that case recovery.dat itself is decrypted in memory into strDecOutput,
            // and the call's return value decides whether parsing continues.
            if (bResult == false)
              bResult = DecryptFileinMemory(strFile,ref strDecOutput, "<key-file-password>", 0, true);
            rbManager.WriteLog("DecryptFileinMemory : " + bResult.ToString(), 0);
            if (bResult == true)
            {
              // Parsing also needs a non-empty string; null or "" falls through to the invalid-key
              // message.
              if (strDecOutput != null && strDecOutput != "")
              {
                if (Manager.bsDRLog) rbManager.WriteLog("strDecOutput length : " + strDecOutput.Length.ToString(), 0);
                // retrieve encryption key
                str = strEncrypt = ReadStringFromVar("", "Encryptpw", strDecOutput);
                // The encryption key is required for both restore kinds. When it is missing, the
                // method returns false before any control has been changed.
                if (str == null || str == "")
                {
                  // Key File not valid, Please select a different folder
                  MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                  return false;
                }


                // A local restore fills txtEncryptionKey but hides it and shows txtEnKey; a remote
                // restore does the same with txtKey and txtEKey. Both force hex format, clear and
                // disable the ASCII/text option, and disable the format choice so the loaded key
                // cannot be switched to another format.
                if (bLocalRestore == true)
                {
                  txtEncryptionKey.Enabled = false;
                  txtEncryptionKey.Text = strEncrypt;
                  chkText.Enabled = false;
                  chkText.Checked = false;
                  txtEnKey.Visible = true;
                  txtEncryptionKey.Visible = false;
                  rbHex.Checked = true;
                  rbHex.Enabled = false;
                  rbAscii.Enabled = false;
                }
                else
                {
                  txtKey.Enabled = false;
                  txtKey.Text = strEncrypt;
                  chkAscii.Enabled = false;
                  chkAscii.Checked = false;
                  txtKey.Visible = false;
                  txtEKey.Visible = true;
                  rbHexFormat.Checked = true;
                  rbHexFormat.Enabled = false;
                  rbAsciiFormat.Enabled = false;

                }

                // retrieve encryption method
                str = strEncryptMethod = ReadStringFromVar("", "EncryptMethod", strDecOutput);
                rbManager.WriteLog("strMethod : " + strEncryptMethod, 0);
                if (str == null || str == "")
                {
                  // Key File not valid, Please select a different folder
                  MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                  return false;
                }
                // Convert.ToInt32 throws on non-numeric text. That exception lands in the outer
                // catch, whose message test does not match it, so the method returns false without
                // showing any message box.
                EncryptMethod = Convert.ToInt32(strEncryptMethod);
                // Example mapping: 2 selects combo item 2 directly, while 0 selects item 1, the
                // same item that 1 selects. A negative value matches neither branch and leaves the
                // combo as it was, still enabled. An index past the last item makes SelectedIndex
                // throw, which also ends in the outer catch.
                if (EncryptMethod > 0)
                {
                  frmMyServer.cmbMethod.SelectedIndex = EncryptMethod;
                  frmMyServer.cmbMethod.Enabled = false;
                }
                else
                {
                  if (EncryptMethod == 0)
                  {
                    // If Encryptmethod was 0, the combobox item is 1
                    frmMyServer.cmbMethod.SelectedIndex = 1;
                    frmMyServer.cmbMethod.Enabled = false;
                  }
                }
                rbManager.WriteLog("bLocalRestore : " + bLocalRestore.ToString(), 0);
                // Login, password, account and URL are read only for a remote restore; a local
                // restore goes straight to the port.
                if (bLocalRestore == false)
                {
                  // Retrieve the FTP Login
                  strUserName = str = ReadStringFromVar("", "Username", strDecOutput);
                  // Each connection value tries its current key first and an alternate key second,
                  // here Username and then FTPLogin. The method fails only when both are empty;
                  // either way txtFTPUser receives the name and is disabled.
                  if (str == null || str == "")
                  {

                    strUserName = str = ReadStringFromVar("", "FTPLogin", strDecOutput);
                    if (str == null || str == "")
                    {

                      // Key File does not have Login Information, Please select a different folder
                      MessageBox.Show("Key File does not have Login Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                      return false;
                    }

                    txtFTPUser.Text = strUserName;
                    txtFTPUser.Enabled = false;
                    
                  }
                  else
                  {
                    txtFTPUser.Text = strUserName;
                    txtFTPUser.Enabled = false;
                  }

                  // Retrieve the FTP Password
                  strKey = str = ReadStringFromVar("", "Password", strDecOutput);
                  // The password follows the same two-key pattern, Password and then FTPPassword.
                  // The text box receives str, which holds the same text as strKey.
                  if (str == null || str == "")
                  {
                    strKey = str = ReadStringFromVar("", "FTPPassword", strDecOutput);
                    if (str == null || str == "")
                    {

                      // Key File does not have Password Information, Please select a different folder
                      MessageBox.Show("Key File does not have Password Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                      return false;
                    }

                    txtFTPPassword.Text = str;
                    txtFTPPassword.Enabled = false;
                  }
                  else
                  {
                    txtFTPPassword.Text = str;
                    txtFTPPassword.Enabled = false;
                  }


                  // Retrieve the FTP Account Index
                  strAuth = str = ReadStringFromVar("", "Auth", strDecOutput);
                  // Auth is tried first, then Authentication. The fallback path stores only
                  // sAccount; txtFTPAccountGroup is filled only when Auth itself was found.
                  if (str == null || str == "")
                  {
                    strAuth = str = ReadStringFromVar("", "Authentication", strDecOutput);
                    if (str == null || str == "")
                    {

                      // Key File does not have Account Information, Please select a different folder
                      MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                      return false;
                    }

                    sAccount = strAuth;

                  }
                  else
                  {
                    txtFTPAccountGroup.Text = str;
                    sAccount = str;
                  }


                  // Retrieve the FTP server url
                  strServerURL = str = ReadStringFromVar("", "ServerURL", strDecOutput);
                  // The second lookup repeats the ServerURL key. When it succeeds it sets only
                  // sFTPurl, while the first-try path also fills txtFTPURL.
                  if (str == null || str == "")
                  {
                    strServerURL = str = ReadStringFromVar("", "ServerURL", strDecOutput);
                    if (str == null || str == "")
                    {

                      // Key File does not have Account Information, Please select a different folder
                      MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                      return false;
                    }
                    sFTPurl = strServerURL;

                  }
                  else
                  {
                    txtFTPURL.Text = str;
                    sFTPurl = str;
                  }

                }
                // Retrieve the FTP port
                strServerPort = str = ReadStringFromVar("", "FTPPort", strDecOutput);
                // The port is required for both restore kinds, so a local restore without FTPPort
                // also fails here. As with the URL, the retry repeats the same key and sets only
                // sFTPport, while the first-try path also fills txtFTPPort.
                if (str == null || str == "")
                {
                  strServerPort = str = ReadStringFromVar("", "FTPPort", strDecOutput);
                  if (str == null || str == "")
                  {

                    // Key File does not have Account Information, Please select a different folder
                    MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                  }
                  sFTPport = strServerPort;
                }
                else
                {
                  txtFTPPort.Text = str;
                  sFTPport = str;
                }

                // Only this line reports success; by this point every required key has produced a
                // non-empty value.
                result = true;
              }
              else
              {
                // Key File not valid, Please select a different folder
                MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                result = false;
              }
            }
            else
            {
              // Key File not valid, Please select a different folder
              MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
              result = false;
            }
          }
          else
          {
            // Error in reading Key File, Please reinstall the application and try again.
            MessageBox.Show("Error in reading Key File, Please reinstall the application and try again.", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
          }
        }
        else
        {
          // Key File doesn't exist in this location, Please select a different folder
          MessageBox.Show("Key File(recovery.dat)  doesn't exist in this location, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
          result = false;
        }
      }
      catch (Exception ex)
      {
        // The outer catch receives any exception from the try: a failed DR launch, a failed retry
        // launch, a non-numeric method or a bad combo index. For a not-found launch error it
        // starts RBRecovery.exe once more from the executable's folder, without waiting for it or
        // reading Recover.ini, so the method still returns false. Every other error is only
        // logged, and only when bsDRLog is set.
        string Myerror = ex.Message;
        if (Manager.bsDRLog) rbManager.WriteLog("Error in ReadKeyFile(). Err -- " + Myerror, 0);
        try
        {
          if (Myerror == "The system cannot find the file specified")
          {
            string path1 = Path.GetDirectoryName(Application.ExecutablePath);
            path1 = rbManager.AppendBS(path1) + "RBRecovery.exe";

            if (Manager.sCommArg == "DR")
            {
              if (Manager.bsDRLog) rbManager.WriteLog("Process.Start().", 0);
              System.Diagnostics.Process.Start(path1, strFile + "$$$" + Manager.sCommArg);
            }
            else
            {
              if (Manager.bsDRLog) rbManager.WriteLog("Process.Start()...", 0);
              System.Diagnostics.Process.Start(path1, strFile);
            }

            if (Manager.bsDRLog) rbManager.WriteLog("Process.End().", 0);
          }
        }
        catch (Exception MyEx)
        {

          // A failure of that relaunch is swallowed. The message box and the log entry appear only
          // when bsDRLog is set, so with logging off the user sees nothing.
          if (Manager.bsDRLog)
          {
            MessageBox.Show("Error in reading Key File, Please reinstall the application and try again.", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
            rbManager.WriteLog("Error in ReadKeyFile()... Err -- " + MyEx.Message.ToString(), 0);
          }

        }
        

      }

      // False for every failure that did not return earlier, so the caller cannot tell from the
      // value which check failed.
      return result;
    }

    /// <summary>
    /// Parses the same keys with the same failure rules as ReadKeyFile_Old3, differing only in the
    /// launch and in the catch. No launch has a local retry, so a not-found RBRecovery.exe in
    /// either mode is handled only by the outer catch. That catch relaunches the program from the
    /// executable's folder and then closes and hides this form, while the method still returns
    /// false.
    /// </summary>
    private bool ReadKeyFile_Old2(string strPath)
    {
      bool result = false;
      string strFile = null;
      string strDecOutput = null;
      bool bResult = false;
      string strEncrypt = null;
      string str = null;
      string strEncryptMethod = null;
      int EncryptMethod = 0;
      string strKey = null;
      string strUserName = null;
      string strAuth = null;
      string strServerURL = null;
      string strServerPort = null;
      rbManager.WriteLog("ReadKeyFile()...", 0);
      try
      {
        if (Manager.bsDRLog) rbManager.WriteLog("strPath : " + strPath, 0);

        // The catch below reuses strFile for its relaunch, so the path built here is also what a
        // relaunched RBRecovery.exe receives. If Path.Combine throws, strFile stays null and the
        // not-found relaunch is not attempted.
        strFile = Path.Combine(strPath, "recovery.dat");
        if (Manager.bsDRLog) rbManager.WriteLog("strFile : " + strFile, 0);
        if (File.Exists(strFile))
        {

          /* decrypt recover.dat to a variable
           */

          System.Diagnostics.Process proc = null;
          // Both modes launch the bare file name. Any exception here skips the wait and the
          // settings file entirely and goes to the outer catch.
          if (Manager.sCommArg == "DR")
          {
            if (Manager.bsDRLog) rbManager.WriteLog("Process.Start().", 0);
            proc = System.Diagnostics.Process.Start("RBRecovery.exe", strFile + "$$$" + Manager.sCommArg);
          }
          else
          {
            if (Manager.bsDRLog) rbManager.WriteLog("Process.Start()...", 0);
            proc = System.Diagnostics.Process.Start("RBRecovery.exe", strFile);
          }



          if (Manager.bsDRLog) rbManager.WriteLog("Process.End().", 0);



          /* Button-disable
           */

          btnNext.Enabled = false;
          // Here proc can be null only when Process.Start returned no process object, because a
          // launch exception never reaches this line. In that case WaitForRecovery sleeps for
          // three seconds.
          WaitForRecovery(proc);
          btnNext.Enabled = true;


          string SettingFileName1 = "Recover.ini";

          string strPath11 = Path.GetDirectoryName(Application.ExecutablePath);

          // As in the variant above, a missing Recover.ini beside the executable leads only to the
          // reinstall message and a false result.
          if (File.Exists(rbManager.AppendBS(strPath11) + SettingFileName1) == true)
          {
            strPath11 = rbManager.AppendBS(strPath11) + SettingFileName1;
            if (File.Exists(strPath11) == true)
            {
              // Builds the same seven "\r"-joined Login entries, and the file is deleted right
              // after it is read.
              IniFile MyIni = new IniFile(strPath11);
              strDecOutput = "ServerURL=" + MyIni.IniReadValue("Login", "ServerURL");
              strDecOutput = strDecOutput + "\r" + "FTPPort=" + MyIni.IniReadValue("Login", "FTPPort");
              strDecOutput = strDecOutput + "\r" + "Auth=" + MyIni.IniReadValue("Login", "Auth");
              strDecOutput = strDecOutput + "\r" + "Username=" + MyIni.IniReadValue("Login", "Username");
              strDecOutput = strDecOutput + "\r" + "Password=" + MyIni.IniReadValue("Login", "Password");
              strDecOutput = strDecOutput + "\r" + "Encryptpw=" + MyIni.IniReadValue("Login", "Encryptpw");
              strDecOutput = strDecOutput + "\r" + "EncryptMethod=" + MyIni.IniReadValue("Login", "EncryptMethod");
              bResult = true;
              if (File.Exists(strPath11) == true)
              {
                File.Delete(strPath11);
              }
            }

            rbManager.WriteLog("strFile exist", 0);
            // Decryption of recovery.dat runs only when the block above did not read the settings
            // file.
            if (bResult == false)
              bResult = DecryptFileinMemory(strFile, ref strDecOutput, "<key-file-password>", 0, true);
            rbManager.WriteLog("DecryptFileinMemory : " + bResult.ToString(), 0);
            if (bResult == true)
            {
              if (strDecOutput != null && strDecOutput != "")
              {
                if (Manager.bsDRLog) rbManager.WriteLog("strDecOutput length : " + strDecOutput.Length.ToString(), 0);
                // retrieve encryption key
                str = strEncrypt = ReadStringFromVar("", "Encryptpw", strDecOutput);
                // A missing key makes the method return false before any control is touched.
                if (str == null || str == "")
                {
                  // Key File not valid, Please select a different folder
                  MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                  return false;
                }


                // Picks the local or the remote set of key controls, forces hex format and locks
                // the format choice, as in the variant above.
                if (bLocalRestore == true)
                {
                  txtEncryptionKey.Enabled = false;
                  txtEncryptionKey.Text = strEncrypt;
                  chkText.Enabled = false;
                  chkText.Checked = false;
                  txtEnKey.Visible = true;
                  txtEncryptionKey.Visible = false;
                  rbHex.Checked = true;
                  rbHex.Enabled = false;
                  rbAscii.Enabled = false;
                }
                else
                {
                  txtKey.Enabled = false;
                  txtKey.Text = strEncrypt;
                  chkAscii.Enabled = false;
                  chkAscii.Checked = false;
                  txtKey.Visible = false;
                  txtEKey.Visible = true;
                  rbHexFormat.Checked = true;
                  rbHexFormat.Enabled = false;
                  rbAsciiFormat.Enabled = false;

                }

                // retrieve encryption method
                str = strEncryptMethod = ReadStringFromVar("", "EncryptMethod", strDecOutput);
                rbManager.WriteLog("strMethod : " + strEncryptMethod, 0);
                if (str == null || str == "")
                {
                  // Key File not valid, Please select a different folder
                  MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                  return false;
                }
                // Non-numeric text throws and ends in the outer catch without a message box. A
                // value of 0 selects item 1, a negative value leaves the combo untouched, and an
                // index that is too large throws.
                EncryptMethod = Convert.ToInt32(strEncryptMethod);
                if (EncryptMethod > 0)
                {
                  frmMyServer.cmbMethod.SelectedIndex = EncryptMethod;
                  frmMyServer.cmbMethod.Enabled = false;
                }
                else
                {
                  if (EncryptMethod == 0)
                  {
                    // If Encryptmethod was 0, the combobox item is 1
                    frmMyServer.cmbMethod.SelectedIndex = 1;
                    frmMyServer.cmbMethod.Enabled = false;
                  }
                }
                rbManager.WriteLog("bLocalRestore : " + bLocalRestore.ToString(), 0);
                // Remote-only block: each value tries its current key, then an alternate one, and
                // fails only when both are empty.
                if (bLocalRestore == false)
                {
                  // Retrieve the FTP Login
                  strUserName = str = ReadStringFromVar("", "Username", strDecOutput);
                  if (str == null || str == "")
                  {

                    strUserName = str = ReadStringFromVar("", "FTPLogin", strDecOutput);
                    if (str == null || str == "")
                    {

                      // Key File does not have Login Information, Please select a different folder
                      MessageBox.Show("Key File does not have Login Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                      return false;
                    }

                    txtFTPUser.Text = strUserName;
                    txtFTPUser.Enabled = false;

                  }
                  else
                  {
                    txtFTPUser.Text = strUserName;
                    txtFTPUser.Enabled = false;
                  }

                  // Retrieve the FTP Password
                  strKey = str = ReadStringFromVar("", "Password", strDecOutput);
                  if (str == null || str == "")
                  {
                    strKey = str = ReadStringFromVar("", "FTPPassword", strDecOutput);
                    if (str == null || str == "")
                    {

                      // Key File does not have Password Information, Please select a different folder
                      MessageBox.Show("Key File does not have Password Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                      return false;
                    }

                    txtFTPPassword.Text = str;
                    txtFTPPassword.Enabled = false;
                  }
                  else
                  {
                    txtFTPPassword.Text = str;
                    txtFTPPassword.Enabled = false;
                  }


                  // Retrieve the FTP Account Index
                  strAuth = str = ReadStringFromVar("", "Auth", strDecOutput);
                  if (str == null || str == "")
                  {
                    // When only the Authentication key is found, just sAccount is set and
                    // txtFTPAccountGroup keeps its old text.
                    strAuth = str = ReadStringFromVar("", "Authentication", strDecOutput);
                    if (str == null || str == "")
                    {

                      // Key File does not have Account Information, Please select a different folder
                      MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                      return false;
                    }

                    sAccount = strAuth;

                  }
                  else
                  {
                    txtFTPAccountGroup.Text = str;
                    sAccount = str;
                  }


                  // Retrieve the FTP server url
                  strServerURL = str = ReadStringFromVar("", "ServerURL", strDecOutput);
                  if (str == null || str == "")
                  {
                    // The retry repeats the ServerURL key; on success there, only sFTPurl is set,
                    // not txtFTPURL.
                    strServerURL = str = ReadStringFromVar("", "ServerURL", strDecOutput);
                    if (str == null || str == "")
                    {

                      // Key File does not have Account Information, Please select a different folder
                      MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                      return false;
                    }
                    sFTPurl = strServerURL;

                  }
                  else
                  {
                    txtFTPURL.Text = str;
                    sFTPurl = str;
                  }

                }
                // Retrieve the FTP port
                strServerPort = str = ReadStringFromVar("", "FTPPort", strDecOutput);
                // The port is checked even for a local restore, so its absence fails either kind.
                if (str == null || str == "")
                {
                  strServerPort = str = ReadStringFromVar("", "FTPPort", strDecOutput);
                  if (str == null || str == "")
                  {

                    // Key File does not have Account Information, Please select a different folder
                    MessageBox.Show("Key File does not have Account Information, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return false;
                  }
                  sFTPport = strServerPort;
                }
                else
                {
                  txtFTPPort.Text = str;
                  sFTPport = str;
                }

                // Success is reported only after every required value was found.
                result = true;
              }
              else
              {
                // Key File not valid, Please select a different folder
                MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
                result = false;
              }
            }
            else
            {
              // Key File not valid, Please select a different folder
              MessageBox.Show("Key File not valid, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
              result = false;
            }
          }
          else
          {
            // Error in reading Key File, Please reinstall the application and try again.
            MessageBox.Show("Error in reading Key File, Please reinstall the application and try again.", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
          }
        }
        else
        {
          // Key File doesn't exist in this location, Please select a different folder
          MessageBox.Show("Key File(recovery.dat)  doesn't exist in this location, Please select a different folder", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
          result = false;
        }
      }
      catch (Exception ex)
      {
        // For a not-found launch error, the catch relaunches RBRecovery.exe from the program
        // folder, then calls Close() and Hide(), so the form goes away while the caller still gets
        // false. The relaunched process is neither waited for nor followed by reading Recover.ini.
        string Myerror = ex.Message;
        if (Manager.bsDRLog) rbManager.WriteLog("Error in ReadKeyFile(). Err -- " + Myerror, 0);
        try
        {
          if (Myerror == "The system cannot find the file specified")
          {
            string path1 = Path.GetDirectoryName(Application.ExecutablePath);
            path1 = rbManager.AppendBS(path1) + "RBRecovery.exe";

            if (Manager.sCommArg == "DR")
            {
              if (Manager.bsDRLog) rbManager.WriteLog("Process.Start().", 0);
              System.Diagnostics.Process.Start(path1, strFile + "$$$" + Manager.sCommArg);
            }
            else
            {
              if (Manager.bsDRLog) rbManager.WriteLog("Process.Start()...", 0);
              System.Diagnostics.Process.Start(path1, strFile);
            }

            if (Manager.bsDRLog) rbManager.WriteLog("Process.End().", 0);
            // Close() runs before Hide(), and each is followed by its own log entry, so the log
            // shows which step was reached before any exception sends control to the inner catch.
            Close();
            if (Manager.bsDRLog) rbManager.WriteLog("Close().", 0);
            this.Hide();
            if (Manager.bsDRLog) rbManager.WriteLog("Hide().", 0);
          }
        }
        catch (Exception MyEx)
        {

          // The error box and the log entry appear only when bsDRLog is set; otherwise the failure
          // is silent.
          if (Manager.bsDRLog)
          {
            MessageBox.Show("Error in reading Key File, Please reinstall the application and try again.", "Key File", MessageBoxButtons.OK, MessageBoxIcon.Error);
            rbManager.WriteLog("Error in ReadKeyFile()... Err -- " + MyEx.Message.ToString(), 0);
          }

        }
      }

      // False unless the whole parse completed, including when the form was closed by the catch
      // above.
      return result;
    }

    // RBRecovery writes the settings file before it ends: wait for its end with the window answering; without its process, three seconds.
    private static void WaitForRecovery(System.Diagnostics.Process proc)
    {
      // With no process to wait on, a fixed 3000 ms sleep runs on the calling thread. The window
      // neither repaints nor responds during that time.
      if (proc == null)
      {
        System.Threading.Thread.Sleep(3000);
        return;
      }
      // Example: a recovery that takes 1.5 s runs about 15 rounds of WaitForExit(100), each
      // followed by DoEvents to handle pending window messages. The form stays responsive during
      // the wait, and its other enabled controls can still raise events.
      while (!proc.WaitForExit(100))
        Application.DoEvents();
      // Releases the Process object once the child has exited. Neither caller uses proc after this
      // call.
      proc.Dispose();
    }

  }
}
