using System;
using System.Collections;
using System.DirectoryServices;
using System.Threading;

namespace ExchangeBackup
{
	/// <summary>
	/// A session with an Exchange 2000/2003 server: opens the directory and the stores, lists the nodes
	/// (MailBoxes, Public Folders, Address Lists), runs a backup or a restore and keeps its progress and
	/// its errors. The restore control creates it directly; the Exchange Backup Agent serves it over
	/// .NET Remoting to RemoteExchClient.ExchangeClient.
	/// </summary>
	public class Session : MarshalByRefObject
	{
		// What went wrong is kept for the process, not the object: BackupManager and
		// RestoreOperationException report through Session objects of their own (new Session()),
		// and those reports belong to the session the caller holds.
		private static readonly object _errorLock = new object();
		private static bool _hasBackupErrors;
		private static string _backupErrorMessage = "";
		private static bool _hasBackupWarning;
		private static string _backupWarningMessage = "";
		private static bool _hasRestoreErrors;
		private static string _restoreErrorMessage = "";
		private static string _restoreRecoverableError;

		private string _fqdn;
		private string _domain;
		private string _user;
		private string _password;
		private bool _isOpened;
		private string _sessionError = "";
		private DirectoryEntry _activeDirectory;
		private string _addressListStorePath;
		private string _homeMDB;
		private ADODB.Connection _publicFolderConnection;

		private string[] _nodeList = new string[0];
		private ArrayList _nodeStore = new ArrayList();
		private Thread _worker;
		private volatile bool _backupRunning;
		private volatile bool _restoreRunning;
		private bool _backupSuccess;
		private bool _restoreSuccess;

		public Session()
		{
		}

		/// <summary>The agent serves one session for as long as it runs.</summary>
		public override object InitializeLifetimeService()
		{
			return null;
		}

		#region Connection

		/// <summary>
		/// Opens the session: binds to the domain's directory, finds the address lists and the mailbox
		/// store (private MDB) in its configuration, and connects to the public folder store.
		/// On failure IsOpened stays false and SessionError tells why.
		/// </summary>
		public void Open(string fqdn, string domain, string user, string password)
		{
			_isOpened = false;
			try
			{
				if(domain == null || domain == "") throw new ArgumentException("No domain given", "domain");
				_fqdn = fqdn;
				_domain = domain;
				_user = user;
				_password = password;

				string domainDN = "DC=" + domain.Replace(".", ",DC=");
				_activeDirectory = new DirectoryEntry("LDAP://" + domainDN, user, password, AuthenticationTypes.Secure);
				if(!DirectoryEntry.Exists(_activeDirectory.Path))
					throw new ArgumentException("The directory of domain " + domain + " cannot be reached");

				DirectoryEntry configuration = new DirectoryEntry("LDAP://CN=Configuration," + domainDN, user, password, AuthenticationTypes.Secure);
				_addressListStorePath = FindPath(configuration, "(&(objectClass=addressBookContainer)(cn=All Address Lists))", "address lists");
				_homeMDB = DistinguishedName(FindPath(configuration, "(objectClass=msExchPrivateMDB)", "mailbox store"));

				if(_publicFolderConnection != null && _publicFolderConnection.State != 0)
					_publicFolderConnection.Close();
				_publicFolderConnection = new ADODB.Connection();
				_publicFolderConnection.Provider = "ExOLEDB.DataSource";
				_publicFolderConnection.Open(PublicStorePath, user, password, 0);

				_sessionError = "";
				_isOpened = true;
			}
			catch(Exception ex)
			{
				_sessionError = "Failed to open the Exchange session: " + ex.Message;
			}
		}

		private string FindPath(DirectoryEntry root, string filter, string what)
		{
			DirectorySearcher search = new DirectorySearcher(root);
			search.Filter = filter;
			SearchResult result = search.FindOne();
			if(result == null)
				throw new ArgumentException("No " + what + " found in the directory of domain " + _domain);
			return result.Path;
		}

		private static string DistinguishedName(string adsPath)
		{
			return adsPath.Substring(adsPath.IndexOf("//") + 2);
		}

		public bool IsOpened { get { return _isOpened; } }
		public string FQDN { get { return _fqdn; } }
		public string Domain { get { return _domain; } }
		public string User { get { return _user; } }
		public string Password { get { return _password; } }

		/// <summary>The last error of the session (opening, browsing, finding a node).</summary>
		public string SessionError
		{
			get { return _sessionError; }
			set { _sessionError = value; }
		}

		/// <summary>The domain's root in the directory (search root for users).</summary>
		public DirectoryEntry ActiveDirectoryObject { get { return _activeDirectory; } }

		/// <summary>LDAP://CN=All Address Lists,... - the container of the address lists.</summary>
		public string AdressListStorePath { get { return _addressListStorePath; } }

		/// <summary>Distinguished name of the mailbox store new mailboxes go to.</summary>
		public string HomeMDB { get { return _homeMDB; } }

		public string MailBoxStorePath { get { return "file://./backofficestorage/" + _domain + "/MBX"; } }
		public string PublicStorePath { get { return "file://./backofficestorage/" + _domain + "/public folders"; } }

		/// <summary>An open ExOLEDB connection to the public folder store.</summary>
		public ADODB.Connection PublicFolderConnection { get { return _publicFolderConnection; } }

		public IDirectories MailBoxes { get { return new MailBoxes(this); } }
		public IDirectories PublicFolders { get { return new PublicFolders(PublicStorePath + "/", this, null); } }

		public IDirectories GetAdressLists()
		{
			return new AddressLists(_addressListStorePath, this, null);
		}

		/// <summary>"MailBoxFolder" or "PublicFolder" for a store URL, "AddressList" for a directory path.</summary>
		public string GetResourceTypeByPath(string path)
		{
			if(path == null) return null;
			if(path.IndexOf("/MBX/", StringComparison.OrdinalIgnoreCase) >= 0) return "MailBoxFolder";
			if(path.IndexOf("/public folders/", StringComparison.OrdinalIgnoreCase) >= 0) return "PublicFolder";
			if(path.StartsWith("LDAP://", StringComparison.OrdinalIgnoreCase)) return "AddressList";
			return null;
		}

		#endregion

		#region Browsing

		/// <summary>Lists the children of a node ("MailBoxes", "Address Lists", "Public Folders"; name as "a/b"); read them with getNodeList.</summary>
		public void GetChildNodes(string strNodeType, string strNodeName)
		{
			try
			{
				_nodeList = ClientIntr.getNodes(strNodeType, strNodeName, this);
			}
			catch(Exception ex)
			{
				_nodeList = new string[0];
				_sessionError = "Failed to list " + strNodeType + " " + strNodeName + ": " + ex.Message;
			}
		}

		public string[] getNodeList { get { return _nodeList; } }

		#endregion

		#region Progress

		public double ObjectCount { get; set; }
		public double ObjectDoneCount { get; set; }
		/// <summary>0 until the object count is known; set by the backup as it counts.</summary>
		public int ObjectSet { get; set; }
		public double SubObjectCount { get; set; }
		public double SubObjectDoneCount { get; set; }
		/// <summary>Numbers the items whose paths are too long, within a folder.</summary>
		public int LongItemCount { get; set; }
		/// <summary>The object being backed up.</summary>
		public string CBackupObject { get; set; }

		public bool isBackupRunning { get { return _backupRunning; } }
		public bool isRestoreRunning { get { return _restoreRunning; } }
		public bool isProcessRunning { get { return _backupRunning || _restoreRunning; } }
		public bool isBackupSuccess { get { return _backupSuccess; } }
		public bool isRestoreSuccess { get { return _restoreSuccess; } }

		public string getBackupInfo()
		{
			return BackupManager.BackupInfo;
		}

		#endregion

		#region Errors

		public bool hasBackupErrors
		{
			get { lock(_errorLock) return _hasBackupErrors; }
			set { lock(_errorLock) _hasBackupErrors = value; }
		}

		/// <summary>The last backup error.</summary>
		public string BackupErrorMessage
		{
			get { lock(_errorLock) return _backupErrorMessage; }
			set { lock(_errorLock) _backupErrorMessage = value; }
		}

		public bool hasBackupWarning
		{
			get { lock(_errorLock) return _hasBackupWarning; }
			set { lock(_errorLock) _hasBackupWarning = value; }
		}

		public string BackupWarningMessage
		{
			get { lock(_errorLock) return _backupWarningMessage; }
			set { lock(_errorLock) _backupWarningMessage = value; }
		}

		public bool hasRestoreErrors
		{
			get { lock(_errorLock) return _hasRestoreErrors; }
			set { lock(_errorLock) _hasRestoreErrors = value; }
		}

		/// <summary>The last restore error.</summary>
		public string RestoreErrorMessage
		{
			get { lock(_errorLock) return _restoreErrorMessage; }
			set { lock(_errorLock) _restoreErrorMessage = value; }
		}

		/// <summary>A restore problem after which the restore went on (an archive that could not be unpacked).</summary>
		public string RestoreRecoverableError
		{
			get { lock(_errorLock) return _restoreRecoverableError; }
			set { lock(_errorLock) _restoreRecoverableError = value; }
		}

		public void backupErrorNotify(string itemPath, string message)
		{
			lock(_errorLock)
			{
				_hasBackupErrors = true;
				_backupErrorMessage = itemPath + ": " + message;
			}
		}

		public void restoreErrorNotify(string itemPath, string message)
		{
			lock(_errorLock)
			{
				_hasRestoreErrors = true;
				_restoreErrorMessage = itemPath + ": " + message;
			}
		}

		#endregion

		#region Backup

		/// <summary>
		/// Starts backing up a node in the background: strNodeType "MailBoxes", "Public Folders" or
		/// "Address Lists"; strNodeName the node's path with '\' ("" for the whole type); strSaveNode the
		/// node of the previous call (its objects are kept for reuse); TempPath the root the catalog names
		/// files from; strBackupPath where the archives go; oMode true to overwrite earlier backup files;
		/// SetID and mdbPath the backup set and catalog (for incremental backups); exList the ':'-separated
		/// exclusions. Watch isBackupRunning, then isBackupSuccess and the error properties.
		/// </summary>
		public void initiateBackup(string strNodeType, string strNodeName, string strSaveNode, string TempPath, string strBackupPath, bool oMode, long SetID, string mdbPath, string exList)
		{
			BackupManager.TempPath = TempPath;
			BackupManager.SetID = SetID;
			BackupManager.ClientDB = mdbPath;
			BackupManager.ExcludeList = exList ?? "";
			ObjectCount = 0;
			ObjectDoneCount = 0;
			ObjectSet = 0;
			SubObjectCount = 0;
			SubObjectDoneCount = 0;
			LongItemCount = 0;
			_backupSuccess = false;
			_backupRunning = true;
			BackupMode mode = oMode ? BackupMode.Overwrite : BackupMode.Append;
			_worker = new Thread(delegate() { RunBackup(strNodeType, strNodeName, strSaveNode, strBackupPath, mode); });
			_worker.IsBackground = true;
			_worker.Start();
		}

		private void RunBackup(string strNodeType, string strNodeName, string strSaveNode, string strBackupPath, BackupMode mode)
		{
			try
			{
				BackupManager bm = new BackupManager();
				bm.BackupItemFailed += delegate(object sender, BackuperItemFailedEventArgs e)
				{
					backupErrorNotify(e.ItemPath, e.Exception == null ? "" : e.Exception.Message);
				};
				_backupSuccess = ClientIntr.checkNode(strNodeType, strNodeName, strSaveNode, this, ref _nodeStore, bm, strBackupPath, mode);
			}
			catch(ThreadAbortException)
			{
				backupErrorNotify(strNodeName, "Backup cancelled");
				Thread.ResetAbort();
			}
			catch(Exception ex)
			{
				_sessionError = ex.ToString();
				backupErrorNotify(strNodeName, ex.Message);
			}
			finally
			{
				_backupRunning = false;
			}
		}

		public void cancelBackup()
		{
			if(_backupRunning && _worker != null)
				_worker.Abort();
		}

		#endregion

		#region Restore

		/// <summary>Restores a backed-up node folder (archives unpacked first); true when it ran to the end.</summary>
		public bool startRestore(string strRestorePath, bool rOverwrite)
		{
			_restoreSuccess = false;
			_restoreRunning = true;
			try
			{
				RunRestore(strRestorePath, rOverwrite);
			}
			finally
			{
				_restoreRunning = false;
			}
			return _restoreSuccess;
		}

		/// <summary>Starts startRestore's work in the background; watch isRestoreRunning, then isRestoreSuccess.</summary>
		public void initiateRestore(string strRestorePath, bool ROverwrite)
		{
			_restoreSuccess = false;
			_restoreRunning = true;
			_worker = new Thread(delegate()
			{
				try
				{
					RunRestore(strRestorePath, ROverwrite);
				}
				finally
				{
					_restoreRunning = false;
				}
			});
			_worker.IsBackground = true;
			_worker.Start();
		}

		private void RunRestore(string strRestorePath, bool overwrite)
		{
			try
			{
				RestoreManager rm = new RestoreManager();
				RestorerItemFailedEventHandler failed = delegate(object sender, RestorerItemFailedEventArgs e)
				{
					restoreErrorNotify(e.ItemPath, e.Exception == null ? "" : e.Exception.Message);
				};
				rm.RestoreItemFailed += failed;
				rm.CreateDirectoryFailed += failed;
				rm.ExRestore(strRestorePath, this, overwrite ? RestoreMode.Overwrite : RestoreMode.Append);
				_restoreSuccess = true;
			}
			catch(ThreadAbortException)
			{
				restoreErrorNotify(strRestorePath, "Restore cancelled");
				Thread.ResetAbort();
			}
			catch(Exception ex)
			{
				restoreErrorNotify(strRestorePath, ex.Message);
			}
		}

		public void cancelRestore()
		{
			if(_restoreRunning && _worker != null)
				_worker.Abort();
		}

		#endregion
	}
}
