/*
 * Logs an FTP client into one of a set of configured servers, and can hide the username and
 * password with a numeric key that the server sends in its greeting. DoLogin reads the timeout and
 * passive settings through SetFTPParameters, loops over server strings from CurrentServer, and
 * calls ConnectToServer for each attempt. After each failed attempt it uses sFTPError to decide
 * whether to stop, retry the same server or move to the next one. ConnectToServer opens the
 * control connection, pulls the key out of the 220 welcome text, and prepares the credentials
 * either through the RBRecovery.exe helper and its Key.ini file or through DxStringEncrypt. It
 * then hands them to Login, which sends REIN, USER, PASS and ACCT by hand, checks each reply code
 * and sets bOKToRun from the SYST reply. Errors travel back as exceptions whose messages end up in
 * sFTPError, and ConnectToServer_Old1 and ConnectToServer_Old2 are alternative forms of
 * ConnectToServer with the same signature.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Threading;
using System.IO;

using Xceed.FileSystem;
using Xceed.Zip;
using System.Diagnostics;
using Restore.UIControls;

using Dart.PowerTCP.Ftp;



namespace RBRestoreControl
{
    public partial class frmEncryptionKey : System.Windows.Forms.Form
    {
        #region FTP CLIENT METHODS
        /// <summary>
        /// Loads gFTPTimeout and gbForcePassive from the Server section of ServerConfig.ini in the
        /// application base folder, so changes to that file take effect on the next DoLogin. If
        /// ReadString yields null, Convert.ToInt32 and Convert.ToBoolean give 0 and false. Text
        /// they cannot parse, such as 1 for the boolean, throws a FormatException, which DoLogin's
        /// catch logs before reporting failure.
        /// </summary>
        public void SetFTPParameters()
        {

            
            // No range check is made on the timeout here; the value goes straight to
            // ftpClient.Timeout in DoLogin.
            this.gFTPTimeout = Convert.ToInt32(ReadString("Server", "Timeout", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServerConfig.ini")));
            this.gbForcePassive = Convert.ToBoolean(ReadString("Server", "UsePassive", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServerConfig.ini")));
        }

        /// <summary>
        /// Returns true once ConnectToServer succeeds for some server. bPrompt only chooses between
        /// message boxes and status text. bOKToRun is passed through to Login, which clears it and
        /// may set it from the server's SYST reply. Any exception, such as a non-numeric port or
        /// unreadable settings, is logged, ends the whole retry loop and leaves the result false.
        /// </summary>
        public bool DoLogin(bool bPrompt, ref bool bOKToRun)
        {
            string sServer = null;
            string sPort = null;
            bool bRetVal = false;
            string gsConnectionString;


            try
            {
                this.miFailsafeIX = 0;
                // Settings are re-read on every call, so the INI file is consulted before each
                // login sequence rather than once at startup.
                SetFTPParameters();
                // Passive mode is only ever switched on here, never off, so a client left passive
                // by an earlier call stays passive even if UsePassive is now false.
                if (this.gbForcePassive == true) this.ftpClient.Passive = true; //force turning on passive mode if the user has this option set
                // The timeout is applied before ConnectToServer opens any connection, so it is
                // already in place for the first exchange with the server.
                this.ftpClient.Timeout = this.gFTPTimeout;
                setDisplayText("Connecting to server...");


                // CurrentServer(false) supplies the first server string to try;
                // CurrentServer(true) is asked later, after a failure, for another one.
                gsConnectionString = CurrentServer(false);
                
                
                // The loop runs until a connection succeeds or one of the break paths fires. Those
                // paths are a 530 reply, the user choosing Cancel or No, or running without
                // prompts with no further server. Choosing No in the three-button prompt leaves
                // gsConnectionString unchanged, so the same server is tried again on the next
                // pass.
                while (bRetVal == false)
                {
                    
                    if (gsConnectionString != null && gsConnectionString != "")
                    {
                        // Only a colon after the first character triggers a split. For text such
                        // as srv:2121 this gives sServer srv and sPort 2121. A string starting
                        // with a colon, where IndexOf returns 0, falls to the else branch and is
                        // used whole as the server name with strFTPPort as the port.
                        if (gsConnectionString.IndexOf(":") > 0)
                        {
                            string[] ServerDetails = gsConnectionString.Split(':');
                            // Because a colon was found, Split returns at least two parts, so
                            // index 1 exists; any parts after a second colon are ignored.
                            if (ServerDetails.Length > 0)
                            {
                                sServer = ServerDetails.GetValue(0).ToString();
                                sPort = ServerDetails.GetValue(1).ToString();
                            }
                        }
                        else
                        {
                            sServer = gsConnectionString;
                            sPort = this.strFTPPort;
                        }
                    }
                    else
                    {
                        // A null or empty server string is still passed on unchanged, paired with
                        // the default strFTPPort.
                        sServer = gsConnectionString;
                        sPort = this.strFTPPort;
                    }
                    
                    // The status line shows only the server part, not the port that will be used.
                    setDisplayText("Connecting to server..." + sServer);
                    #region EnableLogging
                    if (Restore.UIControls.Manager.bsDRLog == true)
                    {
                        Restore.UIControls.Manager.WriteLog("Connecting to Server, Address: " + sServer + " ,Port: " + sPort, 0);
                    }
                    #endregion EnableLogging
                    // Convert.ToInt32 turns a null port into 0 and throws FormatException on
                    // non-numeric text. That exception skips the rest of the loop and lands in the
                    // catch below, so no further servers are tried.
                    bRetVal = ConnectToServer(sServer, System.Convert.ToInt32(sPort), ref bOKToRun);
                    // Unlike the connect message above, this result line is not guarded by the
                    // bsDRLog check.
                    Restore.UIControls.Manager.WriteLog("Connected to server, Result: " + bRetVal, 0);
                    //IF SERUVER CONNECTION WAS FAILED

                    if (bRetVal == false)
                    {
                        string sNewServer = null;
                        string sShowText = null;
                        // The next server is fetched before the error is examined so that a null
                        // result can pick between the three-button prompt and the two-button
                        // prompt below.
                        sNewServer = CurrentServer(true);  //get the next server

                        // sFTPError holds the message of the exception caught in ConnectToServer.
                        // Login builds its messages as text followed by Response: and the raw
                        // reply. So a reply starting with 530 at USER, PASS or ACCT produces text
                        // containing Response: 530, and the loop stops at once instead of trying
                        // other servers with the same credentials.
                        if (sFTPError.Contains("Response: 530"))//IF THE USER NAME AND PASSWORD IS INCORRECT
                        {
                            if (bPrompt == true) System.Windows.Forms.MessageBox.Show(sFTPError, "Connection Failed"); else setDisplayText(sFTPError);
                            break;
                        }
                        else
                        {
                            if (sNewServer != null)
                            {
                                sShowText = "Failed to establish connection to the server, Error: " + sFTPError + "\n";
                                sShowText += "Would you like to connect to the next configured server? \n\n";
                                sShowText += "Select Yes to connect to the next configured server, \n";
                                sShowText += "Select No to try the connection again to the current server\n";
                                sShowText += "Select Cancel to stop connecting to the server";

                                if (bPrompt == true)
                                {
                                    // Yes switches gsConnectionString to sNewServer for the next
                                    // pass, No falls through and retries the current string, and
                                    // Cancel leaves the loop with bRetVal still false.
                                    DialogResult drAnswer = System.Windows.Forms.MessageBox.Show(sShowText, "Connection Failed", MessageBoxButtons.YesNoCancel);
                                    if (drAnswer == DialogResult.Yes)
                                        gsConnectionString = sNewServer;
                                    else
                                        if (drAnswer == DialogResult.Cancel)
                                            break;
                                } 
                                else
                                {
                                    // Without prompts the loop moves on to the next server by
                                    // itself, so how many attempts are made depends on when
                                    // CurrentServer(true) returns null.
                                    setDisplayText(sFTPError);
                                    gsConnectionString = sNewServer;
                                }
                            }
                            else
                            {
                                sShowText = "Failed to establish connection to the server, Error: " + sFTPError + "\n";
                                sShowText += "Would you like to try the connection again? \n";
                                
                                if (bPrompt == true)
                                {
                                    // There is no other server to offer here: No ends the loop and
                                    // Yes retries the same server on the next pass.
                                    if (System.Windows.Forms.MessageBox.Show(sShowText, "Connection Failed", MessageBoxButtons.YesNo) == DialogResult.No)
                                        break;
                                }
                                else
                                {
                                    // Without prompts and without another server, the error is
                                    // shown once and the loop ends.
                                    setDisplayText(sFTPError);
                                    break;
                                }
                            }
                        }
                    }
                    
                }
                
            }
            catch(Exception e)
            {
                // Exceptions from SetFTPParameters, the port conversion or the prompts land here.
                // The method then falls through and reports whatever bRetVal holds at that point.
                Restore.UIControls.Manager.WriteLog("DoLogin() - " + e.Message.ToString(), 0);
                
            }
            // The final status line is shown in both prompt and no-prompt mode, after any message
            // boxes.
            if (bRetVal == true)
                setDisplayText("Connected to server");
            else
                setDisplayText("Failed to connect to server");
           
            return bRetVal;
        }

        /// <summary>
        /// Follows the same branches as ConnectToServer. The difference is that a key found after
        /// the double marker is always applied with DxStringEncrypt, with no external helper and no
        /// Key.ini. The paths without the version suffix call Login with four arguments, passing
        /// neither account nor run flag. It returns true when no exception is raised; otherwise the
        /// message is kept in sFTPError.
        /// </summary>
        public bool ConnectToServer_Old1(string strURL, int intPort, ref bool bOKToRun)
        {
            
            string sUser = null;
            string sPass = null;
            bool bRetVal = false;

            
            string sVersion;
            string strRespText;
            Dart.PowerTCP.Ftp.Response myresp = null;
            string strWelcomeText = null;
            string sServerActualKey = null;
            long nVal = 0;
            string strEndChars = null;
            long lEncryptionKey;
            long lEncryptionKeyOriginal;
            int itPosKey;
            #region EnableLogging
            // When bsDRLog is set, sUsername, strURL and sAccount must be non-null. Their ToString
            // calls run before the try block, so an exception here reaches the caller instead of
            // sFTPError. The password is masked in the log.
            if (Restore.UIControls.Manager.bsDRLog == true)
            {
                rbManager.WriteLog("gbUseAccount : " + gbUseAccount.ToString(), 0);
                rbManager.WriteLog("mbLoginSendVersion : " + mbLoginSendVersion.ToString(), 0);
                rbManager.WriteLog("gbSecuredLogin : " + gbSecuredLogin.ToString(), 0);
                rbManager.WriteLog("sUsername : " + sUsername.ToString(), 0);
                rbManager.WriteLog("sPassword : ********", 0);
                rbManager.WriteLog("strURL : " + strURL.ToString(), 0);
                rbManager.WriteLog("intPort : " + intPort.ToString(), 0);
                rbManager.WriteLog("gbForcePassive : " + gbForcePassive.ToString(), 0);
                rbManager.WriteLog("sAccount : " + sAccount.ToString(), 0);
            }
            #endregion EnableLogging
            try
            {
                // gbUseAccount selects the paths that end with an ACCT login. Only when
                // mbLoginSendVersion is also set does the method open the connection itself with
                // RawConnect and look for a key in the greeting.
                if (gbUseAccount == true)
                {
                    if (mbLoginSendVersion == true)
                    {
                        // The name sent in USER is the username followed by a dollar sign and a
                        // fixed version text; this combined string is what gets encrypted below.
                        sVersion = this.sUsername + "$V.11.12.0";
                       

                        if (gbSecuredLogin == true)
                        {
                            sPass = this.sPassword;
                        }
                        else
                        {
                            sPass = this.sPassword;
                        }


                        // Two U+00FF characters mark where the key begins in the welcome text.
                        strEndChars = Char.ConvertFromUtf32(255).ToString();
                        strEndChars += Char.ConvertFromUtf32(255);
                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("strEndChars : " + strEndChars.ToString(), 0);
                        }
                        #endregion EnableLogging
                        // RawConnect opens the control connection and returns the greeting as a
                        // Response. Login later sends REIN over this same connection instead of
                        // connecting again.
                        myresp = this.ftpClient.RawConnect(strURL, intPort);
                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("respString : " + myresp.ToString(), 0);
                        }
                        #endregion EnableLogging
                        if (this.gbForcePassive == true) this.ftpClient.Passive = true;


                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("respString.Code : " + myresp.Code.ToString(), 0);
                        }
                        #endregion EnableLogging
                        // Only a 220 greeting is searched for a key. Any other code leaves
                        // strWelcomeText null, and the unencrypted credentials are sent.
                        if (myresp.Code == 220) strWelcomeText = myresp.Text;

                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("welcomMess : " + strWelcomeText, 0);
                        }
                        #endregion EnableLogging
                        if (strWelcomeText != null)
                        {
                            #region EnableLogging
                            if (Restore.UIControls.Manager.bsDRLog == true)
                            {
                                rbManager.WriteLog("After welcomMessage", 0);
                            }
                            #endregion EnableLogging
                            //CHECK IF THE WELCOME MESSAGE CONTAINS THE ENCRYPT KEY
                            itPosKey = strWelcomeText.LastIndexOf(strEndChars);
                            #region EnableLogging
                            if (Restore.UIControls.Manager.bsDRLog == true)
                            {
                                rbManager.WriteLog("itPosKey : " + itPosKey.ToString(), 0);
                            }
                            #endregion EnableLogging
                            // The key is the text after the two markers, minus one final
                            // character. For example, a welcome text of H, i, FF, FF, 1, 3, 0, 0,
                            // X has length 9 and itPosKey 2, so Substring(4, 9 - 2 - 3 = 4) gives
                            // 1300.
                            if (itPosKey >= 0)
                            {

                                //EXTRACT THE ENCRYPT KEY AND DECRYPT IT USING THE PROPER KEY, WE DID SO THAT 
                                //SERVER CANNOT GET THE CLIENT DECRYPTION KEY FROM ENCRYPTED KEY BY JUST  
                                //FINDING THE SEVERKEY USED FOR ENCRYPTION AND DIVIDING BY SERVERKEY
                                sServerActualKey = strWelcomeText.Substring(itPosKey + 2, ((strWelcomeText.Length - itPosKey) - 3));
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("strVal : " + sServerActualKey.ToString(), 0);
                                }
                                #endregion EnableLogging
                                // Convert.ToInt64 throws FormatException unless that slice is an
                                // optionally signed integer, for example when more than one
                                // character trails the digits. The catch then records the message
                                // in sFTPError and the method returns false.
                                nVal = Convert.ToInt64(sServerActualKey);
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("encrypKey : " + nVal.ToString(), 0);
                                }
                                #endregion EnableLogging
                                // Integer division truncates, so 1300 and 1305 both give 100. That
                                // number, as text, is the key passed to DxStringEncrypt for both
                                // name and password.
                                lEncryptionKeyOriginal = nVal / 13;
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("orgEncrypKey : " + lEncryptionKeyOriginal.ToString(), 0);
                                }
                                #endregion EnableLogging

                                // The name with its suffix and the password are each encrypted
                                // with the same key string before Login.
                                sVersion = DxStringEncrypt(sVersion, Convert.ToString(lEncryptionKeyOriginal));
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("sEncryptedName : " + sVersion.ToString(), 0);
                                }
                                #endregion EnableLogging
                                sPass = DxStringEncrypt(sPass, Convert.ToString(lEncryptionKeyOriginal));
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("sEncryptedPass : ********", 0);
                                }
                                #endregion EnableLogging

                                // Login receives the encrypted name and password, the plain
                                // account, and bOKToRun, which it clears first and may set from
                                // the SYST reply.
                                Login(strURL, intPort, sVersion, sPass, this.sAccount, ref bOKToRun);
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("itPosKey : 1", 0);
                                }
                                #endregion EnableLogging

                            }
                            else
                            {
                                //EXTRACT THE ENCRYPT KEY AND DECRYPT IT USING THE PROPER KEY, WE DID SO THAT 
                                //SERVER CANNOT GET THE CLIENT DECRYPTION KEY FROM ENCRYPTED KEY BY JUST  
                                //FINDING THE SEVERKEY USED FOR ENCRYPTION AND DIVIDING BY SERVERKEY
                                itPosKey = strWelcomeText.LastIndexOf('\u00FF');
                                // This fallback handles a welcome text with a single U+00FF. The
                                // key starts right after the marker and the last two characters
                                // are dropped. For example, H, i, FF, 1, 3, 0, 0, X, Y has length
                                // 9 and itPosKey 2, so Substring(3, 4) gives 1300 and the key is
                                // 100. With no marker at all, the name with suffix and the
                                // password go to Login unencrypted.
                                if (itPosKey >= 0)
                                {
                                    sServerActualKey = strWelcomeText.Substring(itPosKey + 1, ((strWelcomeText.Length - itPosKey) - 3));
                                    nVal = Convert.ToInt64(sServerActualKey);
                                    lEncryptionKeyOriginal = nVal / 13;
                                    sVersion = DxStringEncrypt(sVersion, Convert.ToString(lEncryptionKeyOriginal));
                                    sPass = DxStringEncrypt(sPass, Convert.ToString(lEncryptionKeyOriginal));
                                    Login(strURL, intPort, sVersion, sPass, this.sAccount, ref bOKToRun);
                                    #region EnableLogging
                                    if (Restore.UIControls.Manager.bsDRLog == true)
                                    {
                                        rbManager.WriteLog("itPosKey : 2", 0);
                                    }
                                    #endregion EnableLogging
                                }
                                else if (itPosKey < 0)
                                {
                                    //NO KEY IS GENERATED
                                    Login(strURL, intPort, sVersion, sPass, this.sAccount, ref bOKToRun);
                                    #region EnableLogging
                                    if (Restore.UIControls.Manager.bsDRLog == true)
                                    {
                                        rbManager.WriteLog("itPosKey : 3", 0);
                                    }
                                    #endregion EnableLogging
                                }
                            }
                        }
                        else
                        {

                            // A greeting other than 220 also sends the name with its suffix and
                            // the password without encryption.
                            Login(strURL, intPort, sVersion, sPass, this.sAccount, ref bOKToRun);
                            #region EnableLogging
                            if (Restore.UIControls.Manager.bsDRLog == true)
                            {
                                rbManager.WriteLog("itPosKey : 4", 0);
                            }
                            #endregion EnableLogging
                        }
                    }
                    else
                    {


                        if (gbSecuredLogin == true)
                        {
                            sUser = this.sUsername;
                            sPass = this.sPassword;
                        }
                        else
                        {
                            sUser = this.sUsername;
                            sPass = this.sPassword;
                        }


                        // Without the version suffix, the plain username and password are sent and
                        // the call carries no account and no run flag.
                        Login(strURL, intPort, sUser, sPass);
                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("itPosKey : 5", 0);
                        }
                        #endregion EnableLogging
                    }
                }
                else
                {
                    if (gbSecuredLogin == true)
                    {
                        sUser = this.sUsername;
                        sPass = this.sPassword;
                    }
                    else
                    {
                        sUser = this.sUsername;
                        sPass = this.sPassword;
                    }


                    // In this path the client is closed first and no RawConnect is made before
                    // Login.
                    this.ftpClient.Close();
                    Login(strURL, intPort, sUser, sPass);
                    #region EnableLogging
                    if (Restore.UIControls.Manager.bsDRLog == true)
                    {
                        rbManager.WriteLog("itPosKey : 6", 0);
                    }
                    #endregion EnableLogging
                }
                // Reaching this line without an exception is what makes the method return true;
                // the working directory is recorded as the root.
                this.sFTPDirectory = "/";

                if (this.sFTPDirectory != "") bRetVal = true;
            }
            catch (System.Exception err)
            {
                // The message is kept for DoLogin, which tests it for Response: 530 and shows it
                // to the user.
                this.sFTPError = err.Message;
                Restore.UIControls.Manager.WriteLog("Error in connecting to server," + err.Message, 0);

            }
            return bRetVal;
        }
        /// <summary>
        /// Like ConnectToServer_Old1, except for the double-marker key. There it starts
        /// RBRecovery.exe with name, password and key, waits 4 seconds, and uses EncryptedName and
        /// EncryptedPass from a Key.ini in the executable's folder when that file exists, deleting
        /// it afterwards. Without Key.ini it falls back to DxStringEncrypt. Unlike ConnectToServer,
        /// it starts the helper without checking any folder selection and waits 4000 ms instead of
        /// 2000.
        /// </summary>
        public bool ConnectToServer_Old2(string strURL, int intPort, ref bool bOKToRun)
        {

            string sUser = null;
            string sPass = null;
            bool bRetVal = false;


            string sVersion;

            string strRespText;
            Dart.PowerTCP.Ftp.Response myresp = null;
            string strWelcomeText = null;
            string sServerActualKey = null;
            long nVal = 0;
            string strEndChars = null;
            long lEncryptionKey;
            long lEncryptionKeyOriginal;
            int itPosKey;
            #region EnableLogging
            // The same logging precondition applies as in ConnectToServer_Old1: the dereferenced
            // fields must be non-null when bsDRLog is set, because this runs outside the try
            // block.
            if (Restore.UIControls.Manager.bsDRLog == true)
            {
                rbManager.WriteLog("gbUseAccount : " + gbUseAccount.ToString(), 0);
                rbManager.WriteLog("mbLoginSendVersion : " + mbLoginSendVersion.ToString(), 0);
                rbManager.WriteLog("gbSecuredLogin : " + gbSecuredLogin.ToString(), 0);
                rbManager.WriteLog("sUsername : " + sUsername.ToString(), 0);
                rbManager.WriteLog("sPassword : ********", 0);
                rbManager.WriteLog("strURL : " + strURL.ToString(), 0);
                rbManager.WriteLog("intPort : " + intPort.ToString(), 0);
                rbManager.WriteLog("gbForcePassive : " + gbForcePassive.ToString(), 0);
                rbManager.WriteLog("sAccount : " + sAccount.ToString(), 0);
            }
            #endregion EnableLogging
            try
            {
                if (gbUseAccount == true)
                {
                    if (mbLoginSendVersion == true)
                    {
                        sVersion = this.sUsername + "$V.11.12.0";
                      

                        if (gbSecuredLogin == true)
                        {
                            sPass = this.sPassword;
                        }
                        else
                        {
                            sPass = this.sPassword;
                        }


                        // The marker is two U+00FF characters; a single one is handled by the
                        // fallback branch further down.
                        strEndChars = Char.ConvertFromUtf32(255).ToString();
                        strEndChars += Char.ConvertFromUtf32(255);
                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("strEndChars : " + strEndChars.ToString(), 0);
                        }
                        #endregion EnableLogging
                        myresp = this.ftpClient.RawConnect(strURL, intPort);
                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("respString : " + myresp.ToString(), 0);
                        }
                        #endregion EnableLogging
                        if (this.gbForcePassive == true) this.ftpClient.Passive = true;


                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("respString.Code : " + myresp.Code.ToString(), 0);
                        }
                        #endregion EnableLogging
                        // Only a 220 greeting is examined for a key.
                        if (myresp.Code == 220) strWelcomeText = myresp.Text;

                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("welcomMess : " + strWelcomeText, 0);
                        }
                        #endregion EnableLogging
                        if (strWelcomeText != null)
                        {
                            #region EnableLogging
                            if (Restore.UIControls.Manager.bsDRLog == true)
                            {
                                rbManager.WriteLog("After welcomMessage", 0);
                            }
                            #endregion EnableLogging
                            //CHECK IF THE WELCOME MESSAGE CONTAINS THE ENCRYPT KEY
                            itPosKey = strWelcomeText.LastIndexOf(strEndChars);
                            #region EnableLogging
                            if (Restore.UIControls.Manager.bsDRLog == true)
                            {
                                rbManager.WriteLog("itPosKey : " + itPosKey.ToString(), 0);
                            }
                            #endregion EnableLogging
                            if (itPosKey >= 0)
                            {

                                //EXTRACT THE ENCRYPT KEY AND DECRYPT IT USING THE PROPER KEY, WE DID SO THAT 
                                //SERVER CANNOT GET THE CLIENT DECRYPTION KEY FROM ENCRYPTED KEY BY JUST  
                                //FINDING THE SEVERKEY USED FOR ENCRYPTION AND DIVIDING BY SERVERKEY
                                sServerActualKey = strWelcomeText.Substring(itPosKey + 2, ((strWelcomeText.Length - itPosKey) - 3));
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("strVal : " + sServerActualKey.ToString(), 0);
                                }
                                #endregion EnableLogging
                                nVal = Convert.ToInt64(sServerActualKey);
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("encrypKey : " + nVal.ToString(), 0);
                                }
                                #endregion EnableLogging
                                // Truncating division by 13, so for example 2613 gives 201.
                                lEncryptionKeyOriginal = nVal / 13;
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("orgEncrypKey : " + lEncryptionKeyOriginal.ToString(), 0);
                                }
                                #endregion EnableLogging

                                // From here sServerActualKey no longer holds the key. It holds the
                                // executable's folder, and later the full Key.ini path.
                                sServerActualKey = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
                                try
                                {
                                    // The arguments are the name with suffix, the unencrypted
                                    // password and the key, separated by three asterisks and
                                    // ending in $$$Key. Only a failure whose message is exactly
                                    // The system cannot find the file specified is retried with
                                    // the full path in the executable's folder; any other start
                                    // failure is ignored and login continues.
                                    Process lrecover = Process.Start("RBRecovery.exe", sVersion + "***" + sPass + "***" + Convert.ToString(lEncryptionKeyOriginal) + "$$$Key");
                                }
                                catch (Exception err)
                                {
                                    if (err.Message.ToString() == "The system cannot find the file specified")
                                    {
                                        string sRecoveryExe = rbManager.AppendBS(sServerActualKey) + "RBRecovery.exe";
                                        Process lrecover = Process.Start(sRecoveryExe, sVersion + "***" + sPass + "***" + Convert.ToString(lEncryptionKeyOriginal) + "$$$Key");
                                    }
                                }
                                // The helper process is not waited on. If Key.ini is not present
                                // after this fixed pause, the DxStringEncrypt branch below is
                                // used.
                                Thread.Sleep(4000);

                                // The Login section values replace the name and password outright,
                                // and the file is deleted after reading, so each Key.ini serves a
                                // single login.
                                if (File.Exists(rbManager.AppendBS(sServerActualKey) + "Key.ini"))
                                {
                                    sServerActualKey = rbManager.AppendBS(sServerActualKey) + "Key.ini";
                                    if (File.Exists(sServerActualKey))
                                    {
                                        IniFile myIni = new IniFile(sServerActualKey);
                                        sVersion = myIni.IniReadValue("Login", "EncryptedName");
                                        #region EnableLogging
                                        if (Restore.UIControls.Manager.bsDRLog == true)
                                        {
                                            rbManager.WriteLog("sEncryptedName. : " + sVersion.ToString(), 0);
                                        }
                                        #endregion EnableLogging
                                        sPass = myIni.IniReadValue("Login", "EncryptedPass"); 
                                        #region EnableLogging
                                        if (Restore.UIControls.Manager.bsDRLog == true)
                                        {
                                            rbManager.WriteLog("sEncryptedPass. : ********", 0);
                                        }
                                        #endregion EnableLogging
                                        if (File.Exists(sServerActualKey))
                                        {
                                            File.Delete(sServerActualKey);
                                        }
                                    }
                                }
                                else
                                {

                                    // Without Key.ini, the key is applied in-process exactly as
                                    // ConnectToServer_Old1 does.
                                    sVersion = DxStringEncrypt(sVersion, Convert.ToString(lEncryptionKeyOriginal));
                                    #region EnableLogging
                                    if (Restore.UIControls.Manager.bsDRLog == true)
                                    {
                                        rbManager.WriteLog("sEncryptedName : " + sVersion.ToString(), 0);
                                    }
                                    #endregion EnableLogging
                                    sPass = DxStringEncrypt(sPass, Convert.ToString(lEncryptionKeyOriginal));
                                    #region EnableLogging
                                    if (Restore.UIControls.Manager.bsDRLog == true)
                                    {
                                        rbManager.WriteLog("sEncryptedPass : ********", 0);
                                    }
                                    #endregion EnableLogging
                                }

                                Login(strURL, intPort, sVersion, sPass, this.sAccount, ref bOKToRun);
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("itPosKey : 1", 0);
                                }
                                #endregion EnableLogging

                            }
                            else
                            {
                                //EXTRACT THE ENCRYPT KEY AND DECRYPT IT USING THE PROPER KEY, WE DID SO THAT 
                                //SERVER CANNOT GET THE CLIENT DECRYPTION KEY FROM ENCRYPTED KEY BY JUST  
                                //FINDING THE SEVERKEY USED FOR ENCRYPTION AND DIVIDING BY SERVERKEY
                                itPosKey = strWelcomeText.LastIndexOf('\u00FF');
                                // Single-marker fallback: the key starts after the lone U+00FF and
                                // the last two characters are dropped before conversion.
                                if (itPosKey >= 0)
                                {
                                    sServerActualKey = strWelcomeText.Substring(itPosKey + 1, ((strWelcomeText.Length - itPosKey) - 3));
                                    nVal = Convert.ToInt64(sServerActualKey);
                                    lEncryptionKeyOriginal = nVal / 13;
                                    sVersion = DxStringEncrypt(sVersion, Convert.ToString(lEncryptionKeyOriginal));
                                    sPass = DxStringEncrypt(sPass, Convert.ToString(lEncryptionKeyOriginal));
                                    Login(strURL, intPort, sVersion, sPass, this.sAccount, ref bOKToRun);
                                    #region EnableLogging
                                    if (Restore.UIControls.Manager.bsDRLog == true)
                                    {
                                        rbManager.WriteLog("itPosKey : 2", 0);
                                    }
                                    #endregion EnableLogging
                                }
                                else if (itPosKey < 0)
                                {
                                    //NO KEY IS GENERATED
                                    Login(strURL, intPort, sVersion, sPass, this.sAccount, ref bOKToRun);
                                    #region EnableLogging
                                    if (Restore.UIControls.Manager.bsDRLog == true)
                                    {
                                        rbManager.WriteLog("itPosKey : 3", 0);
                                    }
                                    #endregion EnableLogging
                                }
                            }
                        }
                        else
                        {

                            Login(strURL, intPort, sVersion, sPass, this.sAccount, ref bOKToRun);
                            #region EnableLogging
                            if (Restore.UIControls.Manager.bsDRLog == true)
                            {
                                rbManager.WriteLog("itPosKey : 4", 0);
                            }
                            #endregion EnableLogging
                        }
                    }
                    else
                    {


                        if (gbSecuredLogin == true)
                        {
                            sUser = this.sUsername;
                            sPass = this.sPassword;
                        }
                        else
                        {
                            sUser = this.sUsername;
                            sPass = this.sPassword;
                        }


                        // Without the version suffix, this call, like ConnectToServer_Old1,
                        // carries no account and no run flag.
                        Login(strURL, intPort, sUser, sPass);
                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("itPosKey : 5", 0);
                        }
                        #endregion EnableLogging
                    }
                }
                else
                {
                    if (gbSecuredLogin == true)
                    {
                        sUser = this.sUsername;
                        sPass = this.sPassword;
                    }
                    else
                    {
                        sUser = this.sUsername;
                        sPass = this.sPassword;
                    }


                    // The client is closed before Login, and no RawConnect is made in this path.
                    this.ftpClient.Close();
                    Login(strURL, intPort, sUser, sPass);
                    #region EnableLogging
                    if (Restore.UIControls.Manager.bsDRLog == true)
                    {
                        rbManager.WriteLog("itPosKey : 6", 0);
                    }
                    #endregion EnableLogging
                }
                // Any path that reaches here without an exception returns true.
                this.sFTPDirectory = "/";

                if (this.sFTPDirectory != "") bRetVal = true;
            }
            catch (System.Exception err)
            {
                this.sFTPError = err.Message;
                Restore.UIControls.Manager.WriteLog("Error in connecting to server," + err.Message, 0);

            }
            return bRetVal;
        }

        /// <summary>
        /// This is the form DoLogin calls. It returns true when every step through Login completes
        /// without an exception, and false otherwise, with the reason in sFTPError. With
        /// gbUseAccount and mbLoginSendVersion set, the greeting decides what is sent. After a
        /// double U+00FF marker the credentials are encrypted by the helper or by DxStringEncrypt;
        /// after a single marker they go through DxStringEncrypt; with no marker or no 220 greeting
        /// they are sent as they are. Every branch calls the six-argument Login, so the account and
        /// bOKToRun always reach the server exchange.
        /// </summary>
        public bool ConnectToServer(string strURL, int intPort, ref bool bOKToRun)
        {

            string sUser = null;
            string sPass = null;
            bool bRetVal = false;


            string sVersion;

            string strRespText;
            Dart.PowerTCP.Ftp.Response myresp = null;
            string strWelcomeText = null;
            string sServerActualKey = null;
            long nVal = 0;
            string strEndChars = null;
            long lEncryptionKey;
            long lEncryptionKeyOriginal;
            int itPosKey;
            #region EnableLogging
            // When bsDRLog is set, sUsername, strURL and sAccount must be non-null, because these
            // ToString calls run before the try block and an exception here goes to DoLogin's
            // catch rather than into sFTPError.
            if (Restore.UIControls.Manager.bsDRLog == true)
            {
                rbManager.WriteLog("gbUseAccount : " + gbUseAccount.ToString(), 0);
                rbManager.WriteLog("mbLoginSendVersion : " + mbLoginSendVersion.ToString(), 0);
                rbManager.WriteLog("gbSecuredLogin : " + gbSecuredLogin.ToString(), 0);
                rbManager.WriteLog("sUsername : " + sUsername.ToString(), 0);
                rbManager.WriteLog("sPassword : ********", 0);
                rbManager.WriteLog("strURL : " + strURL.ToString(), 0);
                rbManager.WriteLog("intPort : " + intPort.ToString(), 0);
                rbManager.WriteLog("gbForcePassive : " + gbForcePassive.ToString(), 0);
                rbManager.WriteLog("sAccount : " + sAccount.ToString(), 0);
            }
            #endregion EnableLogging
            try
            {
                if (gbUseAccount == true)
                {
                    if (mbLoginSendVersion == true)
                    {
                        // The USER name is the username plus a dollar sign and a fixed version
                        // text; encryption below works on this whole string.
                        sVersion = this.sUsername + "$V.11.12.0";
                        

                        if (gbSecuredLogin == true)
                        {
                            sPass = this.sPassword;
                        }
                        else
                        {
                            sPass = this.sPassword;
                        }


                        strEndChars = Char.ConvertFromUtf32(255).ToString();
                        strEndChars += Char.ConvertFromUtf32(255);
                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("strEndChars : " + strEndChars.ToString(), 0);
                        }
                        #endregion EnableLogging
                        // RawConnect both opens the control connection and yields the greeting.
                        // Login's REIN later runs over this connection.
                        myresp = this.ftpClient.RawConnect(strURL, intPort);
                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("respString : " + myresp.ToString(), 0);
                        }
                        #endregion EnableLogging
                        if (this.gbForcePassive == true) this.ftpClient.Passive = true;


                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("respString.Code : " + myresp.Code.ToString(), 0);
                        }
                        #endregion EnableLogging
                        // Any greeting code other than 220 leaves strWelcomeText null, which leads
                        // to the unencrypted Login further down.
                        if (myresp.Code == 220) strWelcomeText = myresp.Text;

                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("welcomMess : " + strWelcomeText, 0);
                        }
                        #endregion EnableLogging
                        if (strWelcomeText != null)
                        {
                            #region EnableLogging
                            if (Restore.UIControls.Manager.bsDRLog == true)
                            {
                                rbManager.WriteLog("After welcomMessage", 0);
                            }
                            #endregion EnableLogging
                            //CHECK IF THE WELCOME MESSAGE CONTAINS THE ENCRYPT KEY
                            itPosKey = strWelcomeText.LastIndexOf(strEndChars);
                            #region EnableLogging
                            if (Restore.UIControls.Manager.bsDRLog == true)
                            {
                                rbManager.WriteLog("itPosKey : " + itPosKey.ToString(), 0);
                            }
                            #endregion EnableLogging
                            // The key sits between the double marker and the last character. For
                            // example, greeting text of length 12 with the markers at 5 and 6
                            // gives Substring(7, 12 - 5 - 3 = 4), so the four characters at
                            // indexes 7 to 10.
                            if (itPosKey >= 0)
                            {

                                //EXTRACT THE ENCRYPT KEY AND DECRYPT IT USING THE PROPER KEY, WE DID SO THAT 
                                //SERVER CANNOT GET THE CLIENT DECRYPTION KEY FROM ENCRYPTED KEY BY JUST  
                                //FINDING THE SEVERKEY USED FOR ENCRYPTION AND DIVIDING BY SERVERKEY
                                sServerActualKey = strWelcomeText.Substring(itPosKey + 2, ((strWelcomeText.Length - itPosKey) - 3));
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("strVal : " + sServerActualKey.ToString(), 0);
                                }
                                #endregion EnableLogging
                                // A slice that is not an integer throws FormatException here; the
                                // catch stores the message and the method returns false before any
                                // login command is sent.
                                nVal = Convert.ToInt64(sServerActualKey);
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("encrypKey : " + nVal.ToString(), 0);
                                }
                                #endregion EnableLogging
                                // Integer division truncates, so 1300 gives 100 and 1312 also
                                // gives 100. The resulting number, as text, is the key passed to
                                // the helper or to DxStringEncrypt.
                                lEncryptionKeyOriginal = nVal / 13;
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("orgEncrypKey : " + lEncryptionKeyOriginal.ToString(), 0);
                                }
                                #endregion EnableLogging

                                // The helper is started only when fldrBrowserDlg has a non-empty
                                // selected path. The path itself is logged but not passed to the
                                // helper, and the ToString call requires SelectedPath to be
                                // non-null.
                                string strFil = fldrBrowserDlg.SelectedPath;
                                rbManager.WriteLog("strFil : " + strFil.ToString(), 0);

                                // sServerActualKey is reused from here on for the executable's
                                // folder, and later for the full Key.ini path.
                                sServerActualKey = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
                                // The arguments carry the name with suffix, the unencrypted
                                // password and the key, separated by three asterisks; $$$Key is
                                // appended when the helper is started.
                                string sArgs = sVersion + "***" + sPass + "***" + Convert.ToString(lEncryptionKeyOriginal);
                                if (strFil != "")
                                {
                                    try
                                    {
                                        // The first attempt uses the bare file name. Only a
                                        // failure with exactly the message The system cannot find
                                        // the file specified is retried with the full path in the
                                        // executable's folder; any other start failure is
                                        // swallowed.
                                        Process lrecover = Process.Start("RBRecovery.exe", sArgs + "$$$Key");
                                    }
                                    catch (Exception err)
                                    {
                                        if (err.Message.ToString() == "The system cannot find the file specified")
                                        {
                                            string sRecoveryExe = rbManager.AppendBS(sServerActualKey) + "RBRecovery.exe";
                                            Process lrecover = Process.Start(sRecoveryExe, sArgs + "$$$Key");
                                        }
                                    }
                                    // The helper is not waited on; this fixed 2-second pause is
                                    // the only gap before the Key.ini check.
                                    Thread.Sleep(2000);

                                }
                                // This check runs whether or not the helper was started, so a
                                // Key.ini already in the executable's folder is read and then
                                // deleted even when no folder was selected.
                                if (File.Exists(rbManager.AppendBS(sServerActualKey) + "Key.ini"))
                                {
                                    rbManager.WriteLog("Key exists!", 0);
                                    sServerActualKey = rbManager.AppendBS(sServerActualKey) + "Key.ini";
                                    if (File.Exists(sServerActualKey))
                                    {
                                        // EncryptedName and EncryptedPass from the Login section
                                        // replace the name and password outright. The helper must
                                        // therefore write them in the form the server expects.
                                        IniFile myIni = new IniFile(sServerActualKey);
                                        sVersion = myIni.IniReadValue("Login", "EncryptedName");
                                        #region EnableLogging
                                        if (Restore.UIControls.Manager.bsDRLog == true)
                                        {
                                            rbManager.WriteLog("sEncryptedName. : " + sVersion.ToString(), 0);
                                        }
                                        #endregion EnableLogging
                                        sPass = myIni.IniReadValue("Login", "EncryptedPass");
                                        #region EnableLogging
                                        if (Restore.UIControls.Manager.bsDRLog == true)
                                        {
                                            rbManager.WriteLog("sEncryptedPass. : ********", 0);
                                        }
                                        #endregion EnableLogging
                                        if (File.Exists(sServerActualKey))
                                        {
                                            // Deleting the file means a later login cannot pick up
                                            // this result again.
                                            File.Delete(sServerActualKey);
                                        }
                                    }
                                }
                                else
                                {
                                    rbManager.WriteLog("Key not exists!", 0);
                                    // Without Key.ini, both values are encrypted in-process with
                                    // the same key string.
                                    sVersion = DxStringEncrypt(sVersion, Convert.ToString(lEncryptionKeyOriginal));
                                    #region EnableLogging
                                    if (Restore.UIControls.Manager.bsDRLog == true)
                                    {
                                        rbManager.WriteLog("sEncryptedName : " + sVersion.ToString(), 0);
                                    }
                                    #endregion EnableLogging
                                    sPass = DxStringEncrypt(sPass, Convert.ToString(lEncryptionKeyOriginal));
                                    #region EnableLogging
                                    if (Restore.UIControls.Manager.bsDRLog == true)
                                    {
                                        rbManager.WriteLog("sEncryptedPass : ********", 0);
                                    }
                                    #endregion EnableLogging
                                }
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("strURL : " + strURL.ToString(), 0);
                                    rbManager.WriteLog("intPort : " + intPort.ToString(), 0);
                                    rbManager.WriteLog("sEncryptedName : " + sVersion.ToString(), 0);
                                    rbManager.WriteLog("sEncryptedPass : ********", 0);
                                    rbManager.WriteLog("sAccount : " + sAccount.ToString(), 0);
                                }
                                #endregion EnableLogging
                                #region EnableLogging
                                if (Restore.UIControls.Manager.bsDRLog == true)
                                {
                                    rbManager.WriteLog("itPosKey : 1", 0);
                                }
                                #endregion EnableLogging

                                // The encrypted name and password, the plain account and bOKToRun
                                // go to Login, which sends them with USER, PASS and ACCT.
                                Login(strURL, intPort, sVersion, sPass, this.sAccount, ref bOKToRun);

                            }
                            else
                            {
                                //EXTRACT THE ENCRYPT KEY AND DECRYPT IT USING THE PROPER KEY, WE DID SO THAT 
                                //SERVER CANNOT GET THE CLIENT DECRYPTION KEY FROM ENCRYPTED KEY BY JUST  
                                //FINDING THE SEVERKEY USED FOR ENCRYPTION AND DIVIDING BY SERVERKEY
                                itPosKey = strWelcomeText.LastIndexOf('\u00FF');
                                // Single-marker fallback: the key starts right after the lone
                                // U+00FF and the last two characters are dropped. For example,
                                // length 10 with the marker at 3 gives Substring(4, 4).
                                if (itPosKey >= 0)
                                {
                                    sServerActualKey = strWelcomeText.Substring(itPosKey + 1, ((strWelcomeText.Length - itPosKey) - 3));
                                    nVal = Convert.ToInt64(sServerActualKey);
                                    lEncryptionKeyOriginal = nVal / 13;
                                    sVersion = DxStringEncrypt(sVersion, Convert.ToString(lEncryptionKeyOriginal));
                                    sPass = DxStringEncrypt(sPass, Convert.ToString(lEncryptionKeyOriginal));
                                    #region EnableLogging
                                    if (Restore.UIControls.Manager.bsDRLog == true)
                                    {
                                        rbManager.WriteLog("itPosKey : 2", 0);
                                    }
                                    #endregion EnableLogging
                                    Login(strURL, intPort, sVersion, sPass, this.sAccount, ref bOKToRun);
                                }
                                else if (itPosKey < 0)
                                {
                                    //NO KEY IS GENERATED
                                    #region EnableLogging
                                    if (Restore.UIControls.Manager.bsDRLog == true)
                                    {
                                        rbManager.WriteLog("itPosKey : 3", 0);
                                    }
                                    #endregion EnableLogging
                                    // With no marker at all, the name with suffix and the password
                                    // are sent unencrypted.
                                    Login(strURL, intPort, sVersion, sPass, this.sAccount, ref bOKToRun);
                                }
                            }
                        }
                        else
                        {
                            #region EnableLogging
                            if (Restore.UIControls.Manager.bsDRLog == true)
                            {
                                rbManager.WriteLog("itPosKey : 4", 0);
                            }
                            #endregion EnableLogging
                            // A greeting other than 220 also leads here, with unencrypted
                            // credentials.
                            Login(strURL, intPort, sVersion, sPass, this.sAccount, ref bOKToRun);

                        }
                    }
                    else
                    {


                        if (gbSecuredLogin == true)
                        {
                            sUser = this.sUsername;
                            sPass = this.sPassword;
                        }
                        else
                        {
                            sUser = this.sUsername;
                            sPass = this.sPassword;
                        }
                        #region EnableLogging
                        if (Restore.UIControls.Manager.bsDRLog == true)
                        {
                            rbManager.WriteLog("itPosKey : 5", 0);
                        }
                        #endregion EnableLogging
                        // This branch neither connects nor closes the client before Login, so REIN
                        // in Login goes over whatever connection ftpClient holds at this point.
                        Login(strURL, intPort, sUser, sPass, this.sAccount, ref bOKToRun);
                    }
                }
                else
                {
                    if (gbSecuredLogin == true)
                    {
                        sUser = this.sUsername;
                        sPass = this.sPassword;
                    }
                    else
                    {
                        sUser = this.sUsername;
                        sPass = this.sPassword;
                    }


                    // Closing first drops any existing session; Login then stores server, port and
                    // credentials on the client and sends REIN.
                    this.ftpClient.Close();
                    #region EnableLogging
                    if (Restore.UIControls.Manager.bsDRLog == true)
                    {
                        rbManager.WriteLog("itPosKey : 6", 0);
                    }
                    #endregion EnableLogging
                    Login(strURL, intPort, sUser, sPass, this.sAccount, ref bOKToRun);
                }
                // Reaching this line without an exception is what makes the method return true;
                // the working directory is recorded as the root.
                this.sFTPDirectory = "/";

                if (this.sFTPDirectory != "") bRetVal = true;
            }
            catch (System.Exception err)
            {
                // The message is kept in sFTPError for DoLogin, which tests it for Response: 530
                // and shows it.
                this.sFTPError = err.Message;
                Restore.UIControls.Manager.WriteLog("Error in connecting to server," + err.Message, 0);

            }
            return bRetVal;
        }
        /// <summary>
        /// Sends one raw command and returns the server's reply text. Any exception from the client
        /// is swallowed and null is returned instead. Login then sees the failure only through the
        /// reply it passes to getFtpCode, and its exception text ends in an empty Response part,
        /// because concatenating null adds nothing.
        /// </summary>
        private string SendCommandToServer(string strCommand)
        {
            string sDirInfo = null;
            try
            {
                sDirInfo = ftpClient.SendCommand(strCommand);
            }

                     
            catch (System.Exception )
            {
                sDirInfo = null;
            }

           


            return sDirInfo;
        }
        /// <summary>
        /// Runs a manual four-step FTP login and returns true once ACCT is accepted. The reply
        /// codes are fixed: REIN must answer 220, USER 331, PASS 332 and ACCT 230, so a 230 at PASS
        /// also throws. Each mismatch throws with the raw reply in the message. That text reaches
        /// sFTPError through ConnectToServer and is checked for 530 by DoLogin.
        /// </summary>
        private bool Login(string strURL, int intPort, string sUser, string sPass, string sAcct, ref bool bOKToRun)
        {
            string sDirInfo = null;
            string sFTPCode = null;
            bool bRetVal = false;
            string sLastCommand = null;
            // bOKToRun is cleared first and is set true only at the end of the SYST check, so a
            // failed or partial login always leaves it false.
            bOKToRun = false;
            try
            {
                ftpClient.Server = strURL;
                ftpClient.ServerPort = intPort;
                ftpClient.Username = sUser;
                ftpClient.Password = sPass;
                ftpClient.Account = sAcct;
                sLastCommand = "REIN";
                // REIN reinitialises the session on the open connection and must answer 220 before
                // the user name is sent.
                sDirInfo = this.SendCommandToServer("REIN");
                sFTPCode = getFtpCode(sDirInfo);
                if (sFTPCode != "220")
                {
                    throw new System.Exception("Server did not respond Properly, Response: " + sDirInfo);
                }
                sLastCommand = "USER";
                // 331 means the name was accepted and a password is expected; any other reply,
                // including 530, throws with the reply included.
                sDirInfo = this.SendCommandToServer("USER " + sUser);
                sFTPCode = getFtpCode(sDirInfo);
                if (sFTPCode != "331")
                {
                    throw new System.Exception("Server did not respond Properly, Response: " + sDirInfo);
                }
                sLastCommand = "PASS";
                // Only 332, meaning the password was accepted and an account is required, lets the
                // exchange continue to ACCT.
                sDirInfo = this.SendCommandToServer("PASS " + sPass);
                sFTPCode = getFtpCode(sDirInfo);
                if (sFTPCode != "332")
                {
                    throw new System.Exception("Server did not respond Properly, Response: " + sDirInfo);
                }
                sLastCommand = "ACCT";
                // A null or empty account still sends ACCT with nothing after it. A 530 here gets
                // a message naming login, password and account group. Both messages keep the raw
                // reply after Response:, so DoLogin's 530 test matches either one.
                sDirInfo = this.SendCommandToServer("ACCT " + sAcct);
                sFTPCode = getFtpCode(sDirInfo);
                if (sFTPCode != "230")
                {
                    if (sFTPCode == "530")
                    {
                        throw new System.Exception("Please Check the Login, Password and Account Group. Response: " + sDirInfo);
                    
                    }
                    throw new System.Exception("Server did not respond Properly, Response: " + sDirInfo);
                }
                // From here the login counts as successful. A failure in PWD or SYST is dropped by
                // the catch and the method still returns true.
                bRetVal = true;

                // PWD and SYST go directly through ftpClient rather than SendCommandToServer, so
                // their exceptions reach the catch below; the PWD reply is overwritten by the SYST
                // reply.
                sDirInfo = ftpClient.SendCommand("PWD");
                sDirInfo = ftpClient.SendCommand("SYST");
                if (sDirInfo != null && sDirInfo != "")
                {
                    // Only the text between the first and second colon of the SYST reply is
                    // examined, and a colon at index 0 does not count. bOKToRun is set when that
                    // part has at least 26 characters and the one at index 25 is 0. For example, a
                    // part of 30 characters whose 26th is 0 sets it; a part of 25 characters or
                    // fewer leaves it false.
                    if (sDirInfo.IndexOf(':') > 0)
                    {
                        string[] arrsDirInfo = sDirInfo.Split(':');
                        if (arrsDirInfo.Length > 0)
                        {
                            string strSvrVersion = arrsDirInfo[1];
                            char[] sckeyStr = strSvrVersion.ToCharArray();
                            if (sckeyStr.Length >= 26)
                            {
                                if (sckeyStr[25] == '0')
                                    bOKToRun = true;
                            }
                        }
                    }
                }
            }
            catch (System.Exception err)
            {
                // Before success the error is rethrown with the same message so that
                // ConnectToServer can store it in sFTPError. Once bRetVal is true, the error is
                // dropped and bOKToRun keeps its cleared value.
                if (bRetVal == false) throw new System.Exception(err.Message); // if for server errors that need to be repoted to the caller;
            }
            return bRetVal;
        }
        #endregion FTP CLIENT METHODS
        
    }
}
