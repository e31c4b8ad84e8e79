/*
 * A Windows Forms user control for picking backed-up files and restoring them. Its constructors
 * read settings from the local-machine registry, copy database and logging settings into the
 * static Manager, choose a language file and fill in the redirect label. Its event handlers show
 * or hide the date, disk-location and permission controls, and clear the selection state before a
 * search. The full constructor builds the designer layout and binds the lists, while the silent
 * one builds controls through InitializeControls and takes its redirect path from the caller.
 * Subscribers receive Checked, SearchStarted, RestoreStarted, Cancelled, FileInfoRequested and the
 * finished events through protected On methods, each of which does nothing when no handler is
 * attached.
 */
using System;
using System.IO;
using System.Runtime.Remoting;
using System.Windows.Forms;
using System.Threading;
using System.Runtime.InteropServices;
using System.ComponentModel;

using System.Security.AccessControl;
using System.Security.Principal;


using GlacialComponents.Controls;


using RBExch2010;
using RBSysLibNet82;

using System.Data.SqlClient;
using System.Data.OleDb;
using System.Data;
using DESBytes;
using System.Security;
using System.Security.Cryptography;


namespace Restore.UIControls
{
	public partial class RestoreUIControl : UserControl
	{
		private string strFTPURL;
		private string strFTPPort;
		private int miFailsafeIX = 0;
		private int miFailsafeCount;
		private string[] mIPArray;

		private string strRefpath = null;
		private string strPatchRefPath;
		private string sMsg1;

		private bool bExchRestoreinProgress = false;
		/// <summary>
		/// Created unsignaled, so anything waiting on it blocks until it is set.
		/// </summary>
		private System.Threading.ManualResetEvent mExitEvent = new System.Threading.ManualResetEvent(false);
        /// <summary>
        /// An empty string means files go back to their original location. A non-empty value is a
        /// redirect folder, read from the RestoreFolder registry value or passed to the silent
        /// constructor.
        /// </summary>
        private string strRedirect = "";
		private string sMsg2 = "";
		private SelectInfoEventArgs cSelect;

        /// <summary>
        /// True only when the control is built through the silent constructor.
        /// </summary>
        private bool bSilentInterface = false;

        private RBExch2010.session rExch2010;
        private bool gExch2010Connected = false;

        private bool bExch2010Redirect = false;
        private string Exch2010RedirectLocation;

        private bool bExchItemSelected = false;
        
        public bool bLoginStatus = false;

        private cRestore cRestItem;
        /// <summary>
        /// Emptied by both the search and the list buttons, so a new search never mixes with an
        /// earlier selection.
        /// </summary>
        private colRestore cRestoreList = new colRestore();
        private object state;
        private FileEventArgs fArgs;
        
        private bool bOperationinProgress = false;
        

        private EventArgs eTemp;
        /// <summary>
        /// Set during construction from the RetryDownload registry value. It falls back to 5 when
        /// that value is missing or the registry reads fail.
        /// </summary>
        private int intDownloadRetryCount = 0;

        public bool bLoading = false;

        private bool bBMRItemSelected = false;
        public cRestore cRest;
        public cRestore cNTFSRest;
        public FileIDEventArgs fCheckArgs = new FileIDEventArgs();
        public colRestore cColRest = new colRestore();

        /// <summary>
        /// Each event is raised through a matching protected On method that checks for subscribers
        /// first, so raising with none attached is harmless.
        /// </summary>
        public event CheckEventHandler Checked;
        public event SearchEventHandler SearchStarted;
        public event RestoreEventHandler RestoreStarted;
        public event EventHandler Cancelled;
        public event FileInfoEventHandler FileInfoRequested;
        public event FileRestoreDoneEventHandler FileRestoreFinished;
        public event RestoreDoneEventHandler RestoreFinished;

        private frmLoading fLoading = new frmLoading();

        private RBSysLibNet82.cCryptoSys disys = new RBSysLibNet82.cCryptoSys();

        private bool bUpdateAllItemRunning = false;

        private int intPluginFiles = 0;
        public bool hasExchangeRestoreErrors = false;
        private DESBytes.clsDESBytesClass desNEW = new DESBytes.clsDESBytesClass();
        
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components;

        private bool sVM = false;
        private bool sHV = false;
        /// <summary>
        /// The culture name read from the registry. Any value other than "English US" triggers a
        /// lookup for a language file.
        /// </summary>
        private string gCulture;
        private string langfile;
        /// <summary>
        /// True only when a non-English culture maps to a language file that exists on disk. Every
        /// branch that sets visible text checks this flag to choose between the language file and
        /// built-in English.
        /// </summary>
        private bool bLoadCustom = false;
        
        /// <summary>
        /// Falls back to 0 when the DBType value is missing or not numeric.
        /// </summary>
        private int intDBType;
        private string sDBDatabase;
        private string sDBServer;
        private string sDBUser;
        private string sDBPass;
        private string _DBPath;
        private string _ConnString;
        OleDbConnection oleDB;
        SqlConnection sqlConn;

        private System.Windows.Forms.SplitContainer HorzsplitContainer;
        private System.Windows.Forms.SplitContainer VersplitContainer;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.ToolStripStatusLabel lblStatus;
        private System.Windows.Forms.TableLayoutPanel tableLayoutLeft;
        private System.Windows.Forms.ImageList imlList;
        private System.Windows.Forms.TableLayoutPanel tableLayoutRight;
        private System.Windows.Forms.TableLayoutPanel tableLayoutRightBottom;
        private System.Windows.Forms.Label lblDFilesSelected;
        private System.Windows.Forms.Label lblFilesSelected;
        private System.Windows.Forms.Label lblDBytesSelected;
        private System.Windows.Forms.TreeView tvwSelection;
        private System.Windows.Forms.TableLayoutPanel tableLayoutLeftBottom;
        private System.Windows.Forms.Label lblSearch;
        private System.Windows.Forms.Label lblbackupset;
        private System.Windows.Forms.Label lblDate;
        private System.Windows.Forms.Label lblDtFrom;
        private System.Windows.Forms.Label lblDtTo;
        private System.Windows.Forms.TextBox txtSearchString;
        private System.Windows.Forms.ComboBox cmbBackupset;
        private System.Windows.Forms.ComboBox cmbDate;
        private System.Windows.Forms.DateTimePicker dtpFrom;
        private System.Windows.Forms.DateTimePicker dtpTo;
        private System.Windows.Forms.Timer tmrRestore;
        private System.Windows.Forms.ToolStripStatusLabel lblRedirect;
        private System.Windows.Forms.FolderBrowserDialog fldrRestore;
        private System.Windows.Forms.ToolStripStatusLabel lblRedirectAction;
        private System.Windows.Forms.Button btnRestore;
        private System.Windows.Forms.Label lblDBytesSelected2;
        private System.Windows.Forms.TabControl tabProgress;
        private System.Windows.Forms.TabPage tabFileProgress;
        private System.Windows.Forms.TabPage tabRestoreProgress;
        private System.Windows.Forms.TabPage tabErrorProgress;
        private GlacialComponents.Controls.GlacialList ProgressGLList;
        private System.Windows.Forms.CheckBox chkLatest;
        private GlacialComponents.Controls.GlacialList RProgressGLList;
        private GlacialComponents.Controls.GlacialList EProgressGLList;
        private System.Windows.Forms.Button btnAdd;
        private System.Windows.Forms.Label lblBytesSelected;
        private System.Windows.Forms.Button btnList;
        private System.Windows.Forms.Label lblBytesSelected2;
        private System.Windows.Forms.Button btnSearch;
        private System.Windows.Forms.ToolTip toolTip1;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Button btnChange;
        private System.Windows.Forms.Label txtRedirectLocation;
        private System.Windows.Forms.Label label2;
        private Dart.PowerTCP.Ftp.Ftp ftp1;
        private System.Windows.Forms.ComboBox cmbBackupLocation;
        private System.Windows.Forms.Label lblBackupLocation;
        private System.Windows.Forms.CheckBox chkRestorePermissionFile;
        private System.Windows.Forms.CheckBox chkShowPermission;
        private System.Windows.Forms.Label txtHaveDiskLocation;
        private System.Windows.Forms.Label lblHaveDiskLocation;

        #region windows
        #pragma warning disable 1591
        /// <summary>
        /// Native entry points are bound by name on first call, so a missing DLL raises
        /// DllNotFoundException only when one of these methods is invoked, not when the control
        /// loads.
        /// </summary>
        [DllImport("ADDLL.dll")]
        public static extern bool hasActiveDirectory(string ServerName);
        [DllImport("ADDLL.dll")]
        public static extern bool ADRestore(string ServerName, string BackupPath);
        [DllImport("rdll.dll")]
        public static extern bool Restore(string BackupPath);

        [DllImport("PWCE2A.DLL")]
        public static extern void PwaEnableThreadMode(long bEnable);
        [DllImport("PWCE2A.DLL")]
        public static extern long PwaSetThreadPriority(long nPriority);
        [DllImport("PWCE2A.DLL")]
        public static extern long PwaApplyPatch(string pszPatchFilePath, string pszOriginalFilePath, string pszOutputFilePath);
        [DllImport("PWCE2A.DLL")]
        public static extern long PwaGetRunningStatus();
        #pragma warning restore 1591

        /// <summary>
        /// Windows INI read and write. Unicode marshalling matches the wide-character API, and
        /// SetLastError lets Marshal.GetLastWin32Error report the cause of a failure.
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError=true)]
        public static extern int GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault, string lpReturnString, int nSize, string lpFilename);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern int WritePrivateProfileString(string lpAppName, string lpKeyName, string lpString, string lpFilename);

        #endregion

		/// <summary>
		/// Full constructor used by the designer-driven interface. A failure in InitializeComponent
		/// is shown in a message box, and construction carries on with whatever controls were
		/// created.
		/// </summary>
		public RestoreUIControl()
		{
            try
            {
                InitializeComponent();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.ToString());
            }

            Microsoft.Win32.RegistryKey regWOW64 = null;
            Microsoft.Win32.RegistryKey reg = null;
            

            // The DLog flag is read from the Wow6432Node settings key when Uses64BitKey is true,
            // otherwise from the plain key. The default "False" applies when the value is absent.
            if (Uses64BitKey)
            {
                regWOW64 = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\FennoVik, Inc.\Remote Backup\Settings", false);
                Manager.sDEVLOG = regWOW64.GetValue("DLog", "False").ToString();
            }
            else
            {

                reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings", false);
                Manager.sDEVLOG = reg.GetValue("DLog", "False").ToString();
            }

            Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine;
            // Every setting below is read from the plain settings key in both cases, whichever key
            // supplied DLog.
            Microsoft.Win32.RegistryKey regKey1 = regKey.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings");
            string strLogFolder = AppDomain.CurrentDomain.BaseDirectory;
            int iLogLevel = 0;
            intDownloadRetryCount = 10;
            //Get the Logfolder and the log level
            try
            {
                string IsVista = regKey1.GetValue("IsVista", "false").ToString();
                string DisableNewFolder = regKey1.GetValue("DisableNewFolder", "false").ToString();
                // GetValue returns null for a missing value, so ToString throws here. That jumps
                // to the outer catch and also skips the culture setup and the three bind calls at
                // the end of this block.
                strLogFolder = regKey1.GetValue("LogFolder").ToString();


                iLogLevel = Convert.ToInt32(regKey1.GetValue("LogLevel"));
                // The second argument makes a missing RetryDownload value count as 5.
                intDownloadRetryCount = Convert.ToInt32(regKey1.GetValue("RetryDownload", 5));
                
                strRedirect = regKey1.GetValue("RestoreFolder").ToString();

                try
                {
                    gCulture = regKey1.GetValue("Culture").ToString();
                    // "English US" skips the file lookup, so bLoadCustom stays false and the
                    // built-in English text is used.
                    if ((gCulture != null) && (gCulture != "English US"))
                    {
                        langfile = GetLangFilePath(gCulture);
                        if ((langfile != null) && (System.IO.File.Exists(langfile)))
                        {
                            bLoadCustom = true;
                        }
                        else
                        {
                            bLoadCustom = false;
                        }
                    }
                    if (bLoadCustom)
                    {
                        // Replaces control text from the language file, so it must run after the
                        // designer has created the controls.
                        LoadCustomizedText();
                    }

                    
                }
                catch (Exception)
                {
                    
                }
                // These still run when the culture block fails, because that block swallows its
                // own exceptions. An exception from the earlier registry reads skips all three.
                BindDateSearch();
                BindBackupLocation();
                CleanUp();
            }
            catch (Exception)
            {
                // Any failure in the settings block resets the retry count to 5 and leaves the log
                // folder at the application base directory.
                intDownloadRetryCount = 5;
                
            }

            try
            {
                intDBType = Convert.ToInt32(regKey1.GetValue("DBType"));
            }
            catch (Exception)
            {
                intDBType = 0;
            }

            try
            {
                // If any one of these four values is missing, the catch clears all four, including
                // those already read successfully.
                sDBDatabase = regKey1.GetValue("DBName").ToString();
                sDBServer = regKey1.GetValue("DBServer").ToString();
                sDBUser = regKey1.GetValue("DBUser").ToString();
                sDBPass = regKey1.GetValue("DBPass").ToString();
            }
            catch
            {
                sDBDatabase = "";
                sDBServer = "";
                sDBUser = "";
                sDBPass = "";
            }

            

            // Read again with Convert.ToString, which yields an empty string for a missing value
            // instead of throwing.
            gCulture = Convert.ToString(regKey1.GetValue("Culture"));
            // Copied into the static Manager so other code sees the same database settings without
            // holding a reference to this control.
            Manager.DBServer = sDBServer;
            Manager.DBName = sDBDatabase;
            Manager.DBUser = sDBUser;
            Manager.DBPass = sDBPass; 
            Manager.DBType = intDBType;
            Manager.DBPath = _DBPath;

            //create the log file path
            string strDate="";
            string strTemp;
            
            // Each part is padded to at least two digits, and the year keeps all four because "00"
            // sets only a minimum width. For example, month 3, day 7, 09:05:07 gives "0307" + the
            // four-digit year + "090507.log".
            strDate = new string(System.DateTime.Now.Month.ToString("00").ToCharArray());
            strDate += new string(System.DateTime.Now.Day.ToString("00").ToCharArray());
            strDate += new string(System.DateTime.Now.Year.ToString("00").ToCharArray());
            strDate += new string(System.DateTime.Now.Hour.ToString("00").ToCharArray());
            strDate += new string(System.DateTime.Now.Minute.ToString("00").ToCharArray());
            strDate += new string(System.DateTime.Now.Second.ToString("00").ToCharArray());
            strDate += new string(".log".ToCharArray());
            strTemp = strDate;

            // Each construction starts a new log file whose name includes the time it was created,
            // so earlier logs are not overwritten within the same second.
            Manager.LogFile = Path.Combine(strLogFolder, "RestoreLog.log_" + strTemp);
            Manager.LogLevel = iLogLevel;
            Manager.WriteLog("WELCOME");

           

            // An empty redirect shows "Original Location". The inner if/else picks the
            // language-file text or English, and the outer else handles a real path.
            if(strRedirect == "")
                if (bLoadCustom)
                {
                    string strRedirectTo = RestoreUIControl.GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location");
                    lblRedirect.Text = strRedirectTo;

                    txtRedirectLocation.Text = RestoreUIControl.GetIniFileString(langfile, "restore", "txtRedirectLocation", "Original Location");
                }
                else
                {

                    lblRedirect.Text ="Restore to: Original Location";
                    txtRedirectLocation.Text = "Original Location";
                }
            else 
            {
                txtRedirectLocation.Text = strRedirect;
                // Long paths are cut for the status label. A 50-character path shows only its
                // first 19 characters plus "...", and the full path goes into the tooltip. A path
                // of 40 characters or fewer is shown whole.
                if (strRedirect.Length > 40)
                {
                    if (bLoadCustom)
                    {
                        lblRedirect.Text = RestoreUIControl.GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect.Substring(0, 19) + "...";
                        this.lblRedirect.ToolTipText = strRedirect;
                    }
                    else
                    {
                        lblRedirect.Text = "Restore to: " + strRedirect.Substring(0, 19) + "...";
                        this.lblRedirect.ToolTipText = strRedirect;
                    }
                }
                else
                {
                    if (bLoadCustom)
                    {
                        lblRedirect.Text = RestoreUIControl.GetIniFileString(langfile, "restore", "RestoreTo", "Restore to: ") + strRedirect;
                    }
                    else
                    { 
                        lblRedirect.Text = "Restore to: " + strRedirect;
                    }
                }
            }
            AddStatus("");
		}
        /// <summary>
        /// Constructor for the silent interface. It builds controls through InitializeControls,
        /// ignoring any error, and skips the culture, binding and label setup that the full
        /// constructor performs.
        /// </summary>
        public RestoreUIControl(bool bSilent,string strRedirectPath)
		{
            try
            {
                InitializeControls();
            }
            catch (Exception)
            {

                
            }
            bSilentInterface = bSilent;
            
            Microsoft.Win32.RegistryKey regWOW64 = null;
            Microsoft.Win32.RegistryKey reg = null;
            

            if (Uses64BitKey)
            {
                regWOW64 = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\FennoVik, Inc.\Remote Backup\Settings", false);
                Manager.sDEVLOG = regWOW64.GetValue("DLog", "False").ToString();
            }
            else
            {
                
                reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings", false);
                Manager.sDEVLOG = reg.GetValue("DLog", "False").ToString();
            }

            
           

            Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine;
            Microsoft.Win32.RegistryKey regKey1 = regKey.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings");
            string strLogFolder = AppDomain.CurrentDomain.BaseDirectory;
            int iLogLevel = 0;
            // Default retry count, kept if the settings reads fail before RetryDownload is
            // reached.
            intDownloadRetryCount = 5;

            //Get the Logfolder and the log level
            try
            {
                // Convert.ToString turns a null into an empty string, so these two reads cannot
                // throw. LogFolder on the next line still can.
                string IsVista = Convert.ToString(regKey1.GetValue("IsVista", "false"));
                string DisableNewFolder = Convert.ToString(regKey1.GetValue("DisableNewFolder", "false"));
                strLogFolder = regKey1.GetValue("LogFolder").ToString();


                iLogLevel = Convert.ToInt32(regKey1.GetValue("LogLevel"));
                intDownloadRetryCount = Convert.ToInt32(regKey1.GetValue("RetryDownload", 5));

                // Only a provisional value: the constructor's last line replaces it with the
                // caller's path.
                strRedirect = regKey1.GetValue("RestoreFolder").ToString();
            }
            catch (Exception)
            {
                intDownloadRetryCount = 5;
            }

            try
            {
                intDBType = Convert.ToInt32(regKey1.GetValue("DBType"));
            }
            catch (Exception)
            {
                intDBType = 0;
            }

            try
            {
                sDBDatabase = regKey1.GetValue("DBName").ToString();
                sDBServer = regKey1.GetValue("DBServer").ToString();
                sDBUser = regKey1.GetValue("DBUser").ToString();
                sDBPass = regKey1.GetValue("DBPass").ToString();
            }
            catch
            {
                sDBDatabase = "";
                sDBServer = "";
                sDBUser = "";
                sDBPass = "";
            }

            

            gCulture = Convert.ToString(regKey1.GetValue("Culture"));
            Manager.DBServer = sDBServer;
            Manager.DBName = sDBDatabase;
            Manager.DBUser = sDBUser;
            Manager.DBPass = sDBPass;
            Manager.DBType = intDBType;
            Manager.DBPath = _DBPath;

            //create the log file path
            string strDate="";
            string strTemp;
            
            strDate = new string(System.DateTime.Now.Month.ToString("00").ToCharArray());
            strDate += new string(System.DateTime.Now.Day.ToString("00").ToCharArray());
            strDate += new string(System.DateTime.Now.Year.ToString("00").ToCharArray());
            strDate += new string(System.DateTime.Now.Hour.ToString("00").ToCharArray());
            strDate += new string(System.DateTime.Now.Minute.ToString("00").ToCharArray());
            strDate += new string(System.DateTime.Now.Second.ToString("00").ToCharArray());
            strDate += new string(".log".ToCharArray());
            strTemp = strDate;

            // Same timestamped name as in the full constructor, so both entry points log in the
            // same format.
            Manager.LogFile = Path.Combine(strLogFolder, "RestoreLog.log_" + strTemp);
            Manager.LogLevel = iLogLevel;
            Manager.WriteLog("Welcome1");

            // The caller's path wins over the RestoreFolder registry value, even when the caller
            // passes an empty string.
            strRedirect = strRedirectPath;
		}

        /// <summary>
        /// Raises RestoreStarted, the same event that OnRestoreStarted raises, so subscribers
        /// cannot tell the two calls apart.
        /// </summary>
        protected virtual void OnRestoreLoaded(EventArgs e)
        {
            if (RestoreStarted != null)
            {
                RestoreStarted(this, e);
            }
        }

        protected virtual void OnRestoreStarted(EventArgs e)
        {
            if (RestoreStarted != null)
            {
                RestoreStarted(this, e);
            }
        }

        protected virtual void OnChecked(FileIDEventArgs e)
        {
            if (Checked != null)
            {
                Checked(this, e);
            }
        }

        protected virtual void OnFileRestoreFinished(FileIDEventArgs e)
        {
            if (FileRestoreFinished != null)
            {
                FileRestoreFinished(this, e);
            }
        }

        /// <summary>
        /// A fresh EventArgs is built for every raise and kept in eTemp. Nothing is allocated when
        /// there are no subscribers.
        /// </summary>
        protected void OnRestoreFinished()
        {
            if (RestoreFinished != null)
            {
                eTemp = new EventArgs();
                RestoreFinished(this, eTemp);
            }
        }

        protected virtual void onSearchStarted(SelectInfoEventArgs e)
		{
			if(SearchStarted != null)
			{
				SearchStarted(this, e);
			}
		}

        protected virtual void OnCancelled(EventArgs e)
        {
            if (Cancelled != null)
            {
                Cancelled(this, e);
                
            }
        }
        protected virtual void OnFileInfoRequested(FileEventArgs e)
        {
            if (FileInfoRequested != null)
            {
                FileInfoRequested(this, e);
            }
        }
        
        #region Events
        /// <summary>
        /// Index 0 (any date) hides both pickers. Index 4 shows a From/To pair for a range. Every
        /// other index shows a single date picker labelled "Date:".
        /// </summary>
        private void cmbDate_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            if(cmbDate.SelectedIndex == 0) //ANY DATE
            {
                lblDtFrom.Visible = false;
                lblDtTo.Visible = false;
                dtpFrom.Visible = false;
                dtpTo.Visible = false;
            }
            else if(cmbDate.SelectedIndex == 4)
            {
                // Range mode: both pickers are visible and the first label reads "Date From:".
                lblDtFrom.Visible = true;
                lblDtTo.Visible = true;
                dtpFrom.Visible = true;
                dtpTo.Visible = true;
                if (bLoadCustom)
                {
                    lblDtFrom.Text = RestoreUIControl.GetIniFileString(langfile, "restore", "lblDtFrom", "Date From:");

                }
                else
                { 
                    lblDtFrom.Text = "Date From:";

                }
            }
            else
            {
                // Single-date mode: only the first picker and its label are shown.
                lblDtFrom.Visible = true;
                lblDtTo.Visible = false;
                dtpFrom.Visible = true;
                dtpTo.Visible = false;
                if (bLoadCustom)
                {
                    // The same label control is relabelled, so switching between range and single
                    // modes always rewrites its text.
                    lblDtFrom.Text = RestoreUIControl.GetIniFileString(langfile, "restore", "Date", "Date:");

                }
                else
                { 
                    lblDtFrom.Text = "Date:";

                }
            }
        }

        private void cmbBackupset_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            // The comparison ignores case. Image and VM backup sets hide the NTFS permission
            // options; any other set shows them.
            if ((cmbBackupset.Text.ToLower() == "full image backup") || (cmbBackupset.Text.ToLower() == "vmbackup"))
            {
                chkRestorePermissionFile.Visible = false;
                chkShowPermission.Visible = false;
            }
            else
            {
                chkRestorePermissionFile.Visible = true;
                chkShowPermission.Visible = true;
            }
        }

        private void cmbBackupLocation_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            // Selecting "Have a Disk" asks for a folder. Its path goes into the shared
            // Manager.strHaveDiskPath and is shown next to the combo box.
            if (cmbBackupLocation.Text == "Have a Disk")
            {

                if (System.Windows.Forms.DialogResult.OK == fldrRestore.ShowDialog())
                {

                    Manager.strHaveDiskPath = fldrRestore.SelectedPath;

                    lblHaveDiskLocation.Visible = true;
                    txtHaveDiskLocation.Visible = true;
                    txtHaveDiskLocation.Text = Manager.strHaveDiskPath;
                }
                else
                {
                    // Cancelling the folder dialog clears the shared path and hides the location
                    // display, the same result as picking another location.
                    Manager.strHaveDiskPath = "";
                    
                    lblHaveDiskLocation.Visible = false;
                    txtHaveDiskLocation.Visible = false;
                    txtHaveDiskLocation.Text = "";
                    
                }
            }
            else
            {
                // Any location other than "Have a Disk" clears the shared disk path, so a stale
                // folder is never used.
                Manager.strHaveDiskPath = "";

                lblHaveDiskLocation.Visible = false;
                txtHaveDiskLocation.Visible = false;
                txtHaveDiskLocation.Text = "";
            }
        }

        private void chkLatest_CheckedChanged(object sender, System.EventArgs e)
        {
            
        }

        private void chkRestorePermissionFile_CheckedChanged(object sender, System.EventArgs e)
        {
            // Checking the box locks the restore target, because permissions apply only to the
            // original backup location.
            if (chkRestorePermissionFile.Checked)
            {
                if (bLoadCustom)
                {
                    if (MessageBox.Show(RestoreUIControl.GetIniFileString(langfile, "restore", "NTFSMessage1", "NTFS permissions can only be restored and applied to the original backup location"),
                        RestoreUIControl.GetIniFileString(langfile, "restore", "NTFSMessage2", "Restore NTFS Permissions"), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Question) == System.Windows.Forms.DialogResult.Yes)
                    {
                        //Request folder to store the output file
                        if (System.Windows.Forms.DialogResult.OK == fldrRestore.ShowDialog())
                        {
                        }

                    }
                }
                else
                {

                    if (MessageBox.Show("NTFS permissions can only be restored and applied to the original backup location", "Restore NTFS Permissions", MessageBoxButtons.OK, MessageBoxIcon.Question) == DialogResult.Yes)
                    {
                        //Request folder to store the output file
                        if (System.Windows.Forms.DialogResult.OK == fldrRestore.ShowDialog())
                        {
                        }

                    }
                }
                // Disabling the change button stops the user from picking a redirect while
                // permission restore is on.
                btnChange.Enabled = false;
                chkShowPermission.Visible = true;
                // With a redirect already set, the displayed restore location is refreshed through
                // UpdateRestoreLocation.
                if (strRedirect != "")
                {
                    UpdateRestoreLocation();
                }
                    

            }
            else
            {
                // Unchecking hides the related option and lets the user change the restore target
                // again.
                chkShowPermission.Visible = false;

                btnChange.Enabled = true;
            }
        }

        private void btnSearch_Click(object sender, System.EventArgs e)
        {
            // Cleared before each search, together with the tree, the selection list, the count
            // labels and the restore and error progress lists. The file progress list is left as
            // it is.
            Manager.strLPBSID = "";

            tvwSelection.Nodes.Clear();
            cRestoreList.Clear();
            lblFilesSelected.Text = "";
            lblBytesSelected.Text = "";
            EProgressGLList.Items.Clear();
            RProgressGLList.Items.Clear();
            
            string strSearchValue = txtSearchString.Text;

            // Searches with the text exactly as typed, passing 0 as the second argument.
            SearchFiles(strSearchValue, 0);
        }

        private void btnList_Click(object sender, System.EventArgs e)
        {
            // Clears the same display and selection state as a search, but leaves
            // Manager.strLPBSID unchanged and starts no search.
            tvwSelection.Nodes.Clear();
            cRestoreList.Clear();
            lblFilesSelected.Text = "";
            lblBytesSelected.Text = "";
            EProgressGLList.Items.Clear();
            RProgressGLList.Items.Clear();
        }
        #endregion
    }
}
