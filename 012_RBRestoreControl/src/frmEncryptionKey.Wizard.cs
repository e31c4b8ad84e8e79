using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using Restore.UIControls;

namespace RBRestoreControl
{
	/// <summary>
	/// The restore program's wizard: first the choice of a key file or manual entry, then the storage folder
	/// (disk restore) or the server login (web restore), then the job, then "Select Files to Restore" on the catalog.
	/// </summary>
	public partial class frmEncryptionKey
	{
		#region Fields
		private frmServer frmMyServer;
		private rbManager objMan;

		private bool bLocalRestore = false;
		private bool bLocalStep1 = false;
		private bool bLocalFailureStep2 = false;
		private bool bWebRestoreInitialStage = true;
		private bool bsNewDR = false;
		private bool bStarted = false;
		private bool bCancelled = false;

		private string strDisplayText = null;
		private string sUnZipFile = null;
		private string strDecompFile = null;

		// the backup server login
		private string sUsername = null;
		private string sPassword = null;
		private string sAccount = null;
		private string strFTPURL = null;
		private string strFTPPort = null;
		// The key file's server address and port: the same fields the connection reads.
		private string sFTPurl { get { return strFTPURL; } set { strFTPURL = value; } }
		private string sFTPport { get { return strFTPPort; } set { strFTPPort = value; } }
		private int intPort = 0;
		private string sFTPDirectory = "/";
		private string sFTPError = "";
		private int gFTPTimeout = 0;
		private bool gbForcePassive = false;
		private bool gbSecuredLogin = false;
		private bool gbUseAccount = true;
		private bool mbLoginSendVersion = true;
		private int intDownloadRetryCount = 3;
		private string[] mIPArray = null;
		private int miFailsafeIX = 0;
		private int miFailsafeCount = 0;
		#endregion

		#region Constructors
		public frmEncryptionKey() : this(0)
		{
		}

		/// <param name="keyExists">1 when the program folder holds the server settings (ServerConfig.ini): the web restore; 0: the disk restore.</param>
		public frmEncryptionKey(int keyExists) : this(keyExists, null)
		{
		}

		/// <param name="key">The encryption key given on the command line ("DR" is the disaster-recovery mode, no key).</param>
		public frmEncryptionKey(int keyExists, string key)
		{
			InitializeComponent();
			frmMyServer = new frmServer();
			frmMyServer.cmbMethod.SelectedIndex = 0;
			frmMyServer.txtTempLocation.Text = LocalPath(@"C:\Temp\DR");
			objMan = new rbManager();
			bLocalRestore = keyExists == 0;
			if (key != null && key != "" && key != "DR")
			{
				txtEncryptionKey.Text = key;
				txtKey.Text = key;
			}
		}
		#endregion

		#region Next
		private void btnNext_Click(object sender, EventArgs e)
		{
			string strCatalog = null;
			if (bStarted)
				return;

			if (grpWebInput.Visible)
			{
				// In disaster recovery the key file leads to the server, manual entry to a storage folder.
				if (Manager.sCommArg == "DR")
					bLocalRestore = rdManualBtn.Checked;
				if (bLocalRestore || rdManualBtn.Checked)
				{
					bLocalStep1 = bLocalRestore && rdBtn.Checked;
					bWebRestoreInitialStage = false;
					grpWebInput.Visible = false;
					if (bLocalRestore)
						grpInput.Visible = true;
					else
						grpRestore.Visible = true;
					btnBack.Visible = true;
					lblHead.Text = "Please enter the following fields.";
					return;
				}
			}

			if (Manager.sCommArg == "DR")
			{
				string strOverride = Path.Combine(Path.GetDirectoryName(Application.ExecutablePath), "OverrideDR.INI");
				if (File.Exists(strOverride))
					ReadOverrideDR(strOverride);
			}
			if (!ValidateInput())
				return;

			bCancelled = false;
			ShowDisplay(false);
			this.Cursor = Cursors.WaitCursor;
			strCatalog = RunJob();
			this.Cursor = Cursors.Arrow;

			if (bCancelled)
			{
				this.Close();
				return;
			}
			if (strCatalog == null)
			{
				if (bStarted)
					ShowDisplay(true);
				return;
			}

			rbRestoreControl frmRestore;
			if (bLocalRestore)
				frmRestore = new rbRestoreControl(strCatalog, txtRoot.Text, frmMyServer.txtTempLocation.Text);
			else
				frmRestore = new rbRestoreControl(false, strCatalog, frmMyServer.txtTempLocation.Text);
			this.Hide();
			frmRestore.ShowDialog();
			this.Close();
		}

		/// <summary>Runs the job the wizard's answers name; returns the catalog made, or null.</summary>
		private string RunJob()
		{
			if (Manager.sCommArg != "DR")
				return bLocalRestore ? DoDisaster() : DoServerDisaster();

			string strResult;
			string strTemp = frmMyServer.txtTempLocation.Text;
			int intMethod = frmMyServer.cmbMethod.SelectedIndex;
			SetFTPParameters();
			string strTimeout = gFTPTimeout.ToString();
			if (bLocalRestore)
			{
				if (rbSQL.Checked)
					strResult = DoServerDisaster_SQL(strTemp, txtRoot.Text, txtEncryptionKey.Text, chkText.Checked, intMethod, strTimeout, gbForcePassive,
						txtSQLServerName.Text, txtSQLDatabase.Text, txtSQLUsername.Text, txtSQLPassword.Text, txtSQLDataFilePath.Text);
				else
					strResult = DoServerDisaster_Access(strTemp, txtRoot.Text, txtEncryptionKey.Text, chkText.Checked, intMethod, strTimeout, gbForcePassive);
			}
			else
			{
				if (rbSQL.Checked)
					strResult = DoDisaster_SQL(strTemp, txtRoot.Text, txtKey.Text, chkAscii.Checked, intMethod, strTimeout, gbForcePassive,
						strFTPURL, strFTPPort, sUsername, sPassword, sAccount,
						txtSQLServerName.Text, txtSQLDatabase.Text, txtSQLUsername.Text, txtSQLPassword.Text, txtSQLDataFilePath.Text);
				else
					strResult = DoDisaster_Access(strTemp, txtRoot.Text, txtKey.Text, chkAscii.Checked, intMethod, strTimeout, gbForcePassive,
						strFTPURL, strFTPPort, sUsername, sPassword, sAccount);
			}
			if (strResult != "Error")
				HandOnKey(bLocalRestore ? txtEncryptionKey.Text : txtKey.Text, bLocalRestore ? chkText.Checked : chkAscii.Checked, bLocalRestore ? txtRoot.Text : null);
			return strResult == "Error" ? null : strResult;
		}
		#endregion

		/// <summary>A Windows path the code names (drive letter, backslashes) as a path of this machine: C:\Temp\DR is /Temp/DR where the separator is '/'.</summary>
		private static string LocalPath(string strPath)
		{
			if (Path.DirectorySeparatorChar == '\\')
				return strPath;
			strPath = strPath.Replace('\\', '/');
			return strPath.Length >= 2 && strPath[1] == ':' ? strPath.Substring(2) : strPath;
		}

		/// <summary>GetPrivateProfileString as kernel32 gives it, over the managed INI reader.</summary>
		private static int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath)
		{
			string strValue = new IniFile(filePath).IniReadValue(section, key);
			if (strValue == "")
				strValue = def;
			if (strValue.Length > size - 1)
				strValue = strValue.Substring(0, size - 1);
			retVal.Length = 0;
			retVal.Append(strValue);
			return strValue.Length;
		}
	}
}
