/*
 * Opens two remote WS-Management sessions to one server. One goes to the Exchange management
 * endpoint and one to a plain PowerShell endpoint, and the class runs text scripts through them to
 * list servers, databases, mailboxes and folders, to create, list and remove mailbox export and
 * import requests, to list a backup folder and to create a share. Each public helper formats a
 * command string and sends it through ExecExchangeCommand or ExecPWshellCommand, then wraps each
 * returned PSObject in a MailboxRequest, Mailbox, MailboxFolder or BackupFile. The constructor
 * opens both sessions, and each session keeps one PowerShell object whose command list and error
 * stream are reused on every call, so calls on one instance run one after another. Most helpers
 * log failures through Mailbox.WriteLog and return an empty list instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.DirectoryServices;
using System.Globalization;
using System.Management.Automation;
using System.Management.Automation.Runspaces;
using System.Security;
using System.Security.Principal;
using System.Security.Permissions;
using System.Threading;
using System.Text;
using System.Security.AccessControl;

namespace Exchange.Mailbox.Backup{
#region remoteExec
    /// <summary>
    /// The constructor connects and opens both runspaces, so a bad server name or bad credentials
    /// show up as an exception from the constructor, not from a later command.
    /// </summary>
    public class RemoteExec
    {
        #region members
        /// <summary>
        /// Used only for the ContentFilter dates, always together with
        /// CultureInfo.InvariantCulture, so the month/day order and the AM/PM designator do not
        /// change with the machine culture; for example, 14:30:00 renders as "02:30:00 PM".
        /// </summary>
        public const string DateTimeFormat = "MM/dd/yyyy hh:mm:ss tt";
        /// <summary>
        /// Together with PipelineWaitStep this gives WaitForPs a mark of 600 polls × 1000 ms = 600
        /// s, or ten minutes, at which it writes a timeout line to the log.
        /// </summary>
        private const uint PipelineCount = 600;
        private const int PipelineWaitStep = 1000; //1 sec = 1000 msec
        /// <summary>
        /// Shell URI that selects the Exchange management configuration on the remote endpoint;
        /// only GetExchangeRunspace uses it.
        /// </summary>
        private const string EXCHANGE_SHELL_URI = "http://schemas.microsoft.com/powershell/Microsoft.Exchange";
        /// <summary>
        /// Shell URI for the standard PowerShell configuration; only GetPowershellRunspace uses it,
        /// for the session that runs Get-ChildItem and the WMI share call.
        /// </summary>
        private const string POWERSHELL_SHELL_URI = "http://Schemas.Microsoft.com/PowerShell/Microsoft.PowerShell";
        private const string POWERSHELL_APPNAME = "/wsman";
        /// <summary>
        /// 5985 is the standard WinRM HTTP port, which matches the useSsl value of false passed in
        /// GetPowershellRunspace.
        /// </summary>
        private const int POWERSHELL_DEFAULT_PORT = 5985;
        /// <summary>
        /// {0} receives the server name. The query string asks the Exchange endpoint to return
        /// fully serialized objects, whose properties the wrapper classes are built from.
        /// </summary>
        private const string SERVER_URI_TEMPLATE = "http://{0}/powershell?serializationLevel=Full";
        /// <summary>
        /// 12 hours in milliseconds is 43,200,000, which fits easily in an int whose maximum is
        /// 2,147,483,647.
        /// </summary>
        private const int OperationTimeout = 12 * 60 * 60 * 1000; //12 hours
        private const int IdleTimeout = 12 * 60 * 60 * 1000;      //12 hours
        private const int OpenTimeout = 12 * 60 * 60 * 1000;      //12 hours
        private const int CancelTimeout = 12 * 60 * 60 * 1000;    //12 hours
        /// <summary>
        /// These templates are filled by string.Format and run as written, so any value that
        /// contains spaces must already carry its own quotes when it is passed in.
        /// </summary>
        private const string GetExchangeserver = "Get-ExchangeServer";
        private const string GetMailboxDatabase = "Get-MailboxDatabase -Server {0}";
        private const string GetMailbox = "Get-Mailbox -Server {0}";
        /// <summary>
        /// {0} is the mailbox identity and {1} is the export file path. The path is read on the
        /// Exchange server side, so the cmdlet expects a network share path rather than a path
        /// local to this process.
        /// </summary>
        private const string FullBackupMailbox = "New-MailboxExportRequest -Mailbox {0} " +
                                                                "-FilePath {1}";
        /// <summary>
        /// The argument order is mailbox, excluded folders, included folders, then path, which
        /// matches the order in which CreateFullBackupRequestWithFilter passes them.
        /// </summary>
        private const string FullBackupMailboxWithFilter = "New-MailboxExportRequest -Mailbox {0} " +
                                                                "-ExcludeFolders {1} -IncludeFolders {2} " +
                                                                "-FilePath {3}";
        private const string FullBackupMailboxWithExcludeFilter = "New-MailboxExportRequest -Mailbox {0} " +
                                                                "-ExcludeFolders {1} " +
                                                                "-FilePath {2}";
        private const string FullBackupMailboxWithIncludeFilter = "New-MailboxExportRequest -Mailbox {0} " +
                                                                "-IncludeFolders {1} " +
                                                                "-FilePath {2}";

        /// <summary>
        /// Has no placeholders. GetAllBackupRequest still passes it through string.Format with an
        /// empty argument array, which returns the text unchanged.
        /// </summary>
        private const string GetBackupState = "Get-MailboxExportRequest";
        private const string MailboxImportRequest = "New-MailboxImportRequest -Mailbox {0} " +
                                                    "-FilePath {1}";
        private const string GetImportState = "Get-MailboxImportRequest";
        /// <summary>
        /// Runs on the plain PowerShell runspace, so {0} is a path as the remote machine sees it.
        /// </summary>
        private const string DirBackupFolder = "Get-ChildItem {0}";
        /// <summary>
        /// -Confirm:$false suppresses the confirmation prompt, which the non-interactive remote
        /// pipeline could not answer.
        /// </summary>
        private const string RmoveExportRequest = "Remove-MailboxExportRequest -Identity {0} -Confirm:$false";
        private const string RmoveImportRequest = "Remove-MailboxImportRequest -Identity {0} -Confirm:$false";
        private const string GetMailboxFolders = "Get-MailboxFolderStatistics {0}";

        /// <summary>
        /// Each runspace is paired with one PowerShell object that the constructor binds to it.
        /// That PowerShell object is reused for every command, which is why each exec method clears
        /// Commands before adding a script.
        /// </summary>
        private Runspace m_ExchangeRunSpace;
        private PowerShell m_ExchangePS;
        private Runspace m_PowershellRunSpace;
        private PowerShell m_PowershellPS;
        public readonly string UserName;
        #endregion
        #region ctor
        /// <summary>
        /// With this constructor you can caching ExchangePowerShell, PSCredentials object.
        /// </summary>
        public RemoteExec(string serverName, string userName, string password)
        {
			Mailbox.WriteLog("Calling RemoteExec()...", 0);
			Mailbox.WriteLog("serverName : " + serverName, 0);
			Mailbox.WriteLog("userName : " + userName, 0);
			Mailbox.WriteLog("password : ********", 0);

            // Check FQDN
            if (!serverName.Contains("."))
            {
				// A server name without a dot is treated as a short host name, and the domain is
				// taken from the part before the backslash: "EX01" with "ad.local\backup" becomes
				// "EX01.ad.local". A name such as user@domain, or one with no backslash, splits
				// into one part and throws. The check only runs when the server name lacks a dot.
				string[] domain = (userName.Trim()).Split('\\');
                if (domain.Length != 2)
                {
                    throw new Exception("Bad username format. Use domain\\username where domain is the completed dns name of the domain.");
                }
                serverName += "." + domain[0];
				Mailbox.WriteLog("serverName : " + serverName, 0);
            }
            // The runspace is bound to its PowerShell object and then opened. Open blocks until
            // the connection is made or OpenTimeout passes, and it throws if the connection fails.
            this.m_ExchangeRunSpace = RemoteExec.GetExchangeRunspace(serverName, userName, password);
            this.m_ExchangePS = PowerShell.Create();
            this.m_ExchangePS.Runspace = this.m_ExchangeRunSpace;
            this.m_ExchangeRunSpace.Open();

            // Same server and credentials, but this session goes to the plain PowerShell endpoint
            // that ExecPWshellCommand uses.
            this.m_PowershellRunSpace = RemoteExec.GetPowershellRunspace(serverName, userName, password);
            this.m_PowershellPS = PowerShell.Create();
            this.m_PowershellPS.Runspace = this.m_PowershellRunSpace;
            this.m_PowershellRunSpace.Open();

            this.UserName = userName;
        }
        #endregion
        #region public method

        #region Share

        /// <summary>
        /// Share folder (works only with remote hosts, must be administrative)
        /// </summary>
        public int ShareFolder(string localPath, string shareName)
        {
			// Calls the WMI Win32_Share Create method with share type 0, a disk drive share. Its
			// ReturnValue is the WMI status code, where 0 means success. The method returns -1
			// when no object comes back or when anything throws.
			Mailbox.WriteLog("Calling ShareFolder()...", 0);
            int ret = -1;
            try
            {
                // Each argument goes through EscapePsString before it is placed inside double
                // quotes in the script, so quotes and $ in a path stay literal text.
                string shareFolderCommand = "([WMICLASS]\"WIN32_Share\").Create(\"" + EscapePsString(localPath) + "\",\"" + EscapePsString(shareName) + "\",0)";
                Collection<PSObject> col = ExecPWshellCommand(shareFolderCommand);
				// This line runs after execution, so when the command throws it is not logged
				// here; ExecPWshellCommand has already logged the error.
				Mailbox.WriteLog("ShareFolderCommand : " + shareFolderCommand, 0);
                // Only the first returned object is read. Any further objects are ignored.
                if (col.Count > 0) ret = int.Parse(col[0].Members["ReturnValue"].Value.ToString());
				Mailbox.WriteLog("ret : " + ret, 0);
                return ret;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in ShareFolder(). Err : " + ex.Message, 0);
                return ret;
            }
        }

        /// <summary>
        /// Applies PowerShell backtick escaping for a double-quoted string. Backticks are doubled
        /// first so that the backticks added for quote and $ are not doubled again: a"$b becomes
        /// a`"`$b. Null passes through, and concatenation then leaves the quotes empty.
        /// </summary>
        private static string EscapePsString(string value)
        {
            if (value == null) return null;
            return value.Replace("`", "``").Replace("\"", "`\"").Replace("$", "`$");
        }
        #endregion Share

        #region static methods
        /// <summary>
        /// Returns null when either string is empty. Both arguments must be non-null, because
        /// ToString and Length are called on them. The password is copied one character at a time
        /// into a SecureString for the PSCredential.
        /// </summary>
        public static PSCredential CreateCredencials(string userName, string password)
        {
			Mailbox.WriteLog("Calling CreateCredencials()...", 0);
			Mailbox.WriteLog("userName : " + userName.ToString(), 0);
			Mailbox.WriteLog("password : ********", 0);
            if (userName.Length <= 0 || password.Length <= 0) return null;
            SecureString ssPwd = new SecureString();
            foreach (char ch in password.ToCharArray())
            {
                ssPwd.AppendChar(ch);
            }
            return new PSCredential(userName, ssPwd);
        }
        /// <summary>
        /// Builds the connection from host, port, application name and shell URI, using HTTP
        /// because the SSL flag is false, and then applies the four 12-hour timeouts. The runspace
        /// is returned unopened; the caller opens it.
        /// </summary>
        public static Runspace GetPowershellRunspace(PSCredential cred, string serverName)
        {
			Mailbox.WriteLog("Calling GetPowershellRunspace()...", 0);
			Mailbox.WriteLog("serverName : " + serverName, 0);
            Uri url = new Uri(string.Format(SERVER_URI_TEMPLATE, serverName));
            WSManConnectionInfo connectionInfo = new WSManConnectionInfo(false, serverName, POWERSHELL_DEFAULT_PORT, POWERSHELL_APPNAME,
            POWERSHELL_SHELL_URI,
                cred);
            connectionInfo.OpenTimeout = OpenTimeout;
            connectionInfo.OperationTimeout = OperationTimeout;
            connectionInfo.CancelTimeout = CancelTimeout;
            connectionInfo.IdleTimeout = IdleTimeout;
            return RunspaceFactory.CreateRunspace(connectionInfo);
        }
        /// <summary>
        /// Convenience overload that builds the credential and delegates. If CreateCredencials
        /// returns null, that null is what the connection info receives.
        /// </summary>
        public static Runspace GetPowershellRunspace(string serverName, string userName, string password)
        {
			Mailbox.WriteLog("Calling GetPowershellRunspace()...", 0);
			Mailbox.WriteLog("serverName : " + serverName, 0);
			Mailbox.WriteLog("userName : " + userName, 0);
			Mailbox.WriteLog("password : ********", 0);
			return GetPowershellRunspace(CreateCredencials(userName, password), serverName);
        }
        /// <summary>
        /// Unlike the plain PowerShell session, this connection is built from the full URI template
        /// and the Exchange shell URI. The same 12-hour timeouts apply, and the runspace is
        /// returned unopened.
        /// </summary>
        public static Runspace GetExchangeRunspace(PSCredential cred, string serverName)
        {
			Mailbox.WriteLog("Calling GetExchangeRunspace()...", 0);
			Mailbox.WriteLog("serverName : " + serverName, 0);
			Uri url = new Uri(string.Format(SERVER_URI_TEMPLATE, serverName));
			WSManConnectionInfo connectionInfo = new WSManConnectionInfo(url,
				EXCHANGE_SHELL_URI, cred);
			connectionInfo.OpenTimeout = OpenTimeout;
			connectionInfo.OperationTimeout = OperationTimeout;
			connectionInfo.CancelTimeout = CancelTimeout;
			connectionInfo.IdleTimeout = IdleTimeout;
            return RunspaceFactory.CreateRunspace(connectionInfo);
        }
        /// <summary>
        /// Convenience overload that builds the credential from the strings and delegates to the
        /// PSCredential overload.
        /// </summary>
        public static Runspace GetExchangeRunspace(string serverName, string userName, string password)
        {
			Mailbox.WriteLog("Calling GetExchangeRunspace()...", 0);
			Mailbox.WriteLog("serverName : " + serverName, 0);
			Mailbox.WriteLog("userName : " + userName, 0);
			Mailbox.WriteLog("password : ********", 0);
			return GetExchangeRunspace(CreateCredencials(userName, password), serverName);
        }

        #endregion static methods

        #region pipeline methods
        /// <summary>
        /// Delegates to CheckPrerequisites.Check and passes this instance, so that check can run
        /// its commands through the already opened sessions.
        /// </summary>
        public bool CheckEchangePrerequisites(TextWriter outLog)
        {
			Mailbox.WriteLog("Calling CheckEchangePrerequisites()...", 0);
            return CheckPrerequisites.Check(this, outLog);
        }
        /// <summary>
        /// Lists the folder on the remote machine and turns each returned item into a BackupFile.
        /// On failure it returns an empty or partial list.
        /// </summary>
        public IList<BackupFile> GetDirBackupFolder(string folder)
        {
			Mailbox.WriteLog("Calling GetDirBackupFolder()...", 0);
			Mailbox.WriteLog("folder : " + folder, 0);
            return ExecPWshellCommand(string.Format(RemoteExec.DirBackupFolder, folder), "Name");
        }
        /// <summary>
        /// Returns the Name of each Exchange server. An entry is null where Name is not a string.
        /// </summary>
        public IList<string> GetExchangeServers()
        {
			Mailbox.WriteLog("Calling GetExchangeServers()...", 0);
            return ExecExchangeCommand(RemoteExec.GetExchangeserver, "Name");
        }
        public IList<string> GetMailboxDatabases(string serverName)
        {
			Mailbox.WriteLog("Calling GetMailboxDatabases()...", 0);
			Mailbox.WriteLog("serverName : " + serverName, 0);
            // The server name is inserted as written, so the Exchange cmdlet resolves it as a
            // server identity.
            return ExecExchangeCommand(string.Format(RemoteExec.GetMailboxDatabase, serverName), "Name");
        }
        /// <summary>
        /// The command always runs on the shared Exchange pipeline. Each returned request object is
        /// wrapped, and any exception is logged and yields an empty list.
        /// </summary>
        public IList<MailboxRequest> CreateFullBackupRequest(string MailboxName, string StorePath, ref string ExectedCommand)
        {
			Mailbox.WriteLog("Calling CreateFullBackupRequest()...", 0);
			Mailbox.WriteLog("MailboxName : " + MailboxName, 0);
			Mailbox.WriteLog("StorePath : " + StorePath, 0);
            List<MailboxRequest> retVal = new List<MailboxRequest>();
            try
            {
                // ExectedCommand is set before the command runs, so the caller can still report
                // what was attempted when execution fails.
                ExectedCommand = string.Format(RemoteExec.FullBackupMailbox, MailboxName, StorePath);
				Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, 0);
                Collection<PSObject> col = this.ExecExchangeCommand(ExectedCommand);
                foreach (PSObject obj in col)
                {
                    retVal.Add(new MailboxRequest(obj));
                }
                return retVal;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in CreateFullBackupRequest(). Err : " + ex.Message, 0);
                return retVal;
            }
        }
        /// <summary>
        /// Create full backup request of mailbox exclude by folder names
        /// </summary>
        public IList<MailboxRequest> CreateFullBackupRequestWithExcludeFilter(string MailboxName, string ExcludeFolders, string StorePath, ref string ExectedCommand)
        {
			Mailbox.WriteLog("Calling CreateFullBackupRequestWithExcludeFilter()...", 0);
			Mailbox.WriteLog("MailboxName : " + MailboxName, 0);
			Mailbox.WriteLog("ExcludeFolders : " + ExcludeFolders, 0);
			Mailbox.WriteLog("StorePath : " + StorePath, 0);
            List<MailboxRequest> retVal = new List<MailboxRequest>();
            try
            {
                // The exclude list is inserted as written, so any quoting or comma-separated list
                // syntax must already be in the string.
                ExectedCommand = string.Format(RemoteExec.FullBackupMailboxWithExcludeFilter, MailboxName, ExcludeFolders, StorePath);
				Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, 0);
                Collection<PSObject> col = this.ExecExchangeCommand(ExectedCommand);
                foreach (PSObject obj in col)
                {
                    retVal.Add(new MailboxRequest(obj));
                }
                return retVal;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in CreateFullBackupRequestWithExcludeFilter(). Err : " + ex.Message, 0);
                return retVal;
            }
        }
        /// <summary>
        /// Create full backup request of mailbox with filter by folder names
        /// </summary>
        public IList<MailboxRequest> CreateFullBackupRequestWithIncludeFilter(string MailboxName, string IncludeFolders, string StorePath, ref string ExectedCommand)
        {
			Mailbox.WriteLog("Calling CreateFullBackupRequestWithIncludeFilter()...", 0);
			Mailbox.WriteLog("MailboxName : " + MailboxName, 0);
			Mailbox.WriteLog("StorePath : " + StorePath, 0);
            List<MailboxRequest> retVal = new List<MailboxRequest>();
            try
            {
                // The include list is inserted as written, so it needs the same pre-quoting as the
                // exclude list.
                ExectedCommand = string.Format(RemoteExec.FullBackupMailboxWithIncludeFilter, MailboxName, IncludeFolders, StorePath);
				Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, 0);
                Collection<PSObject> col = this.ExecExchangeCommand(ExectedCommand);
                foreach (PSObject obj in col)
                {
                    retVal.Add(new MailboxRequest(obj));
                }
                return retVal;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in CreateFullBackupRequestWithIncludeFilter(). Err : " + ex.Message, 0);
                return retVal;
            }
        }
        /// <summary>
        /// Create full backup request of mailbox with filter by folder names
        /// </summary>
        public IList<MailboxRequest> CreateFullBackupRequestWithFilter(string MailboxName, string ExcludeFolders, string IncludeFolders, string StorePath, ref string ExectedCommand)
        {
			Mailbox.WriteLog("Calling CreateFullBackupRequestWithFilter()...", 0);
			Mailbox.WriteLog("MailboxName : " + MailboxName, 0);
			Mailbox.WriteLog("ExcludeFolders : " + ExcludeFolders, 0);
			Mailbox.WriteLog("IncludeFolders : " + IncludeFolders, 0);
			Mailbox.WriteLog("StorePath : " + StorePath, 0);
			List<MailboxRequest> retVal = new List<MailboxRequest>();
            try
            {
                // Both folder lists and the path are inserted as written, in the order mailbox,
                // exclude, include, path.
                ExectedCommand = string.Format(RemoteExec.FullBackupMailboxWithFilter, MailboxName, ExcludeFolders, IncludeFolders, StorePath);
				Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, 0);
                Collection<PSObject> col = this.ExecExchangeCommand(ExectedCommand);
                foreach (PSObject obj in col)
                {
                    retVal.Add(new MailboxRequest(obj));
                }
                return retVal;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in CreateFullBackupRequestWithFilter(). Err : " + ex.Message, 0);
                return retVal;
            }
        }
        /// <summary>
        /// Create Incremental backup request of mailbox
        /// </summary>
        public IList<MailboxRequest> CreateIncrementalBackupRequestIncludeWithFilter(string MailboxName, string IncludeFolders, string StorePath, DateTime from, DateTime to, ref string ExectedCommand)
        {
			Mailbox.WriteLog("Calling CreateIncrementalBackupRequestIncludeWithFilter()...", 0);
			Mailbox.WriteLog("MailboxName : " + MailboxName, 0);
			Mailbox.WriteLog("IncludeFolders : " + IncludeFolders, 0);
			Mailbox.WriteLog("StorePath : " + StorePath, 0);
			List<MailboxRequest> retVal = new List<MailboxRequest>();
            try
            {
                // The ContentFilter script block keeps only items whose Received time is strictly
                // between from and to, so an item received exactly at either bound is left out.
                // The braces pass the filter to Exchange as text, and the embedded double quotes
                // hold the formatted dates.
                ExectedCommand = "New-MailboxExportRequest -Mailbox " + MailboxName +
                    " -ContentFilter {(Received -gt \"" + from.ToString(DateTimeFormat, CultureInfo.InvariantCulture) + "\") -and (Received -lt \"" + to.ToString(DateTimeFormat, CultureInfo.InvariantCulture) +
                    "\")} -IncludeFolders " +
                    IncludeFolders +
                    " -FilePath " + StorePath;
				Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, 0);
                Collection<PSObject> col = this.ExecExchangeCommand(ExectedCommand);
                foreach (PSObject obj in col)
                {
                    retVal.Add(new MailboxRequest(obj));
                }
                return retVal;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in CreateIncrementalBackupRequestIncludeWithFilter(). Err : " + ex.Message, 0);
                return retVal;
            }
        }
        /// <summary>
        /// Create Incremental backup request of mailbox
        /// </summary>
        public IList<MailboxRequest> CreateIncrementalBackupRequestWithExcludeFilter(string MailboxName, string ExcludeFolders, string StorePath, DateTime from, DateTime to, ref string ExectedCommand)
        {
			Mailbox.WriteLog("Calling CreateIncrementalBackupRequestWithExcludeFilter()...", 0);
			Mailbox.WriteLog("MailboxName : " + MailboxName, 0);
			Mailbox.WriteLog("ExcludeFolders : " + ExcludeFolders, 0);
			Mailbox.WriteLog("StorePath : " + StorePath, 0);
			List<MailboxRequest> retVal = new List<MailboxRequest>();
            try
            {
                // The same strict Received window as the include variant, combined with
                // -ExcludeFolders.
                ExectedCommand = "New-MailboxExportRequest -Mailbox " + MailboxName +
                    " -ContentFilter {(Received -gt \"" + from.ToString(DateTimeFormat, CultureInfo.InvariantCulture) + "\") -and (Received -lt \"" + to.ToString(DateTimeFormat, CultureInfo.InvariantCulture) +
                    "\")} -ExcludeFolders " +
                    ExcludeFolders +
                    " -FilePath " + StorePath;
				Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, 0);
                Collection<PSObject> col = this.ExecExchangeCommand(ExectedCommand);
                foreach (PSObject obj in col)
                {
                    retVal.Add(new MailboxRequest(obj));
                }
                return retVal;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in CreateIncrementalBackupRequestWithExcludeFilter(). Err : " + ex.Message, 0);
                return retVal;
            }
        }
        /// <summary>
        /// Create Incremental backup request of mailbox
        /// </summary>
        public IList<MailboxRequest> CreateIncrementalBackupRequestWithFilter(string MailboxName, string ExcludeFolders, string IncludeFolders, string StorePath, DateTime from, DateTime to, ref string ExectedCommand)
        {
			Mailbox.WriteLog("Calling CreateIncrementalBackupRequestWithFilter()...", 0);
			Mailbox.WriteLog("MailboxName : " + MailboxName, 0);
			Mailbox.WriteLog("ExcludeFolders : " + ExcludeFolders, 0);
			Mailbox.WriteLog("IncludeFolders : " + IncludeFolders, 0);
			Mailbox.WriteLog("StorePath : " + StorePath, 0);
			List<MailboxRequest> retVal = new List<MailboxRequest>();
            try
            {
                // The same strict date window, with both folder lists. The command text is built
                // in a local variable and then executed.
                string IncrementalBackupMailbox = "New-MailboxExportRequest -Mailbox " + MailboxName +
                    " -ContentFilter {(Received -gt \"" + from.ToString(DateTimeFormat, CultureInfo.InvariantCulture) + "\") -and (Received -lt \"" + to.ToString(DateTimeFormat, CultureInfo.InvariantCulture) +
                    "\")} -ExcludeFolders " +
                    ExcludeFolders +
                    " -IncludeFolders " +
                    IncludeFolders +
                    " -FilePath " + StorePath;
				Mailbox.WriteLog("IncrementalBackupMailbox : " + IncrementalBackupMailbox, 0);
                Collection<PSObject> col = this.ExecExchangeCommand(IncrementalBackupMailbox);
                foreach (PSObject obj in col)
                {
                    retVal.Add(new MailboxRequest(obj));
                }
                return retVal;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in CreateIncrementalBackupRequestWithFilter(). Err : " + ex.Message, 0);
                return retVal;
            }
        }
        /// <summary>
        /// Create Incremental backup request of mailbox
        /// </summary>
        public IList<MailboxRequest> CreateIncrementalBackupRequest(string MailboxName, string StorePath, DateTime from, DateTime to, ref string ExectedCommand)
        {
			Mailbox.WriteLog("Calling CreateIncrementalBackupRequest()...", 0);
			Mailbox.WriteLog("MailboxName : " + MailboxName, 0);
			Mailbox.WriteLog("StorePath : " + StorePath, 0);
			List<MailboxRequest> retVal = new List<MailboxRequest>();
            try
            {
                // Date window only, with no folder filtering, so the export covers every folder.
                ExectedCommand = "New-MailboxExportRequest -Mailbox " + MailboxName +
                    " -ContentFilter {(Received -gt \"" + from.ToString(DateTimeFormat, CultureInfo.InvariantCulture) + "\") -and (Received -lt \"" + to.ToString(DateTimeFormat, CultureInfo.InvariantCulture) +
                    "\")} -FilePath " + StorePath;
				Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, 0);
                Collection<PSObject> col = this.ExecExchangeCommand(ExectedCommand);
                foreach (PSObject obj in col)
                {
                    retVal.Add(new MailboxRequest(obj));
                }
                return retVal;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in CreateIncrementalBackupRequest(). Err : " + ex.Message, 0);
                return retVal;
            }
        }
        public IList<MailboxRequest> CreateImportBackupRequest(string MailboxName, string StorePath, ref string ExectedCommand)
        {
			Mailbox.WriteLog("Calling CreateImportBackupRequest()...", 0);
			Mailbox.WriteLog("MailboxName : " + MailboxName, 0);
			Mailbox.WriteLog("StorePath : " + StorePath, 0);
			List<MailboxRequest> retVal = new List<MailboxRequest>();
            try
            {
                // Embedded quotes are removed first. FileInfo then resolves a relative path
                // against this process's current directory on the local machine, and the full path
                // is re-quoted so that spaces survive. An invalid path makes FileInfo throw, which
                // the catch turns into an empty list.
                StorePath = StorePath.Replace("\"", "");
                FileInfo file = new FileInfo(StorePath);
                ExectedCommand = "New-MailboxImportRequest -Mailbox " + MailboxName + " -FilePath \"" + file.FullName + "\"";
				Mailbox.WriteLog("ExectedCommand : " + ExectedCommand, 0);
                Collection<PSObject> col = this.ExecExchangeCommand(ExectedCommand);
                foreach (PSObject obj in col)
                {
                    retVal.Add(new MailboxRequest(obj));
                }
                return retVal;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in CreateImportBackupRequest(). Err : " + ex.Message, 0);
                return retVal;
            }
        }
        /// <summary>
        /// Unlike its sibling helpers, this method has no try/catch, so an exception from
        /// ExecExchangeCommand reaches the caller.
        /// </summary>
        public IList<MailboxRequest> GetAllBackupRequest()
        {
			Mailbox.WriteLog("Calling GetAllBackupRequest()...", 0);
			Collection<PSObject> col = ExecExchangeCommand(string.Format(RemoteExec.GetBackupState, new object[0]));
            List<MailboxRequest> retVal = new List<MailboxRequest>();
            foreach (PSObject obj in col)
            {
                retVal.Add(new MailboxRequest(obj));
				Mailbox.WriteLog("result : " + obj, 0);
            }
            return retVal;
        }
        /// <summary>
        /// Runs Get-MailboxFolderStatistics for the given identity, inserted as written, and wraps
        /// one MailboxFolder per returned folder.
        /// </summary>
        public IList<MailboxFolder> GetMailBoxFolders(string mailbox)
        {
			Mailbox.WriteLog("Calling GetMailBoxFolders()...", 0);
			Mailbox.WriteLog("mailbox : " + mailbox, 0);
			List<MailboxFolder> retVal = new List<MailboxFolder>();
            try
            {
                Collection<PSObject> col = ExecExchangeCommand(string.Format(RemoteExec.GetMailboxFolders, mailbox));
                foreach (PSObject obj in col)
                {
                    retVal.Add(new MailboxFolder(obj));
					Mailbox.WriteLog("result : " + obj, 0);
                }
                return retVal;

            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in GetMailBoxFolders(). Err : " + ex.Message, 0);
                return retVal;
            }
        }
        /// <summary>
        /// Lists import requests and wraps each in a MailboxRequest. On failure it returns the
        /// items gathered so far.
        /// </summary>
        public IList<MailboxRequest> GetAllRestoreRequest()
        {
			Mailbox.WriteLog("Calling GetAllRestoreRequest()...", 0);
			List<MailboxRequest> retVal = new List<MailboxRequest>();
            try
            {
                Collection<PSObject> col = ExecExchangeCommand(string.Format(RemoteExec.GetImportState, new object[0]));
                foreach (PSObject obj in col)
                {
                    retVal.Add(new MailboxRequest(obj));
					Mailbox.WriteLog("result : " + obj, 0);
                }
                return retVal;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in GetAllRestoreRequest(). Err : " + ex.Message, 0);
                return retVal;
            }
        }
        /// <summary>
        /// Removes the export request whose identity is passed. Errors are only logged, so the
        /// caller gets no signal that the removal failed.
        /// </summary>
        public void RemoveAllBackupRequest(string RequestGuid)
        {
			Mailbox.WriteLog("Calling RemoveAllBackupRequest()...", 0);
			Mailbox.WriteLog("RequestGuid : " + RequestGuid, 0);
            try
            { ExecExchangeCommand(string.Format(RemoteExec.RmoveExportRequest, RequestGuid)); }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in RemoveAllBackupRequest(). Err : " + ex.Message, 0);
            }
        }
        /// <summary>
        /// Removes the import request whose identity is passed. As with exports, failures are
        /// logged and swallowed.
        /// </summary>
        public void RemoveAllImportRequest(string RequestGuid)
        {
			Mailbox.WriteLog("Calling RemoveAllImportRequest()...", 0);
			Mailbox.WriteLog("RequestGuid : " + RequestGuid, 0);
			try
            { ExecExchangeCommand(string.Format(RemoteExec.RmoveImportRequest, RequestGuid)); }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in RemoveAllImportRequest(). Err : " + ex.Message, 0);
            }
        }
        /// <summary>
        /// Lists the mailboxes hosted on the given server and wraps each in a Mailbox. An exception
        /// partway through returns a partial list.
        /// </summary>
        public IList<Mailbox> GetMailboxes(string serverName)
        {
			Mailbox.WriteLog("Calling GetMailboxes()...", 0);
			Mailbox.WriteLog("serverName : " + serverName, 0);
			List<Mailbox> retVal = new List<Mailbox>();
            try
            {
                Collection<PSObject> col = ExecExchangeCommand(string.Format(RemoteExec.GetMailbox, serverName));
                foreach (PSObject obj in col)
                {
                    retVal.Add(new Mailbox(obj));
                    Mailbox.WriteLog("result : " + obj, 0);
                }
                return retVal;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in GetMailboxes(). Err : " + ex.Message, 0);
                return retVal;
            }
        }
        /// <summary>
        /// Runs the command and keeps one property per returned object.
        /// </summary>
        public IList<string> ExecExchangeCommand(string command, string selectColumn)
        {
			Mailbox.WriteLog("Calling ExecExchangeCommand()...", 0);
			Mailbox.WriteLog("command : " + command, 0);
			Mailbox.WriteLog("selectColumn : " + selectColumn, 0);
			List<string> dbColl = new List<string>();
            try
            {
                Collection<PSObject> col = this.ExecExchangeCommand(command);
                foreach (PSObject obj in col)
                {
                    // `as string` yields null when the value is not a string. An exception in the
                    // loop, for example when a returned object lacks the column, ends the loop and
                    // the items gathered so far are returned.
                    dbColl.Add(obj.Members[selectColumn].Value as string);
                }
                return dbColl;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in ExecExchangeCommand(). Err : " + ex.Message, 0);
                return dbColl;
            }
        }
		/// <summary>
		/// WaitForPs is wating for command completed.
		/// </summary>
        public void WaitForPs(PowerShell ps)
		{
		    // Polls the invocation state every PipelineWaitStep milliseconds for as long as it
		    // reads Running. A PowerShell object cannot start a new Invoke while one is running,
		    // so the _New callers wait here first.
		    Mailbox.WriteLog("Calling WaitForPs()...", 0);
            try
            {
				uint pc = RemoteExec.PipelineCount;
				while (ps.InvocationStateInfo.State == PSInvocationState.Running)
				{
					Thread.Sleep(RemoteExec.PipelineWaitStep);
					// pc starts at 600 and is tested before it is decremented, so the log line
					// appears on the 601st poll, about ten minutes in. The log line does not end
					// the wait; only a change of state does.
					if (pc-- == 0)
						Mailbox.WriteLog("ExecExchange time out.", 0);
				}
			}
            catch (Exception ex)
			{
				Mailbox.WriteLog("Error in WaitForPs(). Err : " + ex.Message, 0);
			}
		}
		/// <summary>
		/// recomended method
		/// </summary>
		public Collection<PSObject> ExecExchangeCommand_New(string command)
		{
			// Same steps as ExecExchangeCommand, but it waits for the pipeline first, and every
			// failure, including errors written to the error stream, is logged and turned into a
			// null return. Callers must check for null.
			Mailbox.WriteLog("Calling ExecExchangeCommand_New()...", 0);
			Mailbox.WriteLog("command : " + command, 0);
			try
			{
				this.WaitForPs(this.m_ExchangePS);
				// AddScript appends to the existing command list, so without Clear the previous
				// script would run again, chained with the new one.
				this.m_ExchangePS.Commands.Clear();
				this.m_ExchangePS.AddScript(command);
				Collection<PSObject> result = this.m_ExchangePS.Invoke();
				// Non-terminating errors do not make Invoke throw; they only land in the error
				// stream, so the stream has to be checked after each call.
				Collection<ErrorRecord> err = this.m_ExchangePS.Streams.Error.ReadAll();
				if (err != null && err.Count > 0)
				{
					ExchangePSException ex = new ExchangePSException(this.m_ExchangePS.Streams.Error);
					// The shared error stream is cleared so the next command on this PowerShell
					// object does not see stale errors.
					this.m_ExchangePS.Streams.Error.Clear();
					throw ex;
				}
				return result;
			}
			catch (InvalidPowerShellStateException ex)
			{
				// Logs the pipeline's current state, which says why the object could not start the
				// invocation.
				Mailbox.WriteLog("Error in ExecExchangeCommand().. Err : " + ((System.Enum)ex.CurrentState), 0);
				return null;
			}
			catch (Exception ex)
			{
				Mailbox.WriteLog("Error in ExecExchangeCommand()... Err : " + ex.Message, 0);
				return null;
			}
		}
        /// <summary>
        /// Just for compatibility reason not recomended method
        /// </summary>
        public Collection<PSObject> ExecExchangeCommand(string command)
        {
			// Every Exchange helper in this class uses this method. It does not wait for a running
			// invocation. Errors written to the stream are wrapped in an ExchangePSException and
			// thrown after the stream is cleared, and any exception reaches the caller.
			Mailbox.WriteLog("Calling ExecExchangeCommand()...", 0);
			Mailbox.WriteLog("command : " + command, 0);
			try
            {
                Collection<PSObject> result;
                this.m_ExchangePS.Commands.Clear();
                this.m_ExchangePS.AddScript(command);
                result = this.m_ExchangePS.Invoke();
                if (this.m_ExchangePS.Streams.Error.Count > 0)
                {
                    ExchangePSException stderr = new ExchangePSException(this.m_ExchangePS.Streams.Error);
                    this.m_ExchangePS.Streams.Error.Clear();
                    throw stderr;
                }
                return result;
            }
            catch (Exception)
            {
                // A bare throw rethrows the same exception with its stack trace unchanged.
                throw;
            }
        }
        /// <summary>
        /// OBSOLETED method
        /// </summary>
        public Collection<PSObject> ExecExchangeCommand_New1(string command)
        {
			// Same steps as ExecExchangeCommand_New, but it logs and rethrows instead of returning
			// null, so callers see failures as exceptions.
			Mailbox.WriteLog("Calling ExecExchangeCommand_New1()...", 0);
			Mailbox.WriteLog("command : " + command, 0);
			try
            {
                this.WaitForPs(this.m_ExchangePS);
                this.m_ExchangePS.Commands.Clear();
                this.m_ExchangePS.AddScript(command);
                Collection<PSObject> result = this.m_ExchangePS.Invoke();
                Collection<ErrorRecord> err = this.m_ExchangePS.Streams.Error.ReadAll();
                if (err != null && err.Count > 0)
                {
                    ExchangePSException ex = new ExchangePSException(this.m_ExchangePS.Streams.Error);
                    this.m_ExchangePS.Streams.Error.Clear();
					Mailbox.WriteLog("Error in ExecExchangeCommand(). Err : " + ex.Message, 0);
                    throw ex;
                }
                return result;
            }
            catch (InvalidPowerShellStateException ex)
            {
				Mailbox.WriteLog("Error in ExecExchangeCommand().. Err : " + ((System.Enum)ex.CurrentState), 0);
                throw ex;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in ExecExchangeCommand()... Err : " + ex.Message, 0);
                throw ex;
            }
        }
        #region private methods
        /// <summary>
        /// Runs the command on the plain PowerShell session and wraps each returned object as a
        /// BackupFile. It logs and returns the list gathered so far if anything throws.
        /// </summary>
        private IList<BackupFile> ExecPWshellCommand(string command, string selectColumn)
        {
			Mailbox.WriteLog("Calling ExecPWshellCommand()...", 0);
			Mailbox.WriteLog("command : " + command, 0);
			Mailbox.WriteLog("selectColumn : " + selectColumn, 0);
			List<BackupFile> dbColl = new List<BackupFile>();
            try
            {
                Collection<PSObject> col = ExecPWshellCommand(command);
                foreach (PSObject obj in col)
                {
                    dbColl.Add(new BackupFile(obj));
                    Mailbox.WriteLog("result : " + obj, 0);
                }
                return dbColl;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in ExecPWshellCommand(). Err : " + ex.Message, 0);
                return dbColl;
            }
        }
        /// <summary>
        /// Counterpart of the Exchange path for the plain PowerShell session. It waits for any
        /// running invocation, clears the command list, runs the script, and throws an
        /// ExchangePSException when the error stream is not empty.
        /// </summary>
        public Collection<PSObject> ExecPWshellCommand(string command)
        {
			Mailbox.WriteLog("Calling ExecPWshellCommand()...", 0);
			Mailbox.WriteLog("command : " + command, 0);
			try
            {
                // The wait comes first because this PowerShell object is shared by ShareFolder and
                // GetDirBackupFolder and can run only one invocation at a time.
                this.WaitForPs(this.m_PowershellPS);
                this.m_PowershellPS.Commands.Clear();
                this.m_PowershellPS.AddScript(command);
                Collection<PSObject> result = this.m_PowershellPS.Invoke();
                if (this.m_PowershellPS.Streams.Error.Count > 0)
                {
                    ExchangePSException ex = new ExchangePSException(this.m_PowershellPS.Streams.Error);
                    // The error stream is cleared before the throw, so the next call on this
                    // session starts with an empty error stream.
                    this.m_PowershellPS.Streams.Error.Clear();
					Mailbox.WriteLog("Error in ExecPWshellCommand(). Err : " + ex.Message, 0); 
                    throw ex;
                }
                return result;
            }
            catch (InvalidPowerShellStateException ex)
            {
				Mailbox.WriteLog("Error in ExecPWshellCommand(). Err : " + ex.Message, 0);
                throw ex;
            }
            catch (Exception ex)
            {
				Mailbox.WriteLog("Error in ExecPWshellCommand(). Err : " + ex.Message, 0);
                throw ex;
            }
        }
        #endregion private methods
        #endregion pipeline methods
        #endregion public method
    }
    #endregion
}
