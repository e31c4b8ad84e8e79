/*
 * Backs up and restores Exchange mailboxes through a RemoteExec object, and callers poll boolean
 * flags to follow each job. RemoteExec is assigned only in GetExchangeServers, so that call has to
 * come before GetMailBoxes, StartBackup or StartRestore. Each Start method turns the item path
 * into a mailbox alias and an optional include folder with getMailboxName, then recreates the
 * ExchTemp network share. It then runs RunBackup or RunRestore on a background thread, which
 * submits one request, keeps its GUID in RequestID and starts a timer. The timer handler polls
 * that request's status, sets the flags and removes a finished request. Every message is kept in
 * memory and also written to the backup or restore log, chosen by bRestore.
 */
namespace RBExch2010
{
    using System;
    using System.Collections.Generic;
    using System.Management;
    using System.Threading;
    using System.Timers;
    using Exchange.Mailbox.Backup;
    using Microsoft.VisualBasic;
    using Microsoft.Win32;

    /// <summary>
    /// Up to three threads touch the same fields: the caller sets properties and reads the status
    /// flags, the worker thread writes them when it submits a request, and the timer callback
    /// writes them while polling.
    /// </summary>
    public class session
    {
        /// <summary>
        /// These values equal the literals AddDebugMessage passes as the third argument of
        /// clsLog.WriteLog: 1 when not restoring and 2 when restoring.
        /// </summary>
        private const int SESSION_LOG = 0;
        private const int BACKUP_LOG = 1;
        private const int RESTORE_LOG = 2;
        /// <summary>
        /// Used as the Exchange server for RemoteExec, as the host the ExchTemp share is created
        /// on, and as the host part of the UNC path in TempPathShare.
        /// </summary>
        private string ServerName;
        private string Username;
        private string Password;
        /// <summary>
        /// UNC path of the form \\ServerName\ExchTemp, rebuilt by every CheckTempShare call;
        /// RunBackup and RunRestore build their file paths on it.
        /// </summary>
        private string TempPathShare;
        /// <summary>
        /// Local folder on the server that gets shared as ExchTemp; when empty, CheckTempShare
        /// fills it from DBModule.GetTempPath().
        /// </summary>
        private string ExchTempPath;
        private bool bIsProcessing;
        /// <summary>
        /// Set true by GetMailBoxes() before the fetch and false when the fetch throws; the Start
        /// methods reload the mailbox list only while it is false.
        /// </summary>
        private bool bMailboxesAvailable;
        /// <summary>
        /// Set true by StartBackup; cleared by a failure path or by OnStatusCheck once the request
        /// finishes.
        /// </summary>
        private bool bBackupInProgress;
        private bool bBackupHasErrors;
        /// <summary>
        /// Written only by OnStatusCheck, on completion or failure of the polled request.
        /// </summary>
        private bool bBackupSuccessful;
        private bool bRestoreInProgress;
        private bool bRestoreHasErrors;
        private bool bRestoreSucessful;
        /// <summary>
        /// Selects the restore log instead of the backup log in AddDebugMessage.
        /// </summary>
        private bool bRestore;
        /// <summary>
        /// GUID of the request most recently submitted by RunBackup or RunRestore; both status
        /// handlers compare against it, so backup and restore share it.
        /// </summary>
        private Guid RequestID;
        private Thread BackupThread;
        private Thread RestoreThread;
        private RemoteExec m_RExec;
        /// <summary>
        /// Mailbox list used to map a display Name to the Alias that the RemoteExec request calls
        /// take.
        /// </summary>
        private IList<Mailbox> ExchMailBoxes;
        private List<DebugMessage> m_DebugMsg = new List<DebugMessage>();
        private int intLogLevel;
        /// <summary>
        /// Raw folder names to exclude; strExcludeList holds the same names quoted and comma-joined
        /// for the exclude-filter calls.
        /// </summary>
        private string[] ExcludeFolderList;
        private string strExcludeList;
        private string strBackupLog;
        private string strSessionLog;
        private string strSessionError = "";
        private string strVersion;
        private string strRestoreLog;
        /// <summary>
        /// True when the item names a whole mailbox, false when a folder was picked; set by
        /// getMailboxName on the caller thread and read by the worker thread.
        /// </summary>
        private bool bMailboxLevel;
        /// <summary>
        /// Second path segment of the item, for example Inbox in Box1\Inbox, or empty for a whole
        /// mailbox.
        /// </summary>
        private string IncludeFolder;
        private bool bExcludeListAvailable;
        private bool bShareAvailable;
        /// <summary>
        /// Passed to DBModule.CheckBackupType together with the backup key to choose a full or an
        /// incremental run.
        /// </summary>
        private long lngSetID;
        /// <summary>
        /// A new timer is created for each submitted request: a 1-second interval for backup and a
        /// 3-second interval for restore.
        /// </summary>
        private System.Timers.Timer StatusCheckTimer;
        private AD_ShareUtil shareutil = new AD_ShareUtil();

        /// <summary>
        /// Loads the exclude list from the registry so it is ready before any backup; the
        /// ExcludeList setter can replace it later.
        /// </summary>
        public session()
        {
            this.LoadExcludeList();
        }

        /// <summary>
        /// Reads the ExcludeItems value, a colon-separated list such as Junk:Drafts, and stores
        /// both the split array and the quoted string built by GetExcludeString. If neither
        /// registry key exists, GetValue is called on null and throws, so the catch logs it and
        /// leaves the flag false.
        /// </summary>
        private void LoadExcludeList()
        {
            try
            {
                string registryValue;
                RegistryKey ptrRegKey = null;

                // The key is opened with write access; the second path is the 32-bit registry view
                // on 64-bit Windows.
                ptrRegKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server", true);
                if (ptrRegKey == null)
                {
                    ptrRegKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Wow6432Node\FennoVik, Inc.\Remote Backup\Plugins\Exchange Server\", true);
                }
               
                // Convert.ToString turns a missing value (null) into an empty string, which skips
                // the split and leaves the exclude list off.
                registryValue = Convert.ToString(ptrRegKey.GetValue("ExcludeItems"));
                if (registryValue != "")
                {
                    // Split with text compare on ":" and no limit, so an empty segment between two
                    // colons becomes an empty name.
                    ExcludeFolderList = Strings.Split(registryValue, ":", -1, CompareMethod.Text);
                    strExcludeList = this.GetExcludeString(ExcludeFolderList);
                    if (strExcludeList != "")
                    {
                        // Exclusion is switched on only when the joined string is not empty.
                        bExcludeListAvailable = true;
                    }
                }
            }
            catch (Exception ex)
            {
                this.AddDebugMessage(TraceType.ERROR, "Error in LoadExcludeList, " + ex.Message);
                bExcludeListAvailable = false;
            }
        }
        
        /// <summary>
        /// Wraps each name in double quotes and joins the names with commas. For example, Junk and
        /// Sent Items become "Junk","Sent Items", and an empty array gives an empty string.
        /// </summary>
        private string GetExcludeString(string[] listitems)
        {
            string query = "";
            try
            {
                string tempString;
                tempString = "";
                foreach (string item in listitems)
                {
                    tempString = tempString + ",\"" + item + "\"";
                }
                // The loop adds a comma before every item, so trimming the leading comma leaves
                // commas only between items.
                query = tempString.TrimStart(',');
                return query;
            }
            catch
            {
                return query;
            }
        }

        /// <summary>
        /// Creates a new RemoteExec with the current server name and credentials on every call,
        /// replacing any earlier one. It returns the first server reported, null when there are
        /// none, or an empty string on error.
        /// </summary>
        public string GetExchangeServers()
        {
            string query;
            try
            {
                query = null;
                m_RExec = new RemoteExec(this.ServerName, this.Username, this.Password);
                this.AddDebugMessage(TraceType.DEBUG, "Getting Exchange Server");
                // Only the first element is taken; the loop returns on its first pass.
                foreach (string item in m_RExec.GetExchangeServers())
                {
                    query = item;
                    return query;

                }
                return query;
            }
            catch (Exception exception)
            {
                this.AddDebugMessage(TraceType.ERROR, exception.Message);
                return "";
            }
        }
        
        /// <summary>
        /// Makes sure the ExchTemp share points at ExchTempPath on ServerName and returns whether
        /// creating it succeeded. Both Start methods call it before submitting, and a false result
        /// ends the run with a share error.
        /// </summary>
        public bool CheckTempShare()
        {
            string getTemp;
            try
            {
                getTemp = "";
                // A preset ExchTempPath wins; otherwise the temp path from DBModule is used and
                // stored back, so later calls reuse it.
                getTemp = string.IsNullOrEmpty(ExchTempPath) ? DBModule.GetTempPath() : ExchTempPath;
                // Any existing ExchTemp share is removed first so the new one can take the same
                // name.
                DeleteShare("ExchTemp");
                ExchTempPath = getTemp;
                // The share is created on the folder path without its trailing backslash, for
                // example C:\Temp rather than C:\Temp\.
                bShareAvailable = shareutil.CreateNetworkShare(this.ServerName, session.UnAppendBS(ExchTempPath), "ExchTemp", "Exchange Temp");
                // The UNC path is set even when creation failed; callers must check the return
                // value.
                TempPathShare = "\\\\" + this.ServerName + "\\ExchTemp";
                if (!bShareAvailable)
                {
                    this.AddDebugMessage(TraceType.ERROR, "Exchange Temp Share path not available");
                }
                return bShareAvailable;
            }
            catch (Exception)
            {
                getTemp = "";
                getTemp = string.IsNullOrEmpty(ExchTempPath) ? DBModule.GetTempPath() : ExchTempPath;
                this.ExchTempPath = getTemp;
                bShareAvailable = shareutil.CreateNetworkShare(ServerName, session.UnAppendBS(ExchTempPath), "ExchTemp", "Exchange Temp");
                TempPathShare = "\\\\" + this.ServerName + "\\ExchTemp";
                if (!bShareAvailable)
                {
                    this.AddDebugMessage(TraceType.ERROR, "Exchange Temp Share path not available..");
                }
                return bShareAvailable;
            }
        }

        /// <summary>
        /// Binds to the Win32_Share instance with the given name under root\cimv2, calls its delete
        /// method and returns the ReturnValue, which WMI reports as uint and which is converted to
        /// int here.
        /// </summary>
        public static int DeleteShare(string shareName)
        {
            using (ManagementObject share =
                new ManagementObject("root\\cimv2",
                 "Win32_Share.Name='" + shareName + "'", null))
            {
                ManagementBaseObject outParams = share.InvokeMethod("delete", null, null);
                return (int)(uint)outParams.Properties["ReturnValue"].Value;
            }
        }
        
        /// <summary>
        /// Answers a browse request in one of three modes and reloads ExchMailBoxes first every
        /// time. MailBoxes with an empty path lists mailbox names, a path without a slash lists
        /// that mailbox's folders, and the remaining cases get the one-element placeholder. On an
        /// exception it logs, resets bIsProcessing and returns null.
        /// </summary>
        public string[] GetMailBoxes(string strObj, string strExchPath)
        {
            string[] str;
            int count;
            int count2;
            string trueMailboxname;
            IList<MailboxFolder> folderCollection;
            try
            {
                str = null;
                string[] strArray2 = new string[1];
                strArray2[0] = "No Objects Found";

                ExchMailBoxes = this.GetMailBoxes();

                if (strObj == "MailBoxes" && ((strExchPath == null) || (strExchPath == "")))
                {
                    count = 0;
                    this.AddDebugMessage(TraceType.DEBUG, "Getting Exchange mailboxes");
                    this.bIsProcessing = true;
                    // The array is sized for every mailbox, then shrunk to the names kept. For
                    // example, 5 mailboxes with one discovery mailbox give 4 names after
                    // Array.Resize.
                    str = new string[ExchMailBoxes.Count];
                    foreach (Mailbox mailbox in ExchMailBoxes)
                    {
                        if (!mailbox.Name.Contains("DiscoverySearchMailbox"))
                        {
                            str[count] = mailbox.Name;
                            count++;
                        }
                    }
                    Array.Resize(ref str, count);
                    this.bIsProcessing = false;
                }
                else if ((strObj == null) && (strExchPath == null))
                {
                    return strArray2;
                }
                else if ((strExchPath != "") && !(strExchPath.Contains("/")))
                {
                    
                    count2 = 0;
                    trueMailboxname = null;
                    this.AddDebugMessage(TraceType.DEBUG, "Getting Exchange Folders for " + strExchPath);
                    bIsProcessing = true;
                    foreach (Mailbox mailbox3 in ExchMailBoxes)
                    {
                        if (mailbox3.Name ==strExchPath)
                        {
                            trueMailboxname = mailbox3.Alias;
                            break;
                        }
                    }
                    // When no mailbox Name matches exactly, str stays null and the method returns
                    // null.
                    if (trueMailboxname != null)
                    {
                        folderCollection = m_RExec.GetMailBoxFolders(trueMailboxname);
                        str = new string[folderCollection.Count];
                        foreach (MailboxFolder folder in folderCollection)
                        {
                            str[count2] = folder.Name;
                            count2++;
                        }
                    }
                }
                else
                {
                    return strArray2;
                }
            }
            catch (Exception exception)
            {
                this.AddDebugMessage(TraceType.ERROR, exception.Message);
                this.bIsProcessing = false;
                return null;
            }
            return str;
        }

        /// <summary>
        /// Submits a backup without waiting for it: it resets the error state, refreshes mailboxes
        /// if needed, recreates the share, resolves the item, and chooses a full or incremental
        /// run. The run itself happens on a background thread. Callers then poll isBackupRunning,
        /// isBackupSuccess, hasBackupErrors and sessionerror.
        /// </summary>
        public void StartBackup(string Item, string BackupFilename)
        {
            bool blnGood;
            bool bFullBackup;
            string sMailboxname;

            try
            {
                this.AddDebugMessage(TraceType.DEBUG, "Starting backup of Mailbox Item: " + Item);
                this.AddDebugMessage(TraceType.DEBUG, "BackupFilename: " + BackupFilename);                
                bBackupHasErrors = false;
                bBackupInProgress = true;
                strSessionError = "";
                if (!bMailboxesAvailable)
                {
                    // After a fresh mailbox load, old requests with status Completed are also
                    // removed from the server.
                    this.ExchMailBoxes = this.GetMailBoxes();
                    this.ClearAllBackupRequests();
                }
                blnGood = CheckTempShare();
                // getMailboxName also sets bMailboxLevel and IncludeFolder, which the backup key
                // below and RunBackup depend on.
                sMailboxname = getMailboxName(Item);
                if (blnGood)
                {
                    if (this.bMailboxLevel)
                    {
                        bFullBackup = DBModule.CheckBackupType(session.AppendBS(BackupFilename) + sMailboxname, lngSetID);
                    }
                    else
                    {
                        bFullBackup = DBModule.CheckBackupType(session.AppendBS(BackupFilename) + this.IncludeFolder, lngSetID);
                    }
                    // DBModule.LastBackupTime is read inside the lambda, so its value is taken
                    // when the worker thread runs, not when the thread is created.
                    this.BackupThread = new Thread(() => RunBackup(sMailboxname, Item, bFullBackup, DBModule.LastBackupTime));
                    // As a background thread it does not keep the process alive when the host
                    // exits.
                    BackupThread.IsBackground = true;
                    this.BackupThread.Start();
                }
                else
                {
                    bBackupInProgress = false;
                    strSessionError = "Error in creating Exchange Temporary share";
                    bBackupHasErrors = true;
                }                
            }
            catch (Exception exception)
            {
                this.AddDebugMessage(TraceType.ERROR, exception.Message);
                this.strSessionError= exception.Message;
                bBackupHasErrors = true;
                bBackupInProgress = false;
            }
        }
        
        /// <summary>
        /// Submits a restore of the files under FilePath into the mailbox named by Item, without
        /// waiting. The restore flags and sessionerror are reset first, and progress is then
        /// reported through isRestoreRunning, isRestoreSucessful and hasRestoreErrors.
        /// </summary>
        public void StartRestore(string Item, string FilePath, string filename)
        {
            string sMailboxName;
            bool blnGood;
            
            this.strSessionError = "";
            this.bRestoreSucessful = false;
            this.bRestoreHasErrors = false;

            try
            {
                bRestoreInProgress = true;
                if (!bMailboxesAvailable)
                {
                    ExchMailBoxes = GetMailBoxes();
                }
                // The item is resolved before the share is checked, so bMailboxLevel and
                // IncludeFolder are already set when the thread starts.
                sMailboxName = getMailboxName(Item);
                blnGood = CheckTempShare();
                if(blnGood)
                {
                    RestoreThread = new Thread(()=>RunRestore(sMailboxName,FilePath,filename));
                    RestoreThread.IsBackground = true;
                    RestoreThread.Start();
                }
                else
                {
                    bRestoreInProgress =false;
                    bRestoreHasErrors = true;
                    this.strSessionError = "Error in creating Exchange Temporary share";
                }
            }
            catch (Exception ex)
            {
                bRestoreInProgress = false;
                bRestoreSucessful = false;
                bRestoreHasErrors =true;
                AddDebugMessage(TraceType.ERROR, "Error in StartRestore(), " + ex.Message);
                this.strSessionError = ex.Message;
            }
        }
               
        /// <summary>
        /// Turns the local Filepath under ExchTempPath into a path on the ExchTemp share, then
        /// submits an import request for the named file and starts polling. PowerShell-state errors
        /// are retried, and any other failure sets the restore error flags and sessionerror.
        /// </summary>
        private void RunRestore(string sItem,string Filepath,string exchFilename)
        {
            int iCount = 0;
            try
            {
                IList<MailboxRequest> lstRestoreRequest;
                string backupfilepath;
                string strCMD = string.Empty;

                // Strips the ExchTempPath prefix and appends the rest to the share path. With
                // ExchTempPath C:\Temp and Filepath C:\Temp\Restore\Box1 (20 characters), the
                // prefix C:\Temp\ is 8 characters, so Mid starts at 9 and gives Restore\Box1. The
                // length one past the remaining 12 characters is clipped because Mid stops at the
                // end of the string.
                string tempPathShareFile = this.TempPathShare + @"\" + Strings.Mid(Filepath, Strings.Len(session.AppendBS(this.ExchTempPath)) + 1, Strings.Len(Filepath) - Strings.Len(session.AppendBS(this.ExchTempPath)) + 1);
                // The share path is checked from the machine running this code, so the share must
                // be reachable from here.
                if(System.IO.Directory.Exists(tempPathShareFile))
                {                    
                    if (this.bMailboxLevel)
                    {
                        // The path is wrapped in double quotes so spaces survive on the command
                        // that is built.
                        backupfilepath = "\"" + tempPathShareFile + @"\" + exchFilename + "\"";
                    }
                    else
                    {
                        backupfilepath = "\"" + tempPathShareFile + @"\" + exchFilename+ "\"";
                    }
                    this.AddDebugMessage(TraceType.VERBOSE, "Backup FilePath: " + backupfilepath);
                    // Leaves the loop on success, on an empty result, on any other error, or after
                    // three retries. That allows at most four attempts, with 2 seconds between
                    // them.
                    while (true)
                    {
                        try
                        {
                            if (this.bMailboxLevel)
                            {
                                this.AddDebugMessage(TraceType.DEBUG, "Starting restore of Mailbox Item: " + sItem);
                                lstRestoreRequest = this.m_RExec.CreateImportBackupRequest(sItem, backupfilepath, ref strCMD);
                            }
                            else
                            {
                                this.AddDebugMessage(TraceType.DEBUG, "Starting restore of Mailbox Item: " + sItem + @"\" + IncludeFolder);
                                lstRestoreRequest = m_RExec.CreateImportBackupRequest(sItem, backupfilepath, ref strCMD);
                            }

                            // Only the first returned request is tracked; its GUID replaces
                            // RequestID, which the restore poller matches.
                            if (lstRestoreRequest.Count > 0)
                            {
                                this.RequestID = lstRestoreRequest[0].RequestGuid;
                                this.StatusCheckTimer = new System.Timers.Timer(3000);
                                this.StatusCheckTimer.Elapsed += new System.Timers.ElapsedEventHandler(this.OnRestoreStatusCheck);
                                this.StatusCheckTimer.Start();
                                this.AddDebugMessage(TraceType.VERBOSE, "RequestID: " + this.RequestID);
                            }
                            else
                            {
                                bRestoreHasErrors = true;
                                bRestoreInProgress = false;
                                this.strSessionError = "Restore could not start for Mailbox: " + sItem;
                                this.AddDebugMessage(TraceType.VERBOSE, "CommandExecuted: " + strCMD);
                            }
                            break;
                        }
                        catch (Exception exException1)
                        {
                            // Only this PowerShell-state message is retried; any other exception
                            // ends the restore right away.
                            if (exException1.Message.StartsWith("The state of the current PowerShell instance is not valid for this operation"))
                            {
                                if (iCount < 3)
                                {
                                    iCount += 1;
                                    System.Threading.Thread.Sleep(2000);
                                    this.AddDebugMessage(TraceType.VERBOSE, "Retrying...restore attempt: " + iCount.ToString());
                                    continue;
                                }
                                this.AddDebugMessage(TraceType.ERROR, "Error in RunRestore(), Message: " + exException1.Message);
                                bRestoreHasErrors = true;
                                bRestoreInProgress = false;
                                this.strSessionError = exException1.Message;
                            }
                            else
                            {
                                AddDebugMessage(TraceType.ERROR, "Error in RunRestore(), Message: " + exException1.Message);
                                strSessionError = exException1.Message;
                                bRestoreHasErrors = true;
                                bRestoreInProgress = false;
                            }
                            break;
                        }
                    }
                }
                else
                {
                    this.AddDebugMessage(TraceType.ERROR, "Temp file location not available. Path: " + tempPathShareFile);
                    this.strSessionError = "Temp file location not available. Path: " + tempPathShareFile;
                    bRestoreHasErrors = true;
                    bRestoreInProgress = false;
                }
            }
            catch (Exception exception1)
            {
                this.AddDebugMessage(TraceType.ERROR, "Error in RunRestore(), Message: " + exception1.Message);
                this.strSessionError = exception1.Message;
                bRestoreHasErrors = true;
                bRestoreInProgress = false;
            }
        }
        
        /// <summary>
        /// Builds the output path under the share, submits one of six requests (full or
        /// incremental, each for a whole mailbox, a mailbox with excludes, or one included folder),
        /// then starts polling every second. Any exception sets the backup error flags and
        /// sessionerror.
        /// </summary>
        private void RunBackup(string Mailboxname,string Item, bool Full, DateTime LastTime)
        {
            try
            {
                string backupFilePath;
                string strCMD = string.Empty;
                IList<MailboxRequest> lstBackupRequest;
                // Item is used as written, so an item such as Box1\Inbox makes nested folders,
                // which CreateDirectory creates in one call.
                string MailboxBackupPath = this.TempPathShare + @"\MailBoxes\" + Item;
                if (!System.IO.Directory.Exists(MailboxBackupPath))
                {
                    System.IO.Directory.CreateDirectory(MailboxBackupPath);
                }
                if (this.bMailboxLevel)
                {
                    // File name is the alias, or the include folder, followed by the #-delimited
                    // timestamp and .rbexag, all inside double quotes.
                    backupFilePath = "\"" + MailboxBackupPath + @"\" + Mailboxname + GetDateTimeString() +".rbexag" + "\"";
                }
                else
                {
                    backupFilePath = "\"" + MailboxBackupPath + @"\" + this.IncludeFolder + GetDateTimeString() + ".rbexag" + "\"";                    
                }
                this.AddDebugMessage(TraceType.VERBOSE, "Backup Path: " + backupFilePath);
                // Full comes from DBModule.CheckBackupType in StartBackup.
                if (Full)
                {
                    if (this.bMailboxLevel)
                    {
                        if (!this.bExcludeListAvailable)
                        {
                            this.AddDebugMessage(TraceType.DEBUG, "Starting backup of Mailbox Item: " + Item + ". BType: Full");
                            lstBackupRequest = this.m_RExec.CreateFullBackupRequest(Mailboxname, backupFilePath, ref strCMD);
                            this.AddDebugMessage(TraceType.VERBOSE, "Command: " + strCMD);
                        }
                        else
                        {
                            this.AddDebugMessage(TraceType.DEBUG, "Starting backup of Mailbox Item: " + Item + ". BType: Full with Exclude Filter");
                            lstBackupRequest = m_RExec.CreateFullBackupRequestWithExcludeFilter(Mailboxname, strExcludeList, backupFilePath, ref strCMD);
                            AddDebugMessage(TraceType.VERBOSE, "Command: " + strCMD);
                        }
                    }
                    else
                    {
                        this.AddDebugMessage(TraceType.DEBUG, "Starting backup of Mailbox\\Folder Item: " + Item + ". BType: Full with Include Filter");
                        // The include folder name is quoted before being passed as the filter.
                        lstBackupRequest = m_RExec.CreateFullBackupRequestWithIncludeFilter(Mailboxname, "\"" + this.IncludeFolder + "\"", backupFilePath, ref strCMD);
                        AddDebugMessage(TraceType.VERBOSE, "Command: " + strCMD);
                    }
                }
                else
                {
                    if (this.bMailboxLevel)
                    {
                        if (!this.bExcludeListAvailable)
                        {
                            this.AddDebugMessage(TraceType.DEBUG, "Starting backup of Mailbox Item: " + Item + ". BType: Incremental(email/items after " + LastTime.ToString() + ")");
                            // Incremental runs cover items from LastTime up to one day past now.
                            lstBackupRequest = m_RExec.CreateIncrementalBackupRequest(Mailboxname, backupFilePath, LastTime, DateTime.Now.AddDays(1), ref strCMD);
                            AddDebugMessage(TraceType.VERBOSE, "Command: " + strCMD);
                        }
                        else
                        {
                            this.AddDebugMessage(TraceType.DEBUG, "Starting backup of Mailbox Item: " + Item + ". BType: Incremental(email/items after " + LastTime.ToString() + ",with Exclude Filter)");
                            lstBackupRequest = m_RExec.CreateIncrementalBackupRequestWithExcludeFilter(Mailboxname, strExcludeList, backupFilePath, LastTime, DateTime.Now.AddDays(1), ref strCMD);
                            AddDebugMessage(TraceType.VERBOSE, "Command: " + strCMD);
                        }
                    }
                    else
                    {
                        this.AddDebugMessage(TraceType.DEBUG, "Starting backup of Mailbox\\Folder Item: " + Item + ". BType: Incremental(email/items after " + LastTime.ToString() + ",with Include Filter)");
                        lstBackupRequest = m_RExec.CreateIncrementalBackupRequestIncludeWithFilter(Mailboxname, "\"" + this.IncludeFolder + "\"", backupFilePath, LastTime, DateTime.Now.AddDays(1), ref strCMD);
                        AddDebugMessage(TraceType.VERBOSE, "Command: " + strCMD);
                    }
                }
                // As in restore, only the first request's GUID is kept, and it replaces RequestID.
                if (lstBackupRequest.Count > 0)
                {
                    RequestID = lstBackupRequest[0].RequestGuid;
                    StatusCheckTimer = new System.Timers.Timer(1000);
                    this.StatusCheckTimer.Elapsed += new System.Timers.ElapsedEventHandler(this.OnStatusCheck);
                    this.StatusCheckTimer.Start();
                    AddDebugMessage(TraceType.VERBOSE, "RequestID: " + this.RequestID);
                }
                else
                {
                    this.strSessionError = "Backup could not start for Mailbox: " + Mailboxname;
                    bBackupHasErrors = true;
                    bBackupInProgress = false;
                    AddDebugMessage(TraceType.VERBOSE, "CommandExecuted: " + strCMD);
                }
            }
            catch (Exception exception1)
            {
                AddDebugMessage(TraceType.ERROR, exception1.Message);
                this.strSessionError = exception1.Message;
                bBackupHasErrors = true;
                bBackupInProgress = false;
            }
        }
        
        /// <summary>
        /// Builds #month day year hour minute second#, with each part written without zero padding,
        /// so the length varies; for example, month 1 and day 12 together give 112.
        /// </summary>
        private string GetDateTimeString()
        {
            string sTimeString;
            System.DateTime dtNow = System.DateTime.Now;
            sTimeString = "#" + dtNow.Month.ToString() + dtNow.Day.ToString() + dtNow.Year.ToString()
                + dtNow.Hour.ToString() + dtNow.Minute.ToString() + dtNow.Second.ToString() + "#";
            return sTimeString;
        }

        /// <summary>
        /// Timer callback, run every 3 seconds on a thread-pool thread. It looks for the request
        /// whose GUID equals RequestID and sets the restore flags from its status string. When the
        /// request is missing or has another status, nothing changes and polling goes on.
        /// </summary>
        private void OnRestoreStatusCheck(object source, ElapsedEventArgs e)
        {
            try
            {
               foreach (MailboxRequest GetAllRestoreRequest in m_RExec.GetAllRestoreRequest())
               {
                    if (GetAllRestoreRequest.RequestGuid == this.RequestID)
                    {
                        if ((GetAllRestoreRequest.Status == "InProgress") || (GetAllRestoreRequest.Status == "Queued"))
                        {
                            bRestoreInProgress = true;
                            this.AddDebugMessage(TraceType.VERBOSE, "Mailbox Restore is in progress");
                        }
                        else if ((GetAllRestoreRequest.Status == "Completed") || (GetAllRestoreRequest.Status == "CompletedWithWarning"))
                        {
                            bRestoreInProgress = false;
                            bRestoreSucessful = true;
                            this.StatusCheckTimer.Enabled = false;
                            this.AddDebugMessage(TraceType.DEBUG, "Mailbox Restore Completed");
                            this.RemoveRestoreRequest(this.RequestID);
                        }
                        else if ((GetAllRestoreRequest.Status == "Failed") || (GetAllRestoreRequest.Status == "Suspended") || (GetAllRestoreRequest.Status == "AutoSuspended"))
                        {
                            bRestoreInProgress = false;
                            bRestoreSucessful = false;
                            this.bRestoreHasErrors =true;
                            this.StatusCheckTimer.Enabled = false;
                            this.AddDebugMessage(TraceType.DEBUG, "Mailbox Restore Failed");
                            this.RemoveRestoreRequest(this.RequestID);
                        }
                        break;
                    }
                }
            }
            catch (Exception exception1)
            {
                this.AddDebugMessage(TraceType.ERROR, "Error in Restore Status Check: " + exception1.Message);
            }
        }

        /// <summary>
        /// Backup counterpart of OnRestoreStatusCheck, polling every second. On failure it also
        /// sets sessionerror to a fixed text.
        /// </summary>
        private void OnStatusCheck(object source, ElapsedEventArgs e)
        {
            try
            {
                foreach (MailboxRequest GetAllBackupRequest in m_RExec.GetAllBackupRequest())
                {
                    if (GetAllBackupRequest.RequestGuid == this.RequestID)
                    {
                        if ((GetAllBackupRequest.Status == "InProgress") || (GetAllBackupRequest.Status == "Queued"))
                        {
                            this.bBackupInProgress = true;
                            this.AddDebugMessage(TraceType.VERBOSE, "Mailbox Backup is in progress");
                        }
                        else if ((GetAllBackupRequest.Status == "Completed") || (GetAllBackupRequest.Status == "CompletedWithWarning"))
                        {
                            this.bBackupInProgress = false;
                            this.bBackupSuccessful = true;
                            this.StatusCheckTimer.Enabled = false;
                            this.AddDebugMessage(TraceType.DEBUG, "Mailbox Backup Completed");
                            this.RemoveBackupRequest(this.RequestID);
                        }
                        else if ((GetAllBackupRequest.Status == "Failed") || (GetAllBackupRequest.Status == "Suspended") || (GetAllBackupRequest.Status == "AutoSuspended"))
                        {
                            this.strSessionError = "Mailbox Backup Failed";
                            this.bBackupHasErrors = true;
                            this.bBackupInProgress = false;
                            this.bBackupSuccessful = false;
                            this.StatusCheckTimer.Enabled = false;
                            this.AddDebugMessage(TraceType.DEBUG, "Mailbox Backup Failed");
                            this.RemoveBackupRequest(this.RequestID);
                        }
                        break;
                    }
                }
            }
            catch (Exception exception1)
            {
                if (!exception1.Message.StartsWith("The state of the current PowerShell instance is not valid for this operation"))
                {
                      this.AddDebugMessage(TraceType.ERROR, "Error in Backup Status Check: " + exception1.Message);
                }
            }
        }
        
        /// <summary>
        /// Removes only requests whose status is exactly Completed; CompletedWithWarning and failed
        /// requests are left in place.
        /// </summary>
        private void ClearAllBackupRequests()
        {
            try
            {
                foreach (MailboxRequest GetAllBackupRequest in m_RExec.GetAllBackupRequest())
                {
                    if (GetAllBackupRequest.Status == "Completed")
                    {
                        this.RemoveBackupRequest(GetAllBackupRequest.RequestGuid);
                    }
                }
            }
            catch (Exception exception1)
            {
                this.AddDebugMessage(TraceType.ERROR, "Error in ClearAllBackupRequests: " + exception1.Message);
            }
        }
        
        /// <summary>
        /// Passes the GUID as text to RemoteExec; errors are logged, not rethrown, so the caller's
        /// status update still stands.
        /// </summary>
        private void RemoveBackupRequest(Guid sGuid)
        {
            try
            {
                this.m_RExec.RemoveAllBackupRequest(sGuid.ToString());
            }
            catch (Exception exception)
            {
                this.AddDebugMessage(TraceType.ERROR, "Error in RemoveBackupRequest: " + exception.Message);
            }
        }
        
        private void RemoveRestoreRequest(Guid sGuid)
        {
            try
            {
                this.m_RExec.RemoveAllImportRequest(sGuid.ToString());
            }
            catch (Exception exception)
            {
                this.AddDebugMessage(TraceType.ERROR, "Error in RemoveRestoreRequest: " + exception.Message);
            }
        }

        /// <summary>
        /// Setting this changes which request the status handlers look for.
        /// </summary>
        public Guid RequestGUID
        {
            get
            {
                return this.RequestID;
            }
            set
            {
                this.RequestID = value;
            }
        }

        /// <summary>
        /// Splits an item path into a mailbox display name and an optional folder, then returns
        /// that mailbox's Alias. It accepts a path under ExchTempPath\Mailboxes, Exchange
        /// Server\MailBoxes\..., Mailbox\Folder, or a bare name. A non-empty second segment becomes
        /// IncludeFolder and clears bMailboxLevel. It returns an empty string when no Name matches
        /// or on any exception.
        /// </summary>
        private string getMailboxName(string item)
        {
            string sMailboxName;
            string strExchtPath;
            string[] strPathitems;
            string trueMailboxname;
            try
            {
                sMailboxName = "";
                trueMailboxname = "";
                // IncludeFolder is cleared first so an earlier folder does not carry into a
                // whole-mailbox run.
                IncludeFolder = "";
                if (item.Contains(ExchTempPath))
                {
                    // Removes ExchTempPath with a trailing backslash plus Mailboxes\ from the
                    // front, so the remaining text starts with the mailbox name.
                    strExchtPath = Strings.Mid(item, Strings.Len(session.AppendBS(ExchTempPath) + "Mailboxes\\") + 1, Strings.Len(item) - Strings.Len(session.AppendBS(ExchTempPath) + "Mailboxes\\") + 1);
                    if (Strings.InStr(strExchtPath, @"\", CompareMethod.Text) > 0)
                    {
                        strPathitems = Strings.Split(strExchtPath, @"\", -1, CompareMethod.Text);
                        sMailboxName = strPathitems[0];
                        if (strPathitems[1] != "")
                        {
                            IncludeFolder = strPathitems[1];
                            this.AddDebugMessage(TraceType.VERBOSE, "Include Folder: " + IncludeFolder);
                            this.bMailboxLevel = false;
                        }
                        else
                        {
                            bMailboxLevel = true;
                        }
                    }
                    else
                    {
                        sMailboxName = strExchtPath;
                        bMailboxLevel = true;
                    }

                }
                else if (item.StartsWith(@"Exchange Server\"))
                {
                    // The prefix Exchange Server\MailBoxes\ is 26 characters, so Box1\Inbox from
                    // Exchange Server\MailBoxes\Box1\Inbox starts at position 27 and splits into
                    // Box1 and Inbox.
                    strExchtPath = Strings.Mid(item, Strings.Len(@"Exchange Server\MailBoxes\") + 1, Strings.Len(item) - Strings.Len(@"Exchange Server\MailBoxes\") + 1);
                    if (Strings.InStr(strExchtPath, @"\", CompareMethod.Text) > 0)
                    {
                        strPathitems = Strings.Split(strExchtPath, @"\", -1, CompareMethod.Text);
                        sMailboxName = strPathitems[0];
                        // Only the second segment is used; deeper segments are ignored, and a
                        // trailing backslash (Box1\) means the whole mailbox.
                        if (strPathitems[1] != "")
                        {
                            IncludeFolder = strPathitems[1];
                            this.AddDebugMessage(TraceType.VERBOSE, "Include Folder: " + IncludeFolder);
                            bMailboxLevel = false;
                        }
                        else
                        {
                            bMailboxLevel = true;
                        }                        
                    }
                    else
                    {
                        sMailboxName = strExchtPath;
                        bMailboxLevel = true;
                    }

                }
                else if (item.Contains(@"\"))
                {
                    strPathitems = Strings.Split(item, @"\", -1, CompareMethod.Text);
                    sMailboxName = strPathitems[0];
                    if (strPathitems[1] != "")
                    {
                        IncludeFolder = strPathitems[1];
                        AddDebugMessage(TraceType.VERBOSE, "Include Folder: " +IncludeFolder);
                        bMailboxLevel = false;
                    }
                    else
                    {
                        bMailboxLevel = true;
                    }                        
                    
                }
                else
                {
                    sMailboxName = item;
                    bMailboxLevel = true;
                }

                if (sMailboxName != "")
                {
                    // Exact, case-sensitive comparison with Name; the first match supplies the
                    // Alias.
                    foreach (Mailbox microsoftMailbox in ExchMailBoxes)
                    {
                        if (microsoftMailbox.Name == sMailboxName)
                        {
                            trueMailboxname = microsoftMailbox.Alias;
                            break;
                        }
                    }
                }
                AddDebugMessage(TraceType.VERBOSE, "Mailboxname:" + trueMailboxname);
                
                return trueMailboxname;
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Callers can clear this between runs; StartBackup also resets it.
        /// </summary>
        public bool hasBackupErrors
        {
            get
            {
                return this.bBackupHasErrors;
            }
            set
            {
                bBackupHasErrors = value;
            }
        }
        
        public bool hasRestoreErrors
        {
            get
            {
                return this.bRestoreHasErrors;
            }
            set
            {
                bRestoreHasErrors = value;
            }
        }
        
        /// <summary>
        /// Last error text; each Start method resets it to an empty string.
        /// </summary>
        public string sessionerror()
        {
            return this.strSessionError;
        }
        
        /// <summary>
        /// Sets the availability flag before the call, so it stays true only if the fetch does not
        /// throw. On failure it returns null, and the callers then read that list.
        /// </summary>
        public IList<Mailbox> GetMailBoxes()
        {
            try
            {
                bMailboxesAvailable = true;
                return this.m_RExec.GetMailboxes(this.ServerName);
            }
            catch (Exception exception)
            {
                this.AddDebugMessage(TraceType.ERROR, exception.Message);
                bMailboxesAvailable = false;
                return null;
            }
        }

        public bool isBackupRunning()
        {
            return this.bBackupInProgress;
        }

        public bool isBackupSuccess()
        {
            return bBackupSuccessful;
        }
        
        public bool isRestoreRunning()
        {
            return this.bRestoreInProgress;
        }

        /// <summary>
        /// Set only by OnRestoreStatusCheck on completion, and reset by StartRestore.
        /// </summary>
        public bool isRestoreSucessful()
        {
            return this.bRestoreSucessful;
        }

        /// <summary>
        /// Adds one trailing backslash when missing, for example C:\Temp becomes C:\Temp\.
        /// </summary>
        public static string AppendBS(string strA)
        {
            if (strA.EndsWith(@"\"))
            {
                return strA;
            }
            return (strA + @"\");
        }

        /// <summary>
        /// Returns the flag as the text True or False.
        /// </summary>
        public string IsProcessing()
        {
            return this.bIsProcessing.ToString();
        }

        /// <summary>
        /// Removes exactly one trailing backslash, for example C:\Temp\ becomes C:\Temp.
        /// </summary>
        public static string UnAppendBS(string strA)
        {
            if (strA.EndsWith(@"\"))
            {
                return strA.Substring(0, strA.Length - 1);
            }
            return strA;
        }
        
        /// <summary>
        /// Keeps every message in m_DebugMsg and writes ERROR, VERBOSE and DEBUG messages to the
        /// log chosen by bRestore; other trace types stay in memory only. VERBOSE passes 3 as the
        /// second argument when backing up but 0 when restoring.
        /// </summary>
        private void AddDebugMessage(TraceType traceType, string message)
        {
            this.m_DebugMsg.Add(DebugMessage.Trace(traceType, message));

            switch (traceType)
            {
                case TraceType.ERROR:
                    if (!bRestore)
                    {
                        clsLog.WriteLog("[Error] " + message, 0, 1);
                    }
                    else
                    {
                        clsLog.WriteLog("[Error] " + message, 0, 2);
                    }
                    break;

                case TraceType.VERBOSE:
                    if (!bRestore)
                    {
                        clsLog.WriteLog("[DEBUG] " + message, 3, 1);
                    }
                    else
                    {
                        clsLog.WriteLog("[DEBUG] " + message, 0, 2);
                    }
                    break;

                case TraceType.DEBUG:
                    if (!bRestore)
                    {
                        clsLog.WriteLog(message, 0, 1);
                    }
                    else
                    {
                        clsLog.WriteLog(message, 0, 2);
                    }
                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// Joins every stored message with no separator; it returns null when no message has been
        /// stored.
        /// </summary>
        public string Messages()
        {
            string str=null;
            foreach (DebugMessage message in this.m_DebugMsg)
            {
                str = str + message.Message;
            }
            return str;
        }
        
        public string ExchServerName
        {
            get
            {
                return this.ServerName;
            }
            set
            {
                this.ServerName = value;
            }
        }

        public string ExchUsername
        {
            get
            {
                return this.Username;
            }
            set
            {
                this.Username = value;
            }
        }

        public string ExchPassword
        {
            get
            {
                return this.Password;
            }
            set
            {
                this.Password = value;
            }
        }
        
        /// <summary>
        /// CheckTempShare overwrites this with \\ServerName\ExchTemp.
        /// </summary>
        public string TempPathShared
        {
            get
            {
                return this.TempPathShare;
            }
            set
            {
                this.TempPathShare = value;
            }
        }

        /// <summary>
        /// Also the prefix that getMailboxName and RunRestore strip from local paths; leaving it
        /// empty lets CheckTempShare choose DBModule's temp path.
        /// </summary>
        public string ExchTemp
        {
            get
            {
                return this.ExchTempPath;
            }
            set
            {
                this.ExchTempPath = value;
            }
        }

        /// <summary>
        /// clsLog is reached through its type name, so these log settings are static and shared by
        /// every session instance.
        /// </summary>
        public string BackupLog
        {
            get
            {
                return this.strBackupLog;
            }
            set
            {
                this.strBackupLog = value;
                clsLog.strBackupLog = this.strBackupLog;
            }
        }
        
        public string Version
        {
            get
            {
                return this.strVersion;
            }
            set
            {
                this.strVersion = value;
                clsLog.strVersion = this.strVersion;
            }
        }
        
        public int LogLevel
        {
            get
            {
                return this.intLogLevel;
            }
            set
            {
                this.intLogLevel = value;
                clsLog.intLogLevel = this.intLogLevel;
            }
        }
        
        public string SessionLog
        {
            get
            {
                return this.strSessionLog;
            }
            set
            {
                this.strSessionLog = value;
                clsLog.strSessionLog = this.strSessionLog;
            }
        }

        public string RestoreLog
        {
            get
            {
                return this.strRestoreLog;
            }
            set
            {
                this.strRestoreLog = value;
                clsLog.strRestoreLog = this.strRestoreLog;
            }
        }
        
        /// <summary>
        /// Combined with the backup key in StartBackup to choose a full or an incremental backup.
        /// </summary>
        public long SetID
        {
            get
            {
                return this.lngSetID;
            }
            set
            {
                this.lngSetID = value;
            }
        }

        /// <summary>
        /// Replaces the registry list. Null or an empty joined string turns exclusion off, so
        /// backups then use the plain mailbox calls.
        /// </summary>
        public string[] ExcludeList
        {
            get
            {
                return this.ExcludeFolderList;
            }
            set
            {
                this.ExcludeFolderList = value;
                this.strExcludeList = value == null ? "" : this.GetExcludeString(value);
                this.bExcludeListAvailable = this.strExcludeList != "";
            }
        }

        /// <summary>
        /// Write-only; true sends AddDebugMessage output to the restore log.
        /// </summary>
        public bool IsRestore
        {
            set
            {
                this.bRestore = value;
            }
        }
    }
}
