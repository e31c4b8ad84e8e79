/*
 * Hosts the form for choosing files to restore or delete. It reads database, culture and
 * backup-set settings from the Settings registry key under HKLM into its fields and into Manager,
 * builds either a Jet OLE DB or a SQL Server connection string, and answers the embedded
 * RestoreUIControl's events with catalog data. The default constructor builds the full form, while
 * the silent constructor calls InitializeControls instead and goes straight to InitiateConnection
 * and AddMarkedFilestoRestore. When the control loads, it fills in the backup sets and date
 * bounds. If files are already marked, it shows a Yes/No prompt whose button captions are replaced
 * by a hook on this thread. Titles and prompts come from a per-culture INI file read through the
 * Win32 profile-string API, with English defaults.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;
using System.Collections;
using Microsoft.Win32;
using System.IO;
using System.Data.OleDb;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using Dart.PowerTCP.Ftp;
using Restore.UIControls;

namespace JalriLin
{
  public partial class jalriLin : System.Windows.Forms.Form
     {

        #region Methods and variables

        /*
         * Declare the variables used to establish database connection.
         */
        private SqlConnection sqlConn;
        /// <summary>
        /// Shared connections opened by InitiateConnection: oleDB when Manager.DBType is the
        /// MSAccess value and sqlConn when it is MSSQLServer, so at most one is opened per call.
        /// DeleteQuery closes whichever one matches when its own query fails.
        /// </summary>
        private OleDbConnection oleDB;

        /*
         * Declare Database paths.
         */
        public string _DBPath;
        /// <summary>
        /// Cached connection string. getConnection and getSQLConnection build one only while this
        /// is null, so they keep a value set through ConnectionString. InitiateConnection replaces
        /// it whenever Manager.DBType is 1, or when it is not 1 and intDBType is 0.
        /// </summary>
        private string _ConnString;
        /// <summary>
        /// Filled once by getPatchRefPath and reused afterwards.
        /// </summary>
        private string _sPatchRefPath;
        private string _sRefPath;

        /// <summary>
        /// Backup set identifier used to preselect a set in the control. The constructors replace
        /// this default with the BackupSet registry value, and RBrestoreUI_Load skips preselection
        /// when it ends up null or empty.
        /// </summary>
        public string defBackupSet = "0";
        private bool bResumeRestore;
        /// <summary>
        /// When true, connection errors go to the log instead of message boxes, and file
        /// information is pushed with UpdateFileInformation rather than UpdateFileDelegate.
        /// </summary>
        private bool bSilentInterface;
        private bool bRestoreFinished;
        /// <summary>
        /// Chooses delete wording over restore wording for titles and the resume prompt. Every
        /// constructor shown and RBrestoreUI_Load set it to true before the checks, so the restore
        /// branches run only when it is false.
        /// </summary>
        private bool bSwitchDelete = true;
        /// <summary>
        /// Database type from the DBType registry value: 0 selects the Jet OLE DB string for the
        /// .mdb file and 1 selects a SQL Server string. A missing value converts to 0.
        /// </summary>
        private int intDBType;

        private string sDBDatabase;
        private string sDBServer;
        private string sDBUser;
        private string sDBPass;

        /// <summary>
        /// Culture name from the registry. The value English US means the built-in English text is
        /// used and no language file is looked up.
        /// </summary>
        private string gCulture;
        /// <summary>
        /// Full path of the culture INI file, or null or empty when none was found. It is passed as
        /// the file to GetIniFileString for every localized string.
        /// </summary>
        private string langfile;
        /// <summary>
        /// Message text and caption for the resume prompt shown in RBrestoreUI_Load.
        /// </summary>
        private string sMsg1;
        private string sMsg2 = "";

        /// <summary>
        /// Set true only when a non-English culture has an existing INI file. It decides whether
        /// the resume prompt reads its texts from that file or uses fixed English.
        /// </summary>
        private bool bLoadCustom;

        private System.ComponentModel.IContainer components;
        private Dart.PowerTCP.Ftp.Ftp ftp1;
        /// <summary>
        /// Embedded control that lists backup sets and files; this form handles its Load,
        /// FileInfoRequested and Cancel events.
        /// </summary>
        private RestoreUIControl RBrestoreUI;

        // hook procedure 
        private static HookProc dlgHookProc;

        // WM_CBT notification code 
        const long WH_CBT = 5;

        // CBT notification code 
        const long HCBT_ACTIVATE = 5;

        // WPARAM parameter of the WM_SETTEXT message 
        // (index of the button in message box) 
        const int ID_BUT_OK = 1;
        /// <summary>
        /// These IDs are the standard Windows dialog item IDs that a MessageBox gives its OK
        /// through No buttons.
        /// </summary>
        const int ID_BUT_CANCEL = 2;
        const int ID_BUT_ABORT = 3;
        const int ID_BUT_RETRY = 4;
        const int ID_BUT_IGNORE = 5;
        const int ID_BUT_YES = 6;
        const int ID_BUT_NO = 7;

        /// <summary>
        /// Captions that DialogHookProc writes over the matching buttons. Only BUT_YES and BUT_NO
        /// are given text in this class; the rest stay empty.
        /// </summary>
        private string BUT_OK = "";
        private string BUT_CANCEL = "";
        private string BUT_ABORT = "";
        private string BUT_RETRY = "";
        private string BUT_IGNORE = "";
        private string BUT_YES = "";
        private string BUT_NO = "";

        /// <summary>
        /// Reads a value from an INI file into the caller's buffer, copying lpDefault when the
        /// section or key is absent, and returns the number of characters copied.
        /// </summary>
        [DllImport("KERNEL32.DLL",
           EntryPoint = "GetPrivateProfileStringW", ExactSpelling = true,
           CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern int GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault, string lpReturnString, int nSize, string lpFilename);

        [DllImport("KERNEL32.DLL",
           EntryPoint = "WritePrivateProfileStringW", ExactSpelling = true,
           CharSet = CharSet.Unicode, SetLastError = true)]
        public static extern int WritePrivateProfileString(string lpAppName, string lpKeyName, string lpString, string lpFilename);


        /// <summary>
        /// Hooks are installed for this thread only, so the message box must be shown on the same
        /// thread that called SetWindowsHookEx.
        /// </summary>
        [DllImport("kernel32.dll")]
        private static extern UInt32 GetCurrentThreadId();

        /// <summary>
        /// Passes each hook event on to the next hook in the chain; the hook procedure returns its
        /// result.
        /// </summary>
        [DllImport("user32.dll",
        CharSet = CharSet.Auto, CallingConvention = CallingConvention.StdCall)]
        static extern int CallNextHookEx(int idHook,
           int nCode, IntPtr wParam, IntPtr lParam);

        [DllImport("user32.dll", CharSet = CharSet.Auto,
        CallingConvention = CallingConvention.StdCall)]
        private static extern bool UnhookWindowsHookEx(int idHook);

        /// <summary>
        /// The returned hook handle is kept in _hook, which both UnhookWindowsHookEx and
        /// CallNextHookEx need.
        /// </summary>
        [DllImport("user32.dll",
        CharSet = CharSet.Auto, CallingConvention = CallingConvention.StdCall)]
        private static extern int SetWindowsHookEx(int idHook,
           HookProc lpfn, IntPtr hInstance, int threadId);

        /// <summary>
        /// Sets the text of a dialog's child item by its ID, and returns false when the dialog has
        /// no item with that ID.
        /// </summary>
        [DllImport("user32.dll")]
        private static extern bool SetDlgItemText(IntPtr hWnd,
           int nIDDlgItem, string lpString);

        /// <summary>
        /// Builds the full form, then loads settings from the registry. Convert.ToString turns a
        /// missing value into an empty string, so missing names do not stop the copy into Manager.
        /// A missing key or ClientDB value throws, and the outer catch skips everything after it.
        /// The title is set outside the try, so it is still applied after such a failure, using the
        /// culture file when one was found.
        /// </summary>
        public jalriLin()
        {
            InitializeComponent();

            // OpenSubKey returns null when the key is missing; each later GetValue call then
            // throws and is caught below.
            RegistryKey hklmReg = Microsoft.Win32.Registry.LocalMachine;
            RegistryKey hklmRemoteBackup = hklmReg.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings");

            try
            {
                try
                {
                    // Whatever DLog holds, DevLog ends as TRUE, both here and in the catch.
                    Manager.DevLog = Convert.ToString(hklmRemoteBackup.GetValue("DLog"));
                    Manager.DevLog = Manager.DevLog.ToUpper();
                    Manager.DevLog = "TRUE";
                }
                catch (Exception)
                {
                    Manager.DevLog = "TRUE";
                }
                Manager.WriteLog("calling jalriLin()...");
                Manager.WriteLog("DEVEOPMENT-LOG ENABLED(Control).");

                bSwitchDelete = true;

                /*
                 * Read the Database Path from Registry.
                 */
                string strLocalDBPath = hklmRemoteBackup.GetValue("ClientDB").ToString();
                // Example: a ClientDB value of C:\Data gives C:\Data\backup.mdb. The same folder
                // is searched for rbicon.ico and holds the Culture folder read by GetLangFilePath.
                _DBPath = Path.Combine(strLocalDBPath, "backup.mdb");

                /*
                 * Add icon to Main Form.
                 */
                if (System.IO.File.Exists(System.IO.Path.Combine(strLocalDBPath, "rbicon.ico")))
                {
                    System.Drawing.Icon ic = new System.Drawing.Icon(System.IO.Path.Combine(strLocalDBPath, "rbicon.ico"));
                    this.Icon = ic;
                }


                /*
                 * Read the Database settings from Registry.
                 */
                try
                {
                    // Convert.ToInt32 returns 0 for a missing value; the catch covers text that is
                    // not a number.
                    intDBType = Convert.ToInt32(hklmRemoteBackup.GetValue("DBType"));
                }
                catch (Exception)
                {
                    intDBType = 0;
                }
                // Convert.ToString yields an empty string for a missing value, so these lines do
                // not throw. An empty DBUser later selects integrated security.
                sDBDatabase = Convert.ToString(hklmRemoteBackup.GetValue("DBName"));
                sDBServer = Convert.ToString(hklmRemoteBackup.GetValue("DBServer"));
                sDBUser = Convert.ToString(hklmRemoteBackup.GetValue("DBUser"));
                sDBPass = Convert.ToString(hklmRemoteBackup.GetValue("DBPass"));

                gCulture = Convert.ToString(hklmRemoteBackup.GetValue("Culture"));

                /*
                 * Make a note of all the values in the Manager.
                 */
                Manager.DBName = sDBDatabase;
                Manager.DBServer = sDBServer;
                Manager.DBUser = sDBUser;
                Manager.DBPass = sDBPass;
                Manager.DBPath = _DBPath;
                Manager.DevLog = "TRUE";
                // An empty result makes RBrestoreUI_Load skip choosing a default backup set.
                defBackupSet = Convert.ToString(hklmRemoteBackup.GetValue("BackupSet"));

                // A culture such as German leads to German.ini in the Culture\German folder under
                // the ClientDB folder, and bLoadCustom is true only if that file exists.
                if ((gCulture != null)&&(gCulture!="English US"))
                {
                    langfile = GetLangFilePath(gCulture);
                    if ((langfile != null) && (System.IO.File.Exists(langfile)))
                    {
                        bLoadCustom = true;
                    }
                    else
                        bLoadCustom = false;
                }
            }
            catch (Exception)
            {
            }

            // The English text passed as the default is used whenever the culture file does not
            // supply the Title key.
            if (bSwitchDelete)
                this.Text = GetIniFileString(langfile, "delete", "Title", "Select Files To Delete");
            else
                this.Text = GetIniFileString(langfile, "restore", "Title", "Select Files To Restore");
        }

        /// <summary>
        /// Unlike the default constructor, this one calls ToString on registry values. A missing
        /// value therefore throws, and the catch leaves the remaining Manager settings unset.
        /// Failures outside the inner catches end in the outer catch and are logged.
        /// </summary>
        public jalriLin(bool bSilent, string strRedirectPath)
        {
            string strLocalDBPath = null;
            try
            {
                /*
                 * By default the JalriLin will have the UI elements for the control.
                 * If the Silent = true, the silent dll constructor will be called with the
                 * additional parameter passed.  The Restore process can be started as a silent
                 * process if initiated from a process other than RBClient.exe and if the UI will 
                 * not be displayed.  This is used in The administration web page as restore jobs
                 * can be scheduled by allowing only one file to be selected.  This reduces the 
                 * information that needs to be stored in the backup.mdb for restores scheduled 
                 * using the administration tool.
                 */
                bSwitchDelete = true;
                bSilentInterface = bSilent;
                // Only one of the two initializers runs; the silent path never calls
                // InitializeComponent.
                if (bSilent == true)
                {
                    InitializeControls(bSilent, strRedirectPath);
                }
                else
                {
                    InitializeComponent();
                }
                /*
                 * Read the Database Path from Registry.
                 */
                RegistryKey hklmReg = Microsoft.Win32.Registry.LocalMachine;
                RegistryKey hklmRemoteBackup = hklmReg.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings");
                try
                {
                    // strLocalDBPath stays null if this read fails. In the non-silent case, the
                    // icon's Path.Combine then throws into the outer catch.
                    strLocalDBPath = hklmRemoteBackup.GetValue("ClientDB").ToString();
                    _DBPath = Path.Combine(strLocalDBPath, "backup.mdb");

                    try
                    {
                        // A missing Culture value throws here, and the inner catch skips the
                        // language lookup, leaving bLoadCustom false.
                        gCulture = hklmRemoteBackup.GetValue("Culture").ToString();
                        if ((gCulture != null) && (gCulture != "English US"))
                        {
                            langfile = GetLangFilePath(gCulture);
                            if ((langfile != null) && (System.IO.File.Exists(langfile)))
                            {
                                bLoadCustom = true;
                            }
                            else
                                bLoadCustom = false;
                        }
                        // LoadCustomizedText reads the registry again and sets the form title from
                        // langfile.
                        if (bLoadCustom)
                        {
                            LoadCustomizedText();
                        }
                    }
                    catch (System.Exception)
                    {
                    }

                    /*
                     * Read the Database settings from Registry.
                     */
                    try
                    {
                        intDBType = Convert.ToInt32(hklmRemoteBackup.GetValue("DBType"));
                    }
                    catch (Exception)
                    {
                        intDBType = 0;
                    }
                    // ToString throws on a missing value. An absent DBName, for example, leaves
                    // all four Manager database fields, DBPath and defBackupSet as they were.
                    sDBDatabase = hklmRemoteBackup.GetValue("DBName").ToString();
                    sDBServer = hklmRemoteBackup.GetValue("DBServer").ToString();
                    sDBUser = hklmRemoteBackup.GetValue("DBUser").ToString();
                    sDBPass = hklmRemoteBackup.GetValue("DBPass").ToString();

                    /*
                     * Make a note of all the values in the Manager.
                     */
                    Manager.DBName = sDBDatabase;
                    Manager.DBServer = sDBServer;
                    Manager.DBUser = sDBUser;
                    Manager.DBPass = sDBPass;
                    Manager.DBPath = _DBPath;
                    Manager.DevLog = "TRUE";
                    defBackupSet = Convert.ToString(hklmRemoteBackup.GetValue("BackupSet"));
                }
                catch (Exception)
                {

                }

                try
                {
                    Manager.DevLog = Convert.ToString(hklmRemoteBackup.GetValue("DLog"));
                    Manager.DevLog = Manager.DevLog.ToUpper();
                    Manager.DevLog = "TRUE";
                }
                catch (Exception)
                {
                    Manager.DevLog = "TRUE";
                }

                // Silent mode opens the connection and marks the files here. With a visible form,
                // InitiateConnection runs from RBrestoreUI_Load instead.
                if (bSilent)
                {
                    InitiateConnection();
                    AddMarkedFilestoRestore();
                }
                /*
                 * Add icon to Main Form.
                 */
                else if (System.IO.File.Exists(System.IO.Path.Combine(strLocalDBPath, "rbicon.ico")))
                {
                    System.Drawing.Icon ic = new System.Drawing.Icon(System.IO.Path.Combine(strLocalDBPath, "rbicon.ico"));
                    this.Icon = ic;
                }
            }

            catch (Exception e)
            {
                Manager.WriteLog("ERROR in jalriLin in jalriLin(), Error: " + e.Message, 0);
            }
        }

        /// <summary>
        /// Path of the Access database file. The constructors set it to backup.mdb in the ClientDB
        /// folder, and InitiateConnection overwrites it from Manager.DBPath.
        /// </summary>
        public string DBPath
        {
            get
            {
                return _DBPath;
            }

            set
            {
                _DBPath = value;
            }
        }

        /// <summary>
        /// getConnection and getSQLConnection use a string set here as is, since they build one
        /// only while it is null.
        /// </summary>
        public string ConnectionString
        {
            get
            {
                return _ConnString;
            }

            set
            {
                _ConnString = value;
            }
        }

        /// <summary>
        /// This is the form Load method. When the form loads the method gets called.
        /// Loads the customized text.
        /// </summary>
        private void jalriLin_Load(object sender, EventArgs e)
        {
            // Rereads the culture and retitles the form each time the form loads.
            LoadCustomizedText();
        }

        /// <summary>
        /// This is the Restore UI component eventhandler. This method gets called when more information
        /// regarding files are requested.
        /// </summary>
        private void RBrestoreUI_FileInfoRequested(object sender, FileEventArgs e)
        {
            // fileList stays null when RestoreList is null, and then nothing is sent back to the
            // control.
            cRestore fileList = null;
            cRestore RestoreList = e.RestoreList;

                Manager.WriteLog("CALLING RBrestoreUI_FileInfoRequested()...");
                if (RestoreList != null)
                {

                    // DBType 0 reads through PopulateRestore; any other value uses
                    // PopulateRestore_SQLDB.
                    if (Manager.DBType == 0)
                        fileList = PopulateRestore(RestoreList);
                    else
                        fileList = PopulateRestore_SQLDB(RestoreList);

                    // Silent mode calls UpdateFileInformation directly; with a visible form the
                    // result goes through UpdateFileDelegate.
                    if (bSilentInterface)
                        this.RBrestoreUI.UpdateFileInformation(fileList);
                    else
                        this.RBrestoreUI.UpdateFileDelegate(fileList);
                }
        }

        /// <summary>
        /// This method gets called while loading the RestoreUI control.
        /// Determines the correct set of backupsets to be displayed to the user.
        /// </summary>
        private void RBrestoreUI_Load(object sender, EventArgs e)
        {
            //switching value default
            Manager.WriteLog("RBrestoreUI_Load()...");

            // Forcing true here means the delete wording below is chosen on every load.
            bSwitchDelete = true;


            DateTime FromAccessDate = new DateTime();
            DateTime FromModifyDate = new DateTime();

            /*
             * Add All to the BackupSet names ListBox.
             */

            RBrestoreUI.AddBackupset("All");

            // The connection is opened before the backup set, date and marked-file lookups that
            // follow.
            InitiateConnection();
            ArrayList backupSetNames = getBackupsets();
            // Backup set names follow the All entry added above, in the order getBackupsets
            // returns them.
            for (int j = 0; j < backupSetNames.Count; j++)
            {
                RBrestoreUI.AddBackupset(backupSetNames[j].ToString());
            }

            /*
             * Set the default Backupset as the selected backupset.
             */
            if (!(String.IsNullOrEmpty(defBackupSet)))
            {
                RBrestoreUI.setDefaultBackupSet(getBackupSetName(defBackupSet));
            }

            /*
            * Sets the From and To dates properly 
            * when the Restore control is displayed.
            */
            FromAccessDate = getBackupDate(true);
            // true asks for the access date and false for the modify date, matching the flag
            // passed to FromDate and ToDate.
            FromModifyDate = getBackupDate(false);

            RBrestoreUI.FromDate(FromAccessDate, true);
            RBrestoreUI.FromDate(FromModifyDate, false);

            // Both ends of each range start at the same date, so the initial range covers that
            // single date until the user changes it.
            RBrestoreUI.ToDate(FromAccessDate, true);
            RBrestoreUI.ToDate(FromModifyDate, false);

            // A true result means files are already marked, and the user is asked whether to load
            // them.
            bResumeRestore = MarkedForRestore();

            if (bResumeRestore)
            {
                // With a culture file, the message, the caption and the progress section's Yes and
                // No captions are read from it, with English defaults. Without one, fixed English
                // text is used.
                if (bLoadCustom)
                {
                    if (bSwitchDelete)
                    {
                        sMsg1 = GetIniFileString(langfile, "delete", "Msg4", "You have some files marked for Delete, Do you want to load those files?");
                        sMsg2 = GetIniFileString(langfile, "delete", "Msg5", "Resume Delete");
                    }
                    else
                    {
                        sMsg1 = GetIniFileString(langfile, "restore", "Msg4", "You have some files marked for Restore, Do you want to load those files?");
                        sMsg2 = GetIniFileString(langfile, "restore", "Msg5", "Resume Restore");
                    }

                    //control button
                    BUT_YES = GetIniFileString(langfile, "progress", "btnYes", "Yes");
                    BUT_NO = GetIniFileString(langfile, "progress", "btnNo", "No");
                }
                else
                {
                    if (bSwitchDelete)
                    {
                        sMsg1 = "You have some files marked for Delete, Do you want to load those files?";
                        sMsg2 = "Resume Delete";
                    }
                    else
                    {
                        sMsg1 = "You have some files marked for Restore, Do you want to load those files?";
                        sMsg2 = "Resume Restore";
                    }
                    BUT_YES = "Yes";
                    BUT_NO = "No";
                }

                /*
                 * Resume Restore - Prompts the user with the following message box.
                 *     |--------------------------------------------------------------|
                 *     |  Resume Restore                                         |X|  |
                 *     |--------------------------------------------------------------|
                 *     |                                                              |
                 *     |  You have some files marked for Restore, Do you want to load |
                 *     |  those files?                                                |
                 *     |                                                              |
                 *     |                           ==========    ==========           |
                 *     |                            (  Yes)       ( No  )             |
                 *     =========================================================================
                 *
                 *     Yes => Marked files will be loaded.
                 *      No => Marked files will be reset.
                 */
                dlgHookProc = new HookProc(DialogHookProc);
                // The delegate is kept in the static dlgHookProc field so the garbage collector
                // cannot free it while Windows still calls it. The CBT hook on this thread lets
                // DialogHookProc rename the buttons when the message box activates.
                _hook = SetWindowsHookEx((int)WH_CBT, dlgHookProc, IntPtr.Zero,
                   (int)GetCurrentThreadId());

                // MessageBox.Show blocks until the user answers, so the hook stays installed for
                // the whole life of the box.
                DialogResult result = MessageBox.Show(@sMsg1, @sMsg2,
                       MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3);

                if (result == DialogResult.Yes)
                {
                    // SChecked is raised only for the duration of SearchFiles and is cleared below
                    // on both branches.
                    colRestore.SChecked = true;
                    RBrestoreUI.SearchFiles("-1", 0);//on resume restore, toolstripbut is always attached to restore, not delete
                }
                else
                {
                    ResetMarkedFiles();
                }

                colRestore.SChecked = false;

                // Removing the hook once the box has closed keeps later dialogs on this thread
                // from having their buttons renamed.
                UnhookWindowsHookEx(_hook);
            }

            // This replaces the title set from the culture file with fixed English text.
            if (bSwitchDelete)
                this.Text = "Select Files to Delete";
            else
                this.Text = "Select Files to Restore";
        }

        /// <summary>
        /// Cancel button handler of Restore UI component.
        /// </summary>
        private void RBrestoreUI_Cancel(object sender, EventArgs e)
        {
            // Cancel on the control closes the whole form.
            this.Close();
        }

        /// <summary>
        /// This method changes the text on the buttons in the message boxes.
        /// </summary>
        public int DialogHookProc(int nCode, IntPtr wParam, IntPtr lParam)
        {
            // A negative code is passed straight on without processing, as the hook protocol
            // requires.
            if (nCode < 0)
            {
                return CallNextHookEx(_hook, nCode, wParam, lParam);
            }

            // For HCBT_ACTIVATE, wParam is the handle of the window being activated, here the
            // message box. SetDlgItemText fails quietly for IDs the box lacks, so on the Yes/No
            // prompt only the Yes and No captions change.
            if (nCode == HCBT_ACTIVATE)
            {
                // change the button text to specific words 
                SetDlgItemText(wParam, ID_BUT_OK, BUT_OK);
                SetDlgItemText(wParam, ID_BUT_CANCEL, BUT_CANCEL);
                SetDlgItemText(wParam, ID_BUT_ABORT, BUT_ABORT);
                SetDlgItemText(wParam, ID_BUT_RETRY, BUT_RETRY);
                SetDlgItemText(wParam, ID_BUT_IGNORE, BUT_IGNORE);
                SetDlgItemText(wParam, ID_BUT_YES, BUT_YES);
                SetDlgItemText(wParam, ID_BUT_NO, BUT_NO);
            }

            // The next hook's value is returned so activation proceeds normally.
            return CallNextHookEx(_hook, nCode, wParam, lParam);
        }

        /// <summary>
        /// This method establishes the connection to the OLE Database.
        /// </summary>
        private OleDbConnection getConnection()
        {
            // Returns an opened connection that the caller must close, or null after reporting the
            // error.
            OleDbConnection con = null;

            try
        {
                // The string is built only while none is cached. intDBType 0 gives a Jet string
                // for the .mdb file, 1 gives a SQLOLEDB string, and any other type leaves it null.
                if (_ConnString == null)
                {
                    // Falls back to a fixed install path when no database path was read.
                    if (_DBPath == null)
                        _DBPath = @"C:\Program Files\Remote Backup\backup.mdb";

                    if (intDBType == 0)
                        _ConnString = @"Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                    else if (intDBType == 1)
                    {

                        // Example: server srv, database rb and no user give Provider=SQLOLEDB;Data
                        // Source=srv;Initial Catalog=rb;Integrated Security=SSPI;.
                        if (!string.IsNullOrEmpty(sDBUser))
                            _ConnString = @"Provider=SQLOLEDB;Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";UserId=" + sDBUser + ";Password=" + sDBPass + ";";
                        else
                            _ConnString = @"Provider=SQLOLEDB;Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;";
                    }
                }

                con = new OleDbConnection(_ConnString);
                con.Open();
            }
            catch (Exception e)
            {
                Manager.WriteLog("Error - " + e.Message);
                // Silent mode logs instead of showing a box, since no form is shown.
                if (bSilentInterface)
                    Manager.WriteLog("ERROR in establishing connection to the database " + e.Message,     0);
                else
                    MessageBox.Show("ERROR in establishing connection to the database " + e.Message);

                con = null;
            }
            return con;
        }


        /// <summary>
        /// This method starts the restore directly from the RestoreUI control.
        /// </summary>
        public void Start_Restore()
        {
            // Starts the restore in the control without any action from the user on the form.
            RBrestoreUI.Restore_Start();
        }

        /// <summary>
        /// This method gets the local backup path from the registry.
        /// </summary>
        private bool GetLocalBackupPath(ref string strPath, string strKey)
        {
            // Returns whether the strKey flag reads true in any case, and puts the value of strKey
            // + Path into strPath. Example: the key Local reads the values Local and LocalPath.
            bool bPathSet = false;
            string strLocalRegSetting = null;
            try
            {
                RegistryKey hklmReg = Microsoft.Win32.Registry.LocalMachine;

                RegistryKey hklmRemoteBackup = hklmReg.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings");
                try
                {
                    // A missing flag or path makes ToString throw. The catch then returns false
                    // with an empty path, even if the flag itself had read as true.
                    strLocalRegSetting = hklmRemoteBackup.GetValue(strKey).ToString();
                    if (strLocalRegSetting.ToLower() == "true")
                    {
                        bPathSet = true;
                    }
                    else
                    {
                        bPathSet = false;
                    }
                    strPath = hklmRemoteBackup.GetValue(strKey + "Path").ToString();
                }
                catch (System.Exception)
                {
                    bPathSet = false;
                    strPath = "";
                }
            }
            catch (System.Exception)
            {
            }
            return bPathSet;
        }

        /// <summary>
        /// This method gets the local restore override setting from the settings.
        /// </summary>
        private string GetRestoreOverrideStatus(string strKey)
        {
            // Returns the strKey value as text, with "0" when it is missing or empty. Only a
            // failure outside the inner try leaves it null.
            string strLocalRegSetting = null;
            try
            {
                RegistryKey hklmReg = Microsoft.Win32.Registry.LocalMachine;

                RegistryKey hklmRemoteBackup = hklmReg.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings");
                try
                {
                    strLocalRegSetting = hklmRemoteBackup.GetValue(strKey).ToString();
                    if (strLocalRegSetting == "")
                    {
                        strLocalRegSetting = "0";
                    }
                }
                catch (System.Exception)
                {
                    strLocalRegSetting = "0";
                }
            }
            catch (System.Exception)
            {
            }
            return strLocalRegSetting;
        }

        /// <summary> 
        /// This method is used to verify the forward slashes in file locations 
        /// so that files can be uniquely identified by location. 
        /// </summary> 

        public string FirstSlash(string strA)
        {
            // Example: "a/b.txt" becomes "/a/b.txt", "/a" is unchanged and an empty string stays
            // empty. A null argument passes the empty check, and StartsWith then throws.
            string strC = null;
            if (strA != "")
            {
                if (strA.StartsWith("/"))
                {
                    strC = strA;
                }
                else
                {
                    strC = "/" + strA; ;
                }
            }
            else
            {
                strC = strA;
            }
            return strC;
        }

        /// <summary>
        /// Looks up c in the Culture Info section of cinfo.ini in the ClientDB folder. It returns
        /// an empty string when the key, the file or the registry value is missing.
        /// </summary>
        public string GetCultureCode(string c)
        {
            try
            {
                RegistryKey hklmReg = Microsoft.Win32.Registry.LocalMachine;
                RegistryKey hklmRemoteBackup = hklmReg.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings");
                string strLocalDBPath = hklmRemoteBackup.GetValue("ClientDB").ToString();
                string file = RBrestoreUI.AppendBS(strLocalDBPath) + "cinfo.ini";
                FileInfo f1 = new FileInfo(file);

                string result = GetIniFileString(f1.FullName, "Culture Info", c, "");
                return result;
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Values longer than the 1024-character buffer are cut short by the API. The result ends
        /// at the first null character, and the rest of the buffer is discarded.
        /// </summary>
        private static string GetIniFileString(string iniFile, string category, string key, string defaultValue)
        {
            try
            {
                string buffer = new string(' ', 1024);

                // get the value from ini file 
                GetPrivateProfileString(category, key, defaultValue, buffer, 1024, iniFile);

                // the value returned contains some garbage after the end of 
                // the string. take only part before the first null character 
                return buffer.Split('\0')[0];
            }
            catch (Exception)
            {
                // Any failure yields an empty string rather than the default.
                return "";
            }
        }

        /// <summary>
        /// Returns the INI path when the file exists, null when it does not, and an empty string
        /// when the registry read fails. Callers treat null and empty alike, since File.Exists is
        /// false for an empty path.
        /// </summary>
        public string GetLangFilePath(string lang)
        {
            string langfilepath = null;

            try
            {
                RegistryKey hklmReg = Microsoft.Win32.Registry.LocalMachine;

                RegistryKey hklmRemoteBackup = hklmReg.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings");
                string strLocalDBPath = hklmRemoteBackup.GetValue("ClientDB").ToString();
                string loc = RBrestoreUI.AppendBS(strLocalDBPath) + @"Culture\" + lang;

                // For lang German, the file sought is German.ini inside the German folder under
                // Culture.
                string langini = RBrestoreUI.AppendBS(loc) + lang + ".ini";
                if (System.IO.File.Exists(langini))
                    langfilepath = langini;
            }
            catch (Exception)
            {
                return "";
            }
            return langfilepath;
        }

        /// <summary>
        /// Rereads Culture and retitles the form. It returns false when the registry read throws,
        /// for example when Culture is missing, and then the title is left as it was. For English
        /// US, langfile and bLoadCustom keep whatever they held before.
        /// </summary>
        public bool LoadCustomizedText()
        {
            try
            {
                RegistryKey hklmReg = Microsoft.Win32.Registry.LocalMachine;

                RegistryKey hklmRemoteBackup = hklmReg.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings");
                gCulture = hklmRemoteBackup.GetValue("Culture").ToString();

                if ((gCulture != null) && (gCulture != "English US"))
                {
                    langfile = GetLangFilePath(gCulture);
                    if ((langfile != null) && (System.IO.File.Exists(langfile)))
                    {
                        bLoadCustom = true;
                    }
                    else
                        bLoadCustom = false;
                }
                if (bSwitchDelete)
                    this.Text = GetIniFileString(langfile, "delete", "Title", "Select Files To Delete");
                else
                    this.Text = GetIniFileString(langfile, "restore", "Title", "Select Files To Restore");
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// This function will check if the setting is enabled or not
        /// </summary>
        public bool GetSwitchDeleteStatus(string strKey)
        {
            // Returns true only when the value under strKey equals true ignoring case; a missing
            // key or value gives false.
            string strLocalRegSetting = null;
            try
            {
                RegistryKey hklmReg = Microsoft.Win32.Registry.LocalMachine;

                RegistryKey hklmRemoteBackup = hklmReg.OpenSubKey(@"Software\FennoVik, Inc.\Remote Backup\Settings");
                try
                {
                    strLocalRegSetting = hklmRemoteBackup.GetValue(strKey).ToString();
                    if (strLocalRegSetting.ToLower() == "true")
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                catch (System.Exception)
                {
                    return false;
                }
            }
            catch (System.Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Built on the first call as BitBackup under the getBRefPath folder, then cached in
        /// _sPatchRefPath for later calls.
        /// </summary>
        private string getPatchRefPath()
        {
            if (_sPatchRefPath == null)
            {
                _sPatchRefPath = Path.Combine(getBRefPath(), "BitBackup");
            }
            return _sPatchRefPath;
        }

        /// <summary>
        /// Masks the password in a connection string before it is logged.
        /// </summary>
        private static string HidePassword(string connString)
        {
            // Example: "Data Source=srv;password=abc;" becomes "Data
            // Source=srv;password=********;". The match ignores case, and spaces before the equals
            // sign are dropped, so "Pwd = x" becomes "Pwd=********".
            return Regex.Replace(connString, @"(password|pwd)\s*=[^;]*", "$1=********", RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// This method establishes the connection to the Database.
        /// </summary>
        private void InitiateConnection()
        {
            // Copies the connection settings from Manager into this form's fields, builds
            // _ConnString and opens either oleDB or sqlConn. Every error is caught and logged, so
            // callers get no exception and may find neither connection open.
            try
            {
                Manager.WriteLog("CALLING InitiateConnection(Ctrl)...");

                try
                {
                    intDBType = Manager.DBType;
                    sDBServer = Manager.DBServer;
                    sDBDatabase = Manager.DBName;
                    sDBUser = Manager.DBUser;
                    sDBPass = Manager.DBPass;
                    _DBPath = Manager.DBPath;

                    Manager.WriteLog("intDBType - " + intDBType.ToString());
                    Manager.WriteLog("sDBServer - " + sDBServer);
                    Manager.WriteLog("sDBDatabase - " + sDBDatabase);
                    Manager.WriteLog("sDBUser - " + sDBUser);
                    // Only whether a password exists is logged, never its value.
                    Manager.WriteLog("sDBPass - " + (string.IsNullOrEmpty(sDBPass) ? "" : "********"));
                    Manager.WriteLog("_DBPath - " + _DBPath);

                    // DBType 1 uses the SqlClient format, which has no Provider part because
                    // SqlConnection takes the string directly. Example: user u on server srv with
                    // database rb gives Data Source=srv;user id=u;password=...;Initial
                    // Catalog=rb;.
                    if (Manager.DBType == 1)
                    {
                        Manager.WriteLog("STEP 1");
                        _ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;";
                        if (!string.IsNullOrEmpty(sDBUser))
                        {
                            _ConnString = "Data Source=" + sDBServer + ";user id=" + sDBUser + ";password=" + sDBPass + ";Initial Catalog=" + sDBDatabase + ";";
                        }
                    }
                    else
                    {
                        Manager.WriteLog("STEP 2");
                        // Other types get the Jet string only when intDBType is 0; for any other
                        // value _ConnString keeps whatever it held.
                        if (_DBPath == null)
                            _DBPath = @"C:\Program Files\Remote Backup\backup.mdb";

                        if (intDBType == 0)
                            _ConnString = @"Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                    }
                }
                catch (Exception e)
                {
                    Manager.WriteLog("ERROR STEP 3");
                    Manager.WriteLog("Error - " + e.Message.ToString());
                }
                Manager.WriteLog("DBType - " + Manager.DBType.ToString());

                if (_ConnString == null)
                {
                    if (_DBPath == null)
                        _DBPath = @"C:\Program Files\Remote Backup\backup.mdb";

                    if (intDBType == 0)
                    {
                        _ConnString = @"Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                    }
                }

                // If _ConnString is still null here, ToString throws, and the outer catch logs it
                // without opening anything.
                Manager.WriteLog("ConnString - " + HidePassword(_ConnString.ToString()));
                // The connection class follows Manager.DBType, which was copied into intDBType
                // above.
                if (Manager.DBType == (int)Manager.DBTYPE.MSAccess)
                {
                    oleDB = new OleDbConnection(_ConnString);
                    oleDB.Open();
                    Manager.WriteLog("oleDB opened.");
                }
                else if (Manager.DBType == (int)Manager.DBTYPE.MSSQLServer)
                {
                    sqlConn = new SqlConnection(_ConnString);
                    sqlConn.Open();
                    Manager.WriteLog("sqlConn opened.");
                }
            }
            catch (Exception e)
            {
                Manager.WriteLog("ERROR in InitiateConnection(Ctrl) - " + e.Message);
            }
        }

        /// <summary>
        /// This method establishes connection to the SQL Database.
        /// </summary>
        private SqlConnection getSQLConnection()
        {
            // Opens and returns a new SqlConnection that the caller owns, building a SqlClient
            // string only if none is cached. Errors are logged in silent mode or shown otherwise,
            // and null is returned.
            SqlConnection sqlcon = null;

            try
        {
                if (_ConnString == null)
                {
                    if (!string.IsNullOrEmpty(sDBUser))
                        _ConnString = "Data Source=" + sDBServer + ";user id=" + sDBUser + ";password=" + sDBPass + ";Initial Catalog=" + sDBDatabase + ";";
                    else
                        _ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;";
                }

                sqlcon = new SqlConnection(_ConnString);
                sqlcon.Open();
            }
            catch (Exception e)
            {
                if (bSilentInterface)
                    Manager.WriteLog("ERROR in establishing connection to the database " + e.Message, 0);
                else
                    MessageBox.Show("ERROR in establishing connection to the database " + e.Message);

                sqlcon = null;
            }
            return sqlcon;
        }




        /// <summary>
        /// This method builds a query to filter out the delete=-1 columns
        /// </summary>
        public DataSet DeleteQuery()
        {
            // Fills a DataSet with the FullCatalog rows whose Delete column is -1, the value
            // Access stores for a true Yes/No field. Each call opens its own connection from
            // _ConnString, so the shared connections are not used for the query.
            Manager.WriteLog("CALLING DeleteQuery()...");
            DataSet ds = new DataSet();
            string strSQL = "";
            strSQL = "SELECT * FROM FullCatalog WHERE [Delete] = -1";
            Manager.WriteLog("QUERY - " + strSQL);

            if (Manager.DBType == (int)Manager.DBTYPE.MSAccess)
            {
                try
                {
                    // The using block disposes the connection even if Fill throws.
                    using (OleDbConnection mydatabase = new OleDbConnection(_ConnString))
                    {
                        OleDbCommand cmd = new OleDbCommand(strSQL, mydatabase);
                        mydatabase.Open();
                        OleDbDataAdapter da = new OleDbDataAdapter();
                        da.SelectCommand = cmd;
                        da.Fill(ds);
                        mydatabase.Close();
                        da = null;
                        cmd = null;
                    }
                }
                catch (Exception)
                {
                    // On failure the shared connection is closed, and the DataSet is returned as
                    // it stands, which may be empty.
                    oleDB.Close();
                }
            }
            else if (Manager.DBType == (int)Manager.DBTYPE.MSSQLServer)
            {
                try
                {
                    using (SqlConnection mydatabase = new SqlConnection(_ConnString))
                    {
                        SqlCommand cmd = new SqlCommand(strSQL, mydatabase);
                        mydatabase.Open();
                        SqlDataAdapter da = new SqlDataAdapter();
                        da.SelectCommand = cmd;
                        da.Fill(ds);
                        mydatabase.Close();
                        da = null;
                        cmd = null;
                    }
                }
                catch
                {
                    if (sqlConn != null)
                        sqlConn.Close();
                }
            }

            // For a DBType that is neither Access nor SQL Server, the DataSet comes back empty.
            return ds;
        }

        #endregion
    }
}
