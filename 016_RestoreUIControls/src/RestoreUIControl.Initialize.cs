using System;
using System.Data;
using System.Windows.Forms;

namespace Restore.UIControls
{
    public partial class RestoreUIControl : UserControl
    {
        private const string SettingsKey64 = @"Software\Wow6432Node\FennoVik, Inc.\Remote Backup\Settings";

        // State the other parts of the control share.
        private bool bFirstRun = true;
        private colRestore cTmpColRest = new colRestore();
        private DataTable dtNTFSPermission = new DataTable();
        private string sClientTempPath = "";
        private Button btnCancel;

        /// <summary>The host restores from a folder on disk (the restore program's disk restore), not from the server.</summary>
        public bool bLocalRestore = false;

        /// <summary>The development log (registry value DLog), as the host asks for it.</summary>
        public bool bDevLog
        {
            get { return Manager.bsDRLog; }
            set { Manager.bsDRLog = value; }
        }

        /// <summary>The settings key a 64-bit process reads: the Wow6432Node one where it is there.</summary>
        private static bool Uses64BitKey
        {
            get
            {
                if (IntPtr.Size != 8)
                    return false;
                using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(SettingsKey64))
                    return key != null;
            }
        }

        /// <summary>
        /// Builds the control's parts for the silent interface (no window): the designer's controls,
        /// never shown, so that the shared code finds them, and the progress lists' columns.
        /// </summary>
        private void InitializeControls()
        {
            InitializeComponent();
            InitializeProgress();
        }

        /// <summary>The server connection and the temp folders, the local mirror as the settings give it.</summary>
        public void FTPParameters(string sUser, string sPass, string sURL, string sPort, string sAccount, string sRefpath, string sPatchRefPath)
        {
            string sLocalTransferPath = "";
            bool bLocalTransfer = GetLocalBackupPath(ref sLocalTransferPath, "LocalTransfer");
            FTPParameters(sUser, sPass, sURL, sPort, sAccount, sRefpath, sPatchRefPath, bLocalTransfer, sLocalTransferPath);
        }

        /// <summary>A restore from a folder on disk: its root (where the stored copies are) and the temp folders.</summary>
        public void RootParameters(string sRoot, string sRefpath, string sPatchRefPath)
        {
            FTPParameters("", "", "", "", "", sRefpath, sPatchRefPath, true, sRoot);
            cRestoreList.bSkipServerAuth = true;
        }

        /// <summary>Preselects a backup set in the search.</summary>
        public void setDefaultBackupSet(string strBackupset)
        {
            cmbBackupset.Text = strBackupset;
        }
    }
}
