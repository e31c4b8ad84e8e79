/*
 * Client for a remote VssLibrary.Session object reached through .NET Remoting. Its channel and URL
 * setup follow the same steps as ExchangeClient but read the Channel-VSS, Host-VSS and Port-VSS
 * keys of ExchangeService.ini, with tcp and 9989 as defaults. The constructor connects at once,
 * and afterwards operations check only the _isConnected flag and never reconnect. Failures are
 * stored in sErrorMsg instead of thrown, except in InitializeRestore. GetSessionError reports the
 * pending local error, or else the remote one, logs it to ExchangeVssError.txt and clears the
 * local message.
 */
using System;
using VssLibrary;
using System.Runtime.Remoting.Channels.Tcp;
using System.Runtime.Remoting.Channels.Http;
using System.Runtime.Remoting.Channels;
using System.Runtime.InteropServices;
using System.IO;

namespace RemoteExchClient
{
    /// <summary>
    /// Channels are looked up by name in the AppDomain, so a VssClient and an ExchangeClient set to
    /// the same channel type share one registered channel.
    /// </summary>
    public class VssClient
    {
        /// <summary>
        /// Proxy created by CreateConn from the constructor; no other member of the class calls
        /// CreateConn again.
        /// </summary>
        private Session vssSession;
        private TcpChannel chan;
        private IChannel[] regchan;

        /// <summary>
        /// Set only by CreateConn; every guarded operation below reads it, but none refreshes it.
        /// </summary>
        private bool _isConnected;
        private bool _isOpened;
        private bool bFirst;

        #region "Importing Win32 DLL Commands for INI File Writing"
        /// <summary>
        /// Importing Win32 DLL Commands for INI File Writing
        /// </summary>
        [DllImport("kernel32", EntryPoint = "WritePrivateProfileString", SetLastError = true)]
        private static extern int WritePrivateProfileString(string section, string key, string value, string fileName);
        [DllImport("kernel32", EntryPoint = "WritePrivateProfileString", SetLastError = true)]
        private static extern int WritePrivateProfileString(string section, string key, int value, string fileName);
        [DllImport("kernel32", EntryPoint = "WritePrivateProfileString", SetLastError = true)]
        private static extern int WritePrivateProfileString(string section, int key, string value, string fileName);
        [DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
        private static extern int GetPrivateProfileString(string section, string key, string defaultValue, System.Text.StringBuilder result, int size, string fileName);
        [DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
        private static extern int GetPrivateProfileString(string section, int key, string defaultValue, [MarshalAs(UnmanagedType.LPArray)] byte[] result, int size, string fileName);
        [DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
        private static extern int GetPrivateProfileString(int section, string key, string defaultValue, [MarshalAs(UnmanagedType.LPArray)] byte[] result, int size, string fileName);
        #endregion
        /// <summary>
        /// Pending local error; null means there is none, and GetSessionError clears it after
        /// reporting it.
        /// </summary>
        private string sErrorMsg = null;
        public VssClient()
        {
            // Because it connects here, a connection failure is visible only through
            // GetSessionError or the false results of later calls.
            CreateConn();
        }
        public void createChannel()
        {

            ChannelServices.RegisterChannel(chan);

        }
        public void closeChannel()
        {
            ChannelServices.UnregisterChannel(chan);

        }
        /// <param name="strName">Name of the channel to be checked</param>
        /// <returns>if returns true then the channel is registered already</returns>
        public bool checkChannel(string strName)
        {
            int iCount;
            bool bCursor = false;
            try
            {
                regchan = ChannelServices.RegisteredChannels;

                for (iCount = 0; iCount < regchan.Length; iCount++)
                {
                    if (regchan[iCount].ChannelName == strName)
                    {
                        bCursor = true;
                    }
                }
            }
            catch (Exception exp)
            {
                // A failure here returns false, so RegisterPrivateChannel goes on to create a
                // channel.
                sErrorMsg = "Error in creating channel " + exp.Message;

            }

            return bCursor;

        }

        public bool RegisterPrivateChannel()
        {
            bool bResult = false;
            System.Runtime.Remoting.Channels.BinaryClientFormatterSinkProvider provClient;
            System.Collections.IDictionary mydict;
            string strChanType;
            string strPort;
            int iPort;
            System.Runtime.Remoting.Channels.Tcp.TcpChannel chanTCP;
            System.Runtime.Remoting.Channels.Http.HttpClientChannel chanHTTP;
            System.Runtime.Remoting.Channels.Ipc.IpcClientChannel chanPipe, chanPipeclient;

            try
            {
                provClient = new System.Runtime.Remoting.Channels.BinaryClientFormatterSinkProvider();
                mydict = new System.Collections.Hashtable();
                // Because matching is by substring, these longer names only match their own -VSS
                // lines, never the plain Channel or Port lines.
                strChanType = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Channel-VSS", "tcp");
                strPort = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Port-VSS", "9989");
                iPort = Convert.ToInt32(strPort);

                switch (strChanType)
                {
                    case "tcp":
                        bResult = checkChannel("tcp");
                        if (bResult == false)
                        {
                            // A client-only channel with the default name tcp, the same name
                            // ExchangeClient checks for, so whichever class registers first
                            // supplies the channel for both.
                            chanTCP = new System.Runtime.Remoting.Channels.Tcp.TcpChannel();
                            ChannelServices.RegisterChannel(chanTCP);
                        }
                        break;
                    case "http":
                        bResult = checkChannel("http");
                        if (bResult == false)
                        {

                            mydict["name"] = "http";
                            chanHTTP = new System.Runtime.Remoting.Channels.Http.HttpClientChannel(mydict, provClient);
                            ChannelServices.RegisterChannel(chanHTTP);
                        }
                        break;
                    case "ipc":
                        bResult = checkChannel("ipc");
                        if (bResult == false)
                        {

                            mydict["name"] = "ipc";
                            chanPipe = new System.Runtime.Remoting.Channels.Ipc.IpcClientChannel(mydict, provClient);
                            System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(chanPipe, false);
                        }
                        break;
                    default:
                        bResult = checkChannel("ipc");
                        if (bResult == false)
                        {
                            mydict["name"] = "ipc";

                            chanPipeclient = new System.Runtime.Remoting.Channels.Ipc.IpcClientChannel(mydict, provClient);
                            System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(chanPipeclient, false);
                        }

                        break;
                }
                bResult = true;
            }
            catch (Exception exp)
            {
                sErrorMsg = "Error in registering channel(VSS) " + exp.Message;
                bResult = false;
            }
            return bResult;
        }
        /// <summary>
        /// Registers a channel, builds the URL and creates the proxy; GetObject makes no network
        /// call, so true only means the proxy exists.
        /// </summary>
        public bool CreateConn()
        {
            string strConn = "";

            try
            {
                RegisterPrivateChannel();
                strConn = getConnection();
                vssSession = (VssLibrary.Session)Activator.GetObject(typeof(VssLibrary.Session), strConn);
                if (vssSession.Equals(null))
                {
                    _isConnected = false;
                    sErrorMsg = "Connection not established to the exchange object, please make sure the Exchange Backup Agent is running from the Service Control Manager";
                }
                else
                {

                    _isConnected = true;
                }
            }
            catch (Exception exp)
            {
                _isConnected = false;
                sErrorMsg = "Connection not established to the exchange object, please make sure the Exchange Backup Agent is running from the Service Control Manager. " + exp.Message;
            }

            return _isConnected;

        }

        public string getConnection()
        {
            string strConn = "ipc://localhost/RemoteVSSSession";
            string strtype = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Channel-VSS", "tcp");
            string strhost = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Host-VSS", "localhost");
            string strport = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Port-VSS", "9989");
            // A non-numeric Port-VSS throws here and is caught in CreateConn.
            int iport = Convert.ToInt32(strport);
            switch (strtype)
            {
                case "tcp":
                    strConn = "tcp://" + strhost + ":" + strport + "/RemoteVSSSession";
                    break;
                case "http":
                    strConn = "http://" + strhost + ":" + strport + "/RemoteVSSSession";
                    break;
                case "ipc":
                    strConn = "ipc://" + strport + "/RemoteVSSSession";
                    break;
                default:
                    strConn = "ipc://" + strport + "/RemoteVSSSession";
                    break;
            }


            return strConn;

        }
        /// <summary>
        /// This function returns the value for the specified in the INI file, if not found returns the default value passed
        /// </summary>
        /// <param name="strFile">File Name in which search is to be performed</param>
        /// <param name="strName">name of the configuration variable</param>
        /// <param name="strDefault">Default value of the variable in the case if the same is not found in the INI file</param>
        public string getConfigValue(string strFile, string strName, string strDefault)
        {

            // Returns the text after the first '=' on the first line that contains strName and has
            // a non-empty value, or strDefault. For example, 'Port-VSS=9989' has '=' at index 8
            // and gives the substring from 9 of length 13-8-1 = 4, '9989'.
            string strResult = strDefault;
            if (File.Exists(strFile))
            {

                string[] s = File.ReadAllLines(strFile);
                for (int i = 0; i < s.Length; i++)
                {
                    if (s[i].Contains(strName))
                    {
                        int iIndex = s[i].IndexOf('=');

                        if (iIndex > 0 && s[i].Length > iIndex)
                        {
                            string strVal = s[i].Substring(iIndex + 1, s[i].Length - iIndex - 1);
                            if (strVal != "")
                            {
                                strResult = strVal;
                                break;

                            }

                        }
                    }

                }
            }
            return strResult;

        }

        /// <summary>
        /// Returns false both for a remote false and for any failure; sErrorMsg is set only in the
        /// failure cases, so GetSessionError tells them apart.
        /// </summary>
        public bool CheckAvailability(string strWriterId)
        {
            bool functionReturnValue = false;
            try
            {
                if (_isConnected)
                {
                    functionReturnValue = vssSession.CheckAvailability(strWriterId);

                }
                else
                {
                    sErrorMsg = "Connection is not established with the VSS Requestor, restart the client and try again later.";
                }

            }
            catch (System.Exception exp)
            {
                sErrorMsg = "Error in check for Writer(remoting). Error: " + exp.Message;
                
            }
            return functionReturnValue;
        }

        /// <summary>
        /// A pending local error takes precedence, and only when there is none is the remote
        /// session asked for its error. Either way the text is appended to ExchangeVssError.txt in
        /// the base directory, a failed write is ignored, and the local error is cleared, so each
        /// local message is returned once.
        /// </summary>
        public string GetSessionError()
        {
            string sResult = null;
            if (sErrorMsg != null)
            {
                sResult = sErrorMsg;
            }
            else
            {
                try
                {
                    if (_isConnected)
                    {
                        sResult = vssSession.GetSessionError();

                    }
                    else
                    {
                        // Without a connection the remote error cannot be fetched, so a fixed
                        // message is returned instead.
                        sResult = "Error in retrieving error. Error: Connection is not established with the VSS Requestor, restart the client and try again later.";
                    }
                }
                catch (Exception exp)
                {
                    sResult = "Error in retreving error. Error: " + exp.Message;
                }
            }

            try
            {
                File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory,"ExchangeVssError.txt"), "\r\n " + sResult);
            }
            catch (Exception exp)
            {

            }

            sErrorMsg = null;
            return sResult;
        }

        /// <summary>
        /// These three properties read the remote session directly with no _isConnected check,
        /// unlike isBackupRunning and BackupSuccess.
        /// </summary>
        public string FullBackupStamp
        {
            get
            {
                return vssSession.FullBackupStamp;
            }
        }
        public bool DifferentialCheckFailed
        {
            get
            {
                return vssSession.DifferentialCheckFailed;
            }
        }

        public bool IntegrityCheckFailed
        {
            get
            {
                return vssSession.IntegrityCheckFailed;
            }
        }
        /// <summary>
        /// Passes all six arguments to the remote session unchanged. A missing connection or a
        /// remote exception is recorded in sErrorMsg instead of thrown, so the caller learns of it
        /// only through GetSessionError.
        /// </summary>
        public void PerformBackup(string backup_root, string strBackupType, string strWriterId, string strExposePath,
            string strIncrFileSpec, string strDateTime)
        {
            try
            {
                if (_isConnected)
                {
                    vssSession.PerformBackup(backup_root, strBackupType, strWriterId, strExposePath,
            strIncrFileSpec, strDateTime);

                }
                else
                {
                    sErrorMsg = "Connection is not established with the VSS Requestor, restart the client and try again later.";
                }

            }
            catch (System.Exception exp)
            {
                sErrorMsg = "Error in check for Writer(remoting). Error: " + exp.Message;
                
            }

        }
        public bool isBackupRunning
        {
            get
            {
                // Returns false when not connected, which is the same result as no backup running.
                if (_isConnected)
                {
                    return vssSession.isBackupRunning;

                }
                else
                {
                    
                    return false;

                }
            }
        }
        /// <summary>
        /// gets the status of the backup process
        /// </summary>
        public bool BackupSuccess
        {
            get
            {
                // Returns false when not connected, which looks the same to the caller as a backup
                // that did not succeed.
                if (_isConnected)
                {
                    return vssSession.BackupSuccess;

                }
                else
                {

                    return false;

                }
            }
        }
        /// <summary>
        /// Cancels the Backup Process
        /// </summary>
        public void CancelBackup()
        {
            // There is no try block here, so a remote exception reaches the caller, unlike in the
            // other operations.
            if (_isConnected)
            {
                vssSession.CancelBackup();
            }
            else
            {
                sErrorMsg = "Connection is not established with the VSS Requestor, restart the client and try again later.";
            }
        }

        public void InitializeRestore()
        {
            try
            {
                // The not-connected exception thrown inside the try is caught by this same method
                // and rethrown with the 'Error in check for Writer(remoting)' prefix. Callers
                // therefore always get the wrapped message, and the first exception is not kept as
                // InnerException.
                if (_isConnected)
                {
                    vssSession.InitializeRestore();

                }
                else
                {
                    throw new System.Exception("Connection is not established with the VSS Requestor, restart the client and try again later.");
                }

            }
            catch (System.Exception exp)
            {
                throw new System.Exception("Error in check for Writer(remoting). Error: " + exp.Message);
            }
        }
        /// <summary>
        /// bHasMoreRestore and bComponentMode go to the remote session unchanged. False comes back
        /// both for a remote false and for any failure, and sErrorMsg is set only in the failure
        /// case.
        /// </summary>
        public bool AddtoRestoreList(string strRestoreLoc, string strBackupType, bool bHasMoreRestore, bool bComponentMode)
        {
            bool functionReturnValue = false;
            try
            {
                if (_isConnected)
                {
                    functionReturnValue = vssSession.AddtoRestoreList(strRestoreLoc, strBackupType, bHasMoreRestore, bComponentMode);

                }
                else
                {
                    sErrorMsg = "Connection is not established with the VSS Requestor, restart the client and try again later.";
                }

            }
            catch (System.Exception exp)
            {
                sErrorMsg = "Error in check for Writer(remoting). Error: " + exp.Message;
                
            }
            return functionReturnValue;
        }
        /// <summary>
        /// As in AddtoRestoreList, errors go to sErrorMsg and the call returns false;
        /// strExcludedItems is passed through as given, null included.
        /// </summary>
        public bool PerformRestore(string strWriterId, string[] strExcludedItems)
        {
            bool functionReturnValue = false;
            try
            {
                if (_isConnected)
                {
                    functionReturnValue = vssSession.PerformRestore(strWriterId, strExcludedItems);

                }
                else
                {
                    sErrorMsg = "Connection is not established with the VSS Requestor, restart the client and try again later.";
                }

            }
            catch (System.Exception exp)
            {
                sErrorMsg = "Error in check for Writer(remoting). Error: " + exp.Message;
                
            }
            return functionReturnValue;
        }
    }
}
