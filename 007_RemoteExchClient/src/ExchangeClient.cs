/*
 * Wraps a .NET Remoting proxy to a remote session object, so a local caller can run backup,
 * restore and node-listing operations in another process reached over IPC, TCP or HTTP. The
 * channel type, host and port are read from ExchangeService.ini in the application base directory.
 * RegisterPrivateChannel registers a matching client channel once per name, and CreateConn builds
 * the proxy from the URL that getConnection assembles. Open passes credentials to the remote
 * session and caches them, so checkConn can rebuild the proxy and reopen it before most
 * operations. Before a backup starts, IncrementalFromMDB reads a .mdb catalog through ADO and
 * writes per-file dates into ExchIncremental.ini next to it.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.Remoting;
using ADODB;
using System.Collections;
using System.Runtime.InteropServices;
using System.Runtime.Remoting.Channels.Tcp;
using System.Runtime.Remoting.Channels.Http;
using System.Runtime.Remoting.Channels;

namespace RemoteExchClient
{
    /// <summary>
    /// The constructor does no work, so a caller must run CreateConn, directly or through
    /// checkConn, before using any member that touches exchSess. That field stays null until then,
    /// and most properties below forward straight to it.
    /// </summary>
    public class ExchangeClient
    {
        /// <summary>
        /// Remoting proxy to the remote session; every CreateConn call replaces it with a new
        /// proxy.
        /// </summary>
        private ExchangeBackup.Session exchSess;
        private TcpChannel chan;
        /// <summary>
        /// Snapshot of the registered channels taken by the latest checkChannel call.
        /// </summary>
        private IChannel[] regchan;
        /// <summary>
        /// _isConnected is set only by CreateConn and means a proxy was created, not that the
        /// remote process answered; _isOpened comes from the remote IsOpened flag after Open.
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
        /// <summary>
        /// Win32 profile API bindings; IncrementalFromMDB calls the all-string
        /// WritePrivateProfileString overload.
        /// </summary>
        [DllImport("kernel32", EntryPoint = "WritePrivateProfileString", SetLastError = true)]
        private static extern int WritePrivateProfileString(string section, string key, int value, string fileName);
        [DllImport("kernel32", EntryPoint = "WritePrivateProfileString", SetLastError = true)]
        private static extern int WritePrivateProfileString(string section, int key, string value, string fileName);
        [DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
        private static extern int GetPrivateProfileString(string section, string key, string defaultValue, StringBuilder result, int size, string fileName);
        [DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
        private static extern int GetPrivateProfileString(string section, int key, string defaultValue, [MarshalAs(UnmanagedType.LPArray)] byte[] result, int size, string fileName);
        [DllImport("kernel32", EntryPoint = "GetPrivateProfileString")]
        private static extern int GetPrivateProfileString(int section, string key, string defaultValue, [MarshalAs(UnmanagedType.LPArray)] byte[] result, int size, string fileName);
        #endregion

        /// <summary>
        /// Latest local error text; each failing method overwrites it, and callers read it through
        /// SessionError.
        /// </summary>
        private string _remError = "";
        /// <summary>
        /// Credentials from the last successful Open, which checkConn replays when it rebuilds the
        /// connection; they stay empty strings until Open succeeds once.
        /// </summary>
        string strFQDN = "";
        string strDomain = "";
        string strUser = "";
        string strPassword = "";
        
        public ExchangeClient()
        {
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
            // Scans every registered channel in the AppDomain and returns true if any of them has
            // exactly this name, compared case-sensitively.
            int iCount;
            bool bCursor= false;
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
                // On failure the method still returns false, so RegisterPrivateChannel goes on to
                // register a new channel.
                _remError = "Error in creating channel " + exp.Message;
                
            }
            
            return bCursor;

        }

        /// <summary>
        /// Registers a client channel for the configured Channel value unless one with that name
        /// already exists, because ChannelServices refuses a second channel with the same name.
        /// VssClient checks the same names, so both classes share one channel per type in the
        /// AppDomain. Returns true whenever no exception occurs, whether a channel was added or
        /// reused.
        /// </summary>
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
                // Channel and Port default to ipc and 9999. getConfigValue matches by substring,
                // so these lines must come before any Channel-VSS or Port-VSS line in the file for
                // these keys to read their own values.
                strChanType = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Channel", "ipc");
                strPort = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Port", "9999");
                // A non-numeric Port throws here; the catch then returns false before any channel
                // is registered.
                iPort = Convert.ToInt32(strPort);

                switch (strChanType)
                {
                    case "tcp":
                        bResult = checkChannel("tcp");
                        if (bResult == false)
                        {
                            // The parameterless TcpChannel gets the default name tcp, which is the
                            // name checkChannel looks for, and it only sends calls without
                            // listening on a port.
                            chanTCP = new System.Runtime.Remoting.Channels.Tcp.TcpChannel();
                            ChannelServices.RegisterChannel(chanTCP);
                        }
                        break;
                    case "http":
                        bResult = checkChannel("http");
                        if (bResult == false)
                        {

                            // The name entry gives the channel the name checkChannel searches for
                            // next time; the binary formatter provider makes calls go out in
                            // binary form instead of the HTTP channel's default SOAP.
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
                            // The second argument, false, registers the channel without requiring
                            // security.
                            System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(chanPipe, false);
                        }
                        break;
                    // Any unrecognized Channel value is handled as ipc, which matches the default
                    // branch in getConnection.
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
                _remError = "Error in registering channel " + exp.Message;
                bResult = false;
            }
            return bResult;
        }
        /// <summary>
        /// Activator.GetObject only creates a proxy for the URL and contacts no server, so a true
        /// result means the proxy exists; an unreachable service shows up as an exception from the
        /// first call through exchSess. The result of RegisterPrivateChannel is ignored here.
        /// </summary>
        public bool CreateConn()
        {
            string strConn = "";

            try
            {
                RegisterPrivateChannel();
                strConn = getConnection();
                exchSess = (ExchangeBackup.Session)Activator.GetObject(typeof(ExchangeBackup.Session), strConn);
                if (exchSess.Equals(null))
                {
                    _isConnected = false;
                    _remError = "Connection not established to the exchange object, please make sure the Exchange Backup Agent is running from the Service Control Manager";
                }
                else
                {
                    _isConnected = true;
                }
            }
            catch (Exception exp)
            {
                // Any exception, including a non-numeric Port thrown from getConnection, leaves
                // _isConnected false and appends the exception text to _remError.
                _isConnected = false;
                _remError = "Connection not established to the exchange object, please make sure the Exchange Backup Agent is running from the Service Control Manager. "  +exp.Message;
            }

            return _isConnected;

        }

        public string getConnection()
        {
            string strConn = "ipc://localhost/RemoteExchangeSession";
            string strtype = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Channel", "ipc");
            string strhost = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Host", "localhost");
            string strport = getConfigValue(AppDomain.CurrentDomain.BaseDirectory + "ExchangeService.ini", "Port", "9999");
            // A non-numeric Port throws FormatException here, and CreateConn catches it.
            int iport = Convert.ToInt32(strport);
            switch (strtype)
            {
                case "tcp":
                    strConn = "tcp://" + strhost + ":" + strport + "/RemoteExchangeSession";
                    break;
                case "http":
                    strConn = "http://" + strhost + ":" + strport + "/RemoteExchangeSession";
                    break;
                case "ipc":
                    strConn = "ipc://" + strport + "/RemoteExchangeSession";
                    break;
                default:
                    strConn = "ipc://" + strport + "/RemoteExchangeSession";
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
            // Reads the whole file on every call and returns the text after the first '=' on the
            // first line that contains strName anywhere and has a non-empty value. Section headers
            // are ignored and spaces are kept, so 'Host = srv' yields ' srv'.
            string strResult = strDefault;
            if (System.IO.File.Exists(strFile))
            {
                string[] s = System.IO.File.ReadAllLines(strFile);
                for (int i = 0; i < s.Length; i++)
                {
                    if (s[i].Contains(strName))
                    {
                        int iIndex = s[i].IndexOf('=');
                        // iIndex > 0 rejects a line with no '=' (index -1) or one at position 0.
                        // For 'Host=srv1', iIndex is 4 and the substring starts at 5 with length
                        // 9-4-1 = 4, which gives 'srv1'.
                        if (iIndex > 0 && s[i].Length > iIndex)
                        {
                            string strVal = s[i].Substring(iIndex + 1, s[i].Length - iIndex - 1);
                            // An empty value such as 'Host=' is skipped and the search continues,
                            // so a later matching line or the default applies.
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
        /// Checks whether the conditions are right for creating the communication between the client and the server
        /// </summary>
        /// <returns>true is the communication is established and returns false if the communication object is not created</returns>
        public bool checkConn()
        {
            // Any of three conditions makes it rebuild the proxy and reopen with the cached
            // credentials: not connected, a proxy equal to null, or a remote session that no
            // longer reports itself open.
            if (_isConnected == false)
            {
                CreateConn();
                Open(strFQDN, strDomain, strUser, strPassword);
            }
            else if (exchSess.Equals(null))
            {
                CreateConn();
                Open(strFQDN, strDomain, strUser, strPassword);
            }
            else if (exchSess.IsOpened == false)
            {
                CreateConn();
                Open(strFQDN, strDomain, strUser, strPassword);
            }

            // Returns _isConnected rather than _isOpened, so callers proceed even when the reopen
            // failed; that failure text is left in _remError.
            return _isConnected;
        }
        /// <summary>
        /// Opens a connection to the exchange object on the client
        /// </summary>
        /// <param name="fqdn">Fully Qualified Domain Name for connecting to exchange</param>
        /// <param name="domain">Domain Name to connect to</param>
        /// <param name="user">Username to connect to</param>
        /// <param name="password">Password to connect to</param>
        public void Open(string fqdn, string domain, string user, string password)
        {
            try
            {
                // Without a proxy the error is recorded and _isOpened keeps its previous value.
                if (_isConnected)
                {
                    exchSess.Open(fqdn, domain, user, password);
                    // Credentials are cached only after the remote session confirms it opened, so
                    // checkConn replays the last set that worked.
                    if (exchSess.IsOpened)
                    {
                        strFQDN = fqdn;
                        strDomain = domain;
                        strUser = user;
                        strPassword = password;
                        _isOpened = true;
                    }
                    else
                    {
                        _isOpened = false;
                        // The remote session's own error text becomes the local error.
                        _remError = exchSess.SessionError;
                    }
                }
                else
                {
                    _remError = "Connection not established to the exchange object, please make sure the ExchangeBackupService is running from the Service Control Manager";
                }

            }
            catch (Exception exp)
            {
                // An exception from the remote Open leaves _isOpened and the cached credentials
                // unchanged.
                _remError = exp.Message;
            }

        }
        /// <summary>
        /// Returns the status about the connection, whether it has been successfully 
        /// connected with the server 
        /// </summary>
        public bool isConnected
        {
            get
            {
                return _isConnected;
            }

        }
        /// <summary>
        /// Returns the status about the connection, whether it has been successfully 
        /// opened with the server 
        /// </summary>
        public bool isOpened
        {
            get
            {
                return _isOpened;
            }

        }

        #region "Session Methods"
        /// <summary>
        /// Returns the error in case of errors, has to be check after every operation as confirmation
        /// </summary>
        public string SessionError
        {
            get
            {
                return _remError;

            }
            set
            {
                // The remote session is updated first, so if that call throws or exchSess is still
                // null, _remError keeps its old value.
                exchSess.SessionError = value;
                _remError = value;
            }

        }
        #endregion
        
        #region "Backup Methods"
        /// <summary>
        /// Retrieves all the child nodes for the specified nodename
        /// </summary>
        /// <param name="strNodeType"></param>
        /// <param name="strNodeName"></param>
        public void GetChildNodes(string strNodeType, string strNodeName)
        {
            try
            {
                // Unlike several wrappers below, this one catches remote exceptions and records
                // them in _remError instead of letting them reach the caller.
                if (checkConn())
                {
                    exchSess.GetChildNodes(strNodeType, strNodeName);
                }
                else
                {
                    _remError = "Connection not established to the exchange object, please make sure the ExchangeBackupService is running from the Service Control Manager";
                }
            }
            catch (Exception exp)
            {
                _remError = "Connection not established to the exchange object, please make sure the ExchangeBackupService is running from the Service Control Manager, Err: " + exp.Message;

            }
        }        
        /// <summary>
        /// returns the connection status with the exchange service running on the client
        /// </summary>
        /// <returns></returns>
        public bool isExchOpened()
        {
            // Reads the remote flag directly without checkConn, so exchSess must already be set.
            return exchSess.IsOpened;
        }

        /// <summary>
        /// Checks whether the exchange plugin is running on the client
        /// </summary>
        public bool isProcessRunning
        {
            // This and the other pass-through properties below read or write the remote session
            // with no connection check, so they throw if CreateConn has not run.
            get
            {
                return exchSess.isProcessRunning;
            }
        }
        /// <summary>
        /// Returns the node list available in the exchange object
        /// </summary>
        /// <returns>The nodes as array of strings </returns>
        public string[] getNodeList()
        {
            string[] strResult;
            if (checkConn())
            {
                strResult = exchSess.getNodeList;
            }
            else
            {
                // On a failed connection the caller gets a one-element array holding 'Error in
                // Connecting' rather than an empty array or null, so it must test for that entry.
                string[] sResult = { "Error in Connecting" };
                strResult = sResult;
                _remError = "Connection not established to the exchange object, please make sure the ExchangeBackupService is running from the Service Control Manager";
            }

            return strResult;
        }
        /// <summary>
        /// Returns if backup is being processed
        /// </summary>
        public bool isBackupRunning
        {
            get
            {
                return exchSess.isBackupRunning;
            }
        }

        /// <summary>
        /// Cancels a backup that is currently running
        /// </summary>
        public void cancelBackup()
        {
            // When checkConn fails the remote call is skipped, and the only error text is whatever
            // CreateConn or Open recorded.
            if (checkConn())
            {
                exchSess.cancelBackup();
            }
        }
        /// <summary>
        /// Returns if there were any backup errors
        /// </summary>
        public bool hasBackupErrors
        {
            get
            {
                return exchSess.hasBackupErrors;
            }
            set
            {
                exchSess.hasBackupErrors = value;
            }
        }
        /// <summary>
        /// Gets the last backup error occured during backup
        /// </summary>
        public string BackupErrorMessage
        {
            get
            {
                
                return exchSess.BackupErrorMessage;
            }
            set
            {
                exchSess.BackupErrorMessage = value;
            }
        }
        public void getBackupError()
        {
        }
        /// <summary>
        /// Checks if there are any backup warnings
        /// </summary>
        public bool hasBackupWarning
        {
            get
            {
                return exchSess.hasBackupWarning;
            }
            set
            {
                exchSess.hasBackupWarning = value;
            }
        }
        public string BackupWarningMessage
        {
            get
            {

                return exchSess.BackupWarningMessage;
            }
            set
            {
                exchSess.BackupWarningMessage = value;
            }
        }
        /// <summary>
        /// Each access is a separate remote call, so a ratio such as SubObjectDoneCount /
        /// SubObjectCount reads the two values at different moments.
        /// </summary>
        public double SubObjectCount
        {
            get
            {

                return exchSess.SubObjectCount;
            }
            set
            {
                exchSess.SubObjectCount = value;
            }
        }
        public double SubObjectDoneCount
        {
            get
            {

                return exchSess.SubObjectDoneCount;
            }
            set
            {
                exchSess.SubObjectDoneCount  = value;
            }
        }
        public string CBackupObject
        {
            get
            {

                return exchSess.CBackupObject;
            }
            set
            {
                exchSess.CBackupObject = value;

            }
        }
        /// <summary>
        /// Returns Backup Information as string
        /// </summary>
        /// <returns></returns>
        public string getBackupInfo()
        {
            string strResult;
            if (checkConn())
            {
                strResult = exchSess.getBackupInfo();
            }
            else
            {
                // An empty string means the connection could not be restored.
                strResult = "";
            }
            return strResult;

        }
        /// <summary>
        /// Checks if there are any backup errors
        /// </summary>
        public bool isBackupSuccess
        {
            get
            {
                return exchSess.isBackupSuccess;
            }
            
        }

        /// <summary>
        /// Starts the process of initiating backup of selected node type
        /// </summary>

        public void initiateBackup(string strNodeType, string strNodeName, string strSaveNode, string TempPath, string strBackupPath,bool oMode, long SetID,string mdbPath, string exList)
        {
            // The incremental-date scan runs before the connection check, so ExchIncremental.ini
            // is rewritten even when the remote backup is not started.
            try
            {
                string Src;
                // Src is the catalog path prefix: node type T and name N give Exchange Server\T\N,
                // which IncrementalFromMDB matches with LIKE prefix%.
                Src = "Exchange Server\\" + strNodeType + "\\" + strNodeName;
                // Any exception from the scan is discarded, so the backup request below is still
                // sent.
                IncrementalFromMDB(mdbPath, SetID, Src);
            }
            catch (Exception exp)
            {
                
            }

            if (checkConn())
            {
                exchSess.initiateBackup(strNodeType, strNodeName, strSaveNode, TempPath, strBackupPath,oMode,SetID,mdbPath,exList);
            }
            
        }

        /// <summary>
        /// Searches the new Backup.MDB for any Incremental dates, and loads them to the temp file so
        /// that the main backup process can perform the incremental backup from those dates
        /// this solves all errors regarding the old incremental backup 
        /// </summary>
        /// <param name="filepath"></param>
        /// <param name="lngSetID"></param>
        /// <param name="SearchStr"></param>

        #region "Incremental Functions"
        public void IncrementalFromMDB(string filepath, Int64 lngSetID,string SearchStr)
        {
            // Opens the catalog through ADO with the Jet OLE DB provider and collects the distinct
            // catalog files under SearchStr for the set. Then, for each file, it walks that file's
            // rows newest first and writes the first date found in a Filename into
            // ExchIncremental.ini, as a Date key under a section named after the file.
            ADODB.Connection objConnection;
            ADODB.Recordset objRecordset;
            objConnection = new ADODB.Connection();
            objRecordset = new ADODB.Recordset();
            string strsql = null;
            int curRecord = 0;
            int iIncrementLimit = 0;

            // Replace is case-sensitive and strips only the exact text Backup.mdb. For example,
            // C:\Data\Backup.mdb gives C:\Data\, which then locates backup.mdb,
            // ExchIncremental.ini and the error log.
            string strPath = filepath.Replace("Backup.mdb", "");
            string sFilePath = System.IO.Path.Combine(strPath, "ExchIncremental.ini");
            string previousMDB = System.IO.Path.Combine(strPath, "backup.mdb");
            // Def boxes 0, the fallback for IncrementLimit when the registry value is absent.
            object Def = curRecord;
            try
            {
                Microsoft.Win32.RegistryKey RemKey, SoftKey;
                // A missing key makes OpenSubKey return null and the next line throw, which the
                // catch turns into a limit of 0.
                RemKey = Microsoft.Win32.Registry.LocalMachine;
                SoftKey = RemKey.OpenSubKey("Software\\FennoVik, Inc.\\Remote Backup\\Plugins\\Exchange Server");
                Object lan = SoftKey.GetValue("IncrementLimit", Def);
                iIncrementLimit = Convert.ToInt32(lan);
            }
            catch (Exception exp)
            {
                iIncrementLimit = 0;
            }

            System.Collections.ArrayList myArray = new System.Collections.ArrayList();
            string mydb;
            string sResult = "";
            string sDate = "";
            mydb = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + previousMDB;
            try
            {
                objConnection.Open(mydb, "", "", 0);
                 // Lists each distinct File under the prefix for this set with TrfResult=0,
                 // leaving out rows whose Filename ends in .EML.item.rbexag; single quotes in
                 // SearchStr are doubled so the literal stays intact.
                 strsql = "select DISTINCT File AS OrgFile from [Catalog] where [File] LIKE '" + (SearchStr == null ? "" : SearchStr.Replace("'", "''"))
                    + "%' AND TrfResult=0 AND SetNameID=" + lngSetID + " AND Filename NOT LIKE '%.EML.item.rbexag'";
                // Cursor type 0 is forward-only in ADO, which is enough because the rows are read
                // once, in order.
                objRecordset.Open(strsql, objConnection, (ADODB.CursorTypeEnum)0, (ADODB.LockTypeEnum)(-1), 0);

                ///***** IMPORTANT STEP : DELETE THE FILE IF IT EXISTS ************///
                try
                {
                    // The old file is removed before any section is written, so sections from an
                    // earlier run do not survive; a failed delete is logged and the scan
                    // continues.
                    System.IO.File.Delete(sFilePath);
                }
                catch (Exception exp)
                {
                    System.IO.File.AppendAllText(System.IO.Path.Combine(strPath, "ExchRemoteClientError.txt"), "Error in deleting ExchIncremental File, Error: " + exp.Message);
                }
                
                // All file names are read into myArray and the recordset is closed first, because
                // the same Recordset object is reopened for each per-file query below.
                while (!(objRecordset.EOF))
                {
                    sResult = ((object)(objRecordset.Fields["OrgFile"].Value)).ToString();
                    myArray.Add(sResult);
                    objRecordset.MoveNext();
                }
                objRecordset.Close();
                foreach (string olookup in myArray)
                {
                    // Rows for one File, newest DateStamp first; double quotes in the name are
                    // doubled so the name stays inside the quoted literal.
                    strsql = "select File, Filename from [Catalog] where File=\"" + olookup.Replace("\"", "\"\"") + "\" AND TrfResult=0 AND SetNameID=" + lngSetID + " AND Filename NOT LIKE '%.EML.item.rbexag' ORDER BY DateStamp DESC";
                    objRecordset.Open(strsql, objConnection, (ADODB.CursorTypeEnum)0, (ADODB.LockTypeEnum)(-1), 0);
                    while (!(objRecordset.EOF))
                    {
                        // curRecord counts rows across every file and is never reset. With the
                        // default limit of 0, the first increment already gives 1, so the equality
                        // never holds and no row is cut off.
                        curRecord = curRecord + 1;
                        if (curRecord == iIncrementLimit)
                        {
                            break;
                        }
                        sDate = GetDateFromFile(((object)(objRecordset.Fields["Filename"].Value)).ToString());
                        sResult = ((object)(objRecordset.Fields["File"].Value)).ToString();

                        // The first row with a readable date wins and the loop stops, so each
                        // section holds the most recent dated entry for its file; a file with no
                        // dated row gets no section.
                        if (sDate != null)
                        {
                            WritePrivateProfileString(sResult, "Date", sDate, sFilePath);
                            break;
                        }
                        else
                        {
                            objRecordset.MoveNext();
                        }
                    }
                    objRecordset.Close();
                }
                objConnection.Close();
            }
            catch (Exception exp)
            {
                // A failure anywhere in the queries is appended to ExchRemoteClientError.txt
                // beside the catalog, and sections written before the failure stay in the INI.
                System.IO.File.AppendAllText(System.IO.Path.Combine(strPath, "ExchRemoteClientError.txt"), "Error in querying backup.mdb for Incremental Dates, Error: " + exp.Message);
            }
        }
        /// <summary>
        /// Takes the part of the name after the last backslash, then after the last '@', and drops
        /// .rbexag; &amp;#45 and &amp;#58 then become '-' and ':'. For example, a name ending
        /// x@A&amp;#45B&amp;#58C.rbexag yields 'A-B:C'. The result is returned only if
        /// Convert.ToDateTime accepts it under the current culture; otherwise null is returned.
        /// </summary>
        public string GetDateFromFile(string strFile)
        {
            string sDate = null;
            string sIDate;
            string sIDateWEx;
            string sFileID = strFile.Substring(strFile.LastIndexOf("\\") + 1);
            string sFinalID = sFileID.Substring(sFileID.LastIndexOf("@") + 1);
            sIDateWEx = sFinalID.Replace(".rbexag", "");

            // Both encoded characters must be present; a name with only one of them, or neither,
            // returns null without any parsing.
            if (sIDateWEx.IndexOf("&#45") >= 0 & sIDateWEx.IndexOf("&#58") >= 0)
            {
                sIDate = sIDateWEx.Replace("&#45", "-");
                sDate = sIDate.Replace("&#58", ":");
                try
                {
                    // Serves only as a validity test; the caller receives the decoded string, not
                    // a DateTime.
                    Convert.ToDateTime(sDate);
                }
                catch (Exception exp)
                {
                    sDate = null;
                }
            }
            else
            {
                sDate = null;
            }
            return sDate;
        }


        #endregion
        #endregion
        #region "Restore Methods"
        /// <summary>
        /// Starts a restore to the given path on the exchange object
        /// </summary>
        /// <param name="strRestorePath"></param>
        /// <param name="rOverwrite"></param>
        /// <returns></returns>
        public bool startRestore(string strRestorePath, bool rOverwrite)
        {
            // Returns the remote result, or false with an error message when the connection cannot
            // be restored.
            if (checkConn())
            {
                return exchSess.startRestore(strRestorePath, rOverwrite);
            }
            _remError = "Connection not established to the exchange object, please make sure the ExchangeBackupService is running from the Service Control Manager";
            return false;
        }

        public bool hasRestoreErrors
        {
            get
            {
                return exchSess.hasRestoreErrors;
            }
            set
            {
                exchSess.hasRestoreErrors = value;
            }
        }
        public string RestoreErrorMessage
        {
            get
            {

                return exchSess.RestoreErrorMessage;
            }
            set
            {
                exchSess.RestoreErrorMessage = value;
            }
        }
        
        public void initiateRestore(string strRestorePath, bool ROverwrite)
        {
            // Unlike startRestore, a failed connection here returns without setting a message of
            // its own.
            if (checkConn())
            {
                exchSess.initiateRestore(strRestorePath, ROverwrite);
            }
        }

        public bool isRestoreRunning
        {
            get
            {
                return exchSess.isRestoreRunning;
            }
        }
        /// <summary>
        /// Checks if there are any restore errors
        /// </summary>
        public bool isRestoreSuccess
        {
            get
            {
                return exchSess.isRestoreSuccess;
            }

        }
        
        /// <summary>
        /// Cancels a restore that is currently running
        /// </summary>
        public void cancelRestore()
        {
            if (checkConn())
            {
                exchSess.cancelRestore();
            }
        }

        #endregion
    }
}
