namespace RBRestoreControl
{
	public partial class frmEncryptionKey
	{
		private System.ComponentModel.IContainer components = null;

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.lblHead = new System.Windows.Forms.Label();
			this.grpWebInput = new System.Windows.Forms.GroupBox();
			this.rdBtn = new System.Windows.Forms.RadioButton();
			this.label1 = new System.Windows.Forms.Label();
			this.txtWebKeyLocation = new System.Windows.Forms.TextBox();
			this.btnWebBrowseKey = new System.Windows.Forms.Button();
			this.rdManualBtn = new System.Windows.Forms.RadioButton();
			this.grpInput = new System.Windows.Forms.GroupBox();
			this.lblRoot = new System.Windows.Forms.Label();
			this.txtRoot = new System.Windows.Forms.TextBox();
			this.btnBrowseRoot = new System.Windows.Forms.Button();
			this.lblEncryptionKey = new System.Windows.Forms.Label();
			this.txtEncryptionKey = new System.Windows.Forms.TextBox();
			this.txtEnKey = new System.Windows.Forms.TextBox();
			this.btnKeyFile = new System.Windows.Forms.Button();
			this.rbHex = new System.Windows.Forms.RadioButton();
			this.rbAscii = new System.Windows.Forms.RadioButton();
			this.chkText = new System.Windows.Forms.CheckBox();
			this.txtTemp = new System.Windows.Forms.TextBox();
			this.btnLocalAdvanced = new System.Windows.Forms.Button();
			this.grpRestore = new System.Windows.Forms.GroupBox();
			this.lblFTPUser = new System.Windows.Forms.Label();
			this.txtFTPUser = new System.Windows.Forms.TextBox();
			this.lblFTPPassword = new System.Windows.Forms.Label();
			this.txtFTPPassword = new System.Windows.Forms.TextBox();
			this.lblFTPAccountGroup = new System.Windows.Forms.Label();
			this.txtFTPAccountGroup = new System.Windows.Forms.TextBox();
			this.lblKey = new System.Windows.Forms.Label();
			this.txtKey = new System.Windows.Forms.TextBox();
			this.txtEKey = new System.Windows.Forms.TextBox();
			this.btnKey = new System.Windows.Forms.Button();
			this.rbHexFormat = new System.Windows.Forms.RadioButton();
			this.rbAsciiFormat = new System.Windows.Forms.RadioButton();
			this.chkAscii = new System.Windows.Forms.CheckBox();
			this.txtFTPURL = new System.Windows.Forms.TextBox();
			this.txtFTPPort = new System.Windows.Forms.TextBox();
			this.btnAdvanced = new System.Windows.Forms.Button();
			this.grpProgress = new System.Windows.Forms.GroupBox();
			this.lblProgress = new System.Windows.Forms.Label();
			this.prgDisaster = new System.Windows.Forms.ProgressBar();
			this.btnHelp = new System.Windows.Forms.Button();
			this.btnBack = new System.Windows.Forms.Button();
			this.btnNext = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.gbFTP = new System.Windows.Forms.GroupBox();
			this.rbAccess = new System.Windows.Forms.RadioButton();
			this.rbSQL = new System.Windows.Forms.RadioButton();
			this.gbSQL = new System.Windows.Forms.GroupBox();
			this.lblSQLServerName = new System.Windows.Forms.Label();
			this.txtSQLServerName = new System.Windows.Forms.TextBox();
			this.lblSQLDatabase = new System.Windows.Forms.Label();
			this.txtSQLDatabase = new System.Windows.Forms.TextBox();
			this.rbUseWindowsAuthendication = new System.Windows.Forms.RadioButton();
			this.rbUseSQLAuthendication = new System.Windows.Forms.RadioButton();
			this.lblSQLUsername = new System.Windows.Forms.Label();
			this.txtSQLUsername = new System.Windows.Forms.TextBox();
			this.txtSQLPassword = new System.Windows.Forms.TextBox();
			this.lblSQLDataFilePath = new System.Windows.Forms.Label();
			this.txtSQLDataFilePath = new System.Windows.Forms.TextBox();
			this.fldrBrowserDlg = new System.Windows.Forms.FolderBrowserDialog();
			this.ftpClient = new Dart.PowerTCP.Ftp.Ftp(this.components);
			this.grpWebInput.SuspendLayout();
			this.grpInput.SuspendLayout();
			this.grpRestore.SuspendLayout();
			this.grpProgress.SuspendLayout();
			this.gbFTP.SuspendLayout();
			this.gbSQL.SuspendLayout();
			this.SuspendLayout();
			// 
			// lblHead
			// 
			this.lblHead.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold);
			this.lblHead.Location = new System.Drawing.Point(12, 12);
			this.lblHead.Size = new System.Drawing.Size(456, 20);
			this.lblHead.Text = "Please select an option.";
			this.lblHead.Name = "lblHead";
			// 
			// grpWebInput
			// 
			this.grpWebInput.Controls.Add(this.rdBtn);
			this.grpWebInput.Controls.Add(this.label1);
			this.grpWebInput.Controls.Add(this.txtWebKeyLocation);
			this.grpWebInput.Controls.Add(this.btnWebBrowseKey);
			this.grpWebInput.Controls.Add(this.rdManualBtn);
			this.grpWebInput.Location = new System.Drawing.Point(12, 40);
			this.grpWebInput.Size = new System.Drawing.Size(456, 196);
			this.grpWebInput.Text = "Restore Options";
			this.grpWebInput.Name = "grpWebInput";
			// 
			// rdBtn
			// 
			this.rdBtn.Location = new System.Drawing.Point(16, 26);
			this.rdBtn.Size = new System.Drawing.Size(420, 20);
			this.rdBtn.Text = "Use the key file (recovery.dat)";
			this.rdBtn.Name = "rdBtn";
			this.rdBtn.CheckedChanged += new System.EventHandler(this.rdBtn_CheckedChanged);
			// 
			// label1
			// 
			this.label1.Enabled = false;
			this.label1.Location = new System.Drawing.Point(34, 58);
			this.label1.Size = new System.Drawing.Size(60, 20);
			this.label1.Text = "Key file";
			this.label1.Name = "label1";
			// 
			// txtWebKeyLocation
			// 
			this.txtWebKeyLocation.Location = new System.Drawing.Point(100, 55);
			this.txtWebKeyLocation.Size = new System.Drawing.Size(260, 20);
			this.txtWebKeyLocation.ReadOnly = true;
			this.txtWebKeyLocation.Name = "txtWebKeyLocation";
			// 
			// btnWebBrowseKey
			// 
			this.btnWebBrowseKey.Location = new System.Drawing.Point(368, 53);
			this.btnWebBrowseKey.Size = new System.Drawing.Size(72, 24);
			this.btnWebBrowseKey.Text = "Browse...";
			this.btnWebBrowseKey.UseVisualStyleBackColor = true;
			this.btnWebBrowseKey.Enabled = false;
			this.btnWebBrowseKey.Name = "btnWebBrowseKey";
			this.btnWebBrowseKey.Click += new System.EventHandler(this.btnWebBrowseKey_Click);
			// 
			// rdManualBtn
			// 
			this.rdManualBtn.Location = new System.Drawing.Point(16, 94);
			this.rdManualBtn.Size = new System.Drawing.Size(420, 20);
			this.rdManualBtn.Text = "Enter the details manually";
			this.rdManualBtn.Name = "rdManualBtn";
			this.rdManualBtn.CheckedChanged += new System.EventHandler(this.rdManualBtn_CheckedChanged);
			// 
			// grpInput
			// 
			this.grpInput.Controls.Add(this.lblRoot);
			this.grpInput.Controls.Add(this.txtRoot);
			this.grpInput.Controls.Add(this.btnBrowseRoot);
			this.grpInput.Controls.Add(this.lblEncryptionKey);
			this.grpInput.Controls.Add(this.txtEncryptionKey);
			this.grpInput.Controls.Add(this.txtEnKey);
			this.grpInput.Controls.Add(this.btnKeyFile);
			this.grpInput.Controls.Add(this.rbHex);
			this.grpInput.Controls.Add(this.rbAscii);
			this.grpInput.Controls.Add(this.chkText);
			this.grpInput.Controls.Add(this.txtTemp);
			this.grpInput.Controls.Add(this.btnLocalAdvanced);
			this.grpInput.Location = new System.Drawing.Point(12, 40);
			this.grpInput.Size = new System.Drawing.Size(456, 196);
			this.grpInput.Text = "Restore from a Storage Folder";
			this.grpInput.Visible = false;
			this.grpInput.Name = "grpInput";
			// 
			// lblRoot
			// 
			this.lblRoot.Location = new System.Drawing.Point(12, 27);
			this.lblRoot.Size = new System.Drawing.Size(110, 20);
			this.lblRoot.Text = "User Root Folder";
			this.lblRoot.Name = "lblRoot";
			// 
			// txtRoot
			// 
			this.txtRoot.Location = new System.Drawing.Point(130, 24);
			this.txtRoot.Size = new System.Drawing.Size(250, 20);
			this.txtRoot.Name = "txtRoot";
			// 
			// btnBrowseRoot
			// 
			this.btnBrowseRoot.Location = new System.Drawing.Point(386, 22);
			this.btnBrowseRoot.Size = new System.Drawing.Size(54, 24);
			this.btnBrowseRoot.Text = "...";
			this.btnBrowseRoot.UseVisualStyleBackColor = true;
			this.btnBrowseRoot.Name = "btnBrowseRoot";
			this.btnBrowseRoot.Click += new System.EventHandler(this.btnBrowseRoot_Click);
			// 
			// lblEncryptionKey
			// 
			this.lblEncryptionKey.Location = new System.Drawing.Point(12, 59);
			this.lblEncryptionKey.Size = new System.Drawing.Size(110, 20);
			this.lblEncryptionKey.Text = "Encryption Key";
			this.lblEncryptionKey.Name = "lblEncryptionKey";
			// 
			// txtEncryptionKey
			// 
			this.txtEncryptionKey.Location = new System.Drawing.Point(130, 56);
			this.txtEncryptionKey.Size = new System.Drawing.Size(250, 20);
			this.txtEncryptionKey.Name = "txtEncryptionKey";
			// 
			// txtEnKey
			// 
			this.txtEnKey.Location = new System.Drawing.Point(130, 56);
			this.txtEnKey.Size = new System.Drawing.Size(250, 20);
			this.txtEnKey.ReadOnly = true;
			this.txtEnKey.Text = "(from the key file)";
			this.txtEnKey.Visible = false;
			this.txtEnKey.Name = "txtEnKey";
			// 
			// btnKeyFile
			// 
			this.btnKeyFile.Location = new System.Drawing.Point(386, 54);
			this.btnKeyFile.Size = new System.Drawing.Size(54, 24);
			this.btnKeyFile.Text = "Key...";
			this.btnKeyFile.UseVisualStyleBackColor = true;
			this.btnKeyFile.Name = "btnKeyFile";
			this.btnKeyFile.Click += new System.EventHandler(this.btnKeyFile_Click);
			// 
			// rbHex
			// 
			this.rbHex.Location = new System.Drawing.Point(130, 86);
			this.rbHex.Size = new System.Drawing.Size(70, 20);
			this.rbHex.Text = "Hex";
			this.rbHex.Checked = true;
			this.rbHex.Name = "rbHex";
			this.rbHex.CheckedChanged += new System.EventHandler(this.rbHex_CheckedChanged);
			// 
			// rbAscii
			// 
			this.rbAscii.Location = new System.Drawing.Point(210, 86);
			this.rbAscii.Size = new System.Drawing.Size(70, 20);
			this.rbAscii.Text = "ASCII";
			this.rbAscii.Name = "rbAscii";
			this.rbAscii.CheckedChanged += new System.EventHandler(this.rbAscii_CheckedChanged);
			// 
			// chkText
			// 
			this.chkText.Location = new System.Drawing.Point(290, 86);
			this.chkText.Size = new System.Drawing.Size(110, 20);
			this.chkText.Text = "Hex Format";
			this.chkText.Visible = false;
			this.chkText.Name = "chkText";
			this.chkText.CheckedChanged += new System.EventHandler(this.chkText_CheckedChanged);
			// 
			// txtTemp
			// 
			this.txtTemp.Location = new System.Drawing.Point(130, 120);
			this.txtTemp.Size = new System.Drawing.Size(250, 20);
			this.txtTemp.Visible = false;
			this.txtTemp.Name = "txtTemp";
			// 
			// btnLocalAdvanced
			// 
			this.btnLocalAdvanced.Location = new System.Drawing.Point(130, 150);
			this.btnLocalAdvanced.Size = new System.Drawing.Size(90, 24);
			this.btnLocalAdvanced.Text = "Advanced...";
			this.btnLocalAdvanced.UseVisualStyleBackColor = true;
			this.btnLocalAdvanced.Name = "btnLocalAdvanced";
			this.btnLocalAdvanced.Click += new System.EventHandler(this.btnLocalAdvanced_Click);
			// 
			// grpRestore
			// 
			this.grpRestore.Controls.Add(this.lblFTPUser);
			this.grpRestore.Controls.Add(this.txtFTPUser);
			this.grpRestore.Controls.Add(this.lblFTPPassword);
			this.grpRestore.Controls.Add(this.txtFTPPassword);
			this.grpRestore.Controls.Add(this.lblFTPAccountGroup);
			this.grpRestore.Controls.Add(this.txtFTPAccountGroup);
			this.grpRestore.Controls.Add(this.lblKey);
			this.grpRestore.Controls.Add(this.txtKey);
			this.grpRestore.Controls.Add(this.txtEKey);
			this.grpRestore.Controls.Add(this.btnKey);
			this.grpRestore.Controls.Add(this.rbHexFormat);
			this.grpRestore.Controls.Add(this.rbAsciiFormat);
			this.grpRestore.Controls.Add(this.chkAscii);
			this.grpRestore.Controls.Add(this.txtFTPURL);
			this.grpRestore.Controls.Add(this.txtFTPPort);
			this.grpRestore.Controls.Add(this.btnAdvanced);
			this.grpRestore.Location = new System.Drawing.Point(12, 40);
			this.grpRestore.Size = new System.Drawing.Size(456, 196);
			this.grpRestore.Text = "Restore from the Server";
			this.grpRestore.Visible = false;
			this.grpRestore.Name = "grpRestore";
			// 
			// lblFTPUser
			// 
			this.lblFTPUser.Location = new System.Drawing.Point(12, 25);
			this.lblFTPUser.Size = new System.Drawing.Size(110, 20);
			this.lblFTPUser.Text = "Login";
			this.lblFTPUser.Name = "lblFTPUser";
			// 
			// txtFTPUser
			// 
			this.txtFTPUser.Location = new System.Drawing.Point(130, 22);
			this.txtFTPUser.Size = new System.Drawing.Size(250, 20);
			this.txtFTPUser.Name = "txtFTPUser";
			// 
			// lblFTPPassword
			// 
			this.lblFTPPassword.Location = new System.Drawing.Point(12, 53);
			this.lblFTPPassword.Size = new System.Drawing.Size(110, 20);
			this.lblFTPPassword.Text = "Password";
			this.lblFTPPassword.Name = "lblFTPPassword";
			// 
			// txtFTPPassword
			// 
			this.txtFTPPassword.Location = new System.Drawing.Point(130, 50);
			this.txtFTPPassword.Size = new System.Drawing.Size(250, 20);
			this.txtFTPPassword.PasswordChar = '*';
			this.txtFTPPassword.Name = "txtFTPPassword";
			// 
			// lblFTPAccountGroup
			// 
			this.lblFTPAccountGroup.Location = new System.Drawing.Point(12, 81);
			this.lblFTPAccountGroup.Size = new System.Drawing.Size(110, 20);
			this.lblFTPAccountGroup.Text = "Account Group";
			this.lblFTPAccountGroup.Name = "lblFTPAccountGroup";
			// 
			// txtFTPAccountGroup
			// 
			this.txtFTPAccountGroup.Location = new System.Drawing.Point(130, 78);
			this.txtFTPAccountGroup.Size = new System.Drawing.Size(250, 20);
			this.txtFTPAccountGroup.Name = "txtFTPAccountGroup";
			// 
			// lblKey
			// 
			this.lblKey.Location = new System.Drawing.Point(12, 109);
			this.lblKey.Size = new System.Drawing.Size(110, 20);
			this.lblKey.Text = "Encryption Key";
			this.lblKey.Name = "lblKey";
			// 
			// txtKey
			// 
			this.txtKey.Location = new System.Drawing.Point(130, 106);
			this.txtKey.Size = new System.Drawing.Size(250, 20);
			this.txtKey.Name = "txtKey";
			// 
			// txtEKey
			// 
			this.txtEKey.Location = new System.Drawing.Point(130, 106);
			this.txtEKey.Size = new System.Drawing.Size(250, 20);
			this.txtEKey.ReadOnly = true;
			this.txtEKey.Text = "(from the key file)";
			this.txtEKey.Visible = false;
			this.txtEKey.Name = "txtEKey";
			// 
			// btnKey
			// 
			this.btnKey.Location = new System.Drawing.Point(386, 104);
			this.btnKey.Size = new System.Drawing.Size(54, 24);
			this.btnKey.Text = "Key...";
			this.btnKey.UseVisualStyleBackColor = true;
			this.btnKey.Name = "btnKey";
			this.btnKey.Click += new System.EventHandler(this.btnKey_Click);
			// 
			// rbHexFormat
			// 
			this.rbHexFormat.Location = new System.Drawing.Point(130, 134);
			this.rbHexFormat.Size = new System.Drawing.Size(70, 20);
			this.rbHexFormat.Text = "Hex";
			this.rbHexFormat.Checked = true;
			this.rbHexFormat.Name = "rbHexFormat";
			this.rbHexFormat.CheckedChanged += new System.EventHandler(this.rbHexFormat_CheckedChanged);
			// 
			// rbAsciiFormat
			// 
			this.rbAsciiFormat.Location = new System.Drawing.Point(210, 134);
			this.rbAsciiFormat.Size = new System.Drawing.Size(70, 20);
			this.rbAsciiFormat.Text = "ASCII";
			this.rbAsciiFormat.Name = "rbAsciiFormat";
			this.rbAsciiFormat.CheckedChanged += new System.EventHandler(this.rbAsciiFormat_CheckedChanged);
			// 
			// chkAscii
			// 
			this.chkAscii.Location = new System.Drawing.Point(290, 134);
			this.chkAscii.Size = new System.Drawing.Size(110, 20);
			this.chkAscii.Text = "Hex Format";
			this.chkAscii.Visible = false;
			this.chkAscii.Name = "chkAscii";
			this.chkAscii.CheckedChanged += new System.EventHandler(this.chkAscii_CheckedChanged);
			// 
			// txtFTPURL
			// 
			this.txtFTPURL.Location = new System.Drawing.Point(130, 162);
			this.txtFTPURL.Size = new System.Drawing.Size(160, 20);
			this.txtFTPURL.Visible = false;
			this.txtFTPURL.Name = "txtFTPURL";
			// 
			// txtFTPPort
			// 
			this.txtFTPPort.Location = new System.Drawing.Point(296, 162);
			this.txtFTPPort.Size = new System.Drawing.Size(60, 20);
			this.txtFTPPort.Visible = false;
			this.txtFTPPort.Name = "txtFTPPort";
			// 
			// btnAdvanced
			// 
			this.btnAdvanced.Location = new System.Drawing.Point(130, 162);
			this.btnAdvanced.Size = new System.Drawing.Size(90, 24);
			this.btnAdvanced.Text = "Advanced...";
			this.btnAdvanced.UseVisualStyleBackColor = true;
			this.btnAdvanced.Name = "btnAdvanced";
			this.btnAdvanced.Click += new System.EventHandler(this.btnAdvanced_Click);
			// 
			// grpProgress
			// 
			this.grpProgress.Controls.Add(this.lblProgress);
			this.grpProgress.Controls.Add(this.prgDisaster);
			this.grpProgress.Location = new System.Drawing.Point(12, 40);
			this.grpProgress.Size = new System.Drawing.Size(456, 196);
			this.grpProgress.Text = "Progress";
			this.grpProgress.Visible = false;
			this.grpProgress.Name = "grpProgress";
			// 
			// lblProgress
			// 
			this.lblProgress.Location = new System.Drawing.Point(16, 60);
			this.lblProgress.Size = new System.Drawing.Size(424, 20);
			this.lblProgress.Name = "lblProgress";
			// 
			// prgDisaster
			// 
			this.prgDisaster.Location = new System.Drawing.Point(16, 90);
			this.prgDisaster.Size = new System.Drawing.Size(424, 22);
			this.prgDisaster.Name = "prgDisaster";
			// 
			// btnHelp
			// 
			this.btnHelp.Location = new System.Drawing.Point(12, 246);
			this.btnHelp.Size = new System.Drawing.Size(80, 24);
			this.btnHelp.Text = "Help";
			this.btnHelp.UseVisualStyleBackColor = true;
			this.btnHelp.Name = "btnHelp";
			this.btnHelp.Click += new System.EventHandler(this.btnHelp_Click);
			// 
			// btnBack
			// 
			this.btnBack.Location = new System.Drawing.Point(208, 246);
			this.btnBack.Size = new System.Drawing.Size(80, 24);
			this.btnBack.Text = "< Back";
			this.btnBack.UseVisualStyleBackColor = true;
			this.btnBack.Visible = false;
			this.btnBack.Name = "btnBack";
			this.btnBack.Click += new System.EventHandler(this.btnBack_Click);
			// 
			// btnNext
			// 
			this.btnNext.Location = new System.Drawing.Point(294, 246);
			this.btnNext.Size = new System.Drawing.Size(80, 24);
			this.btnNext.Text = "Next >";
			this.btnNext.UseVisualStyleBackColor = true;
			this.btnNext.Enabled = false;
			this.btnNext.Name = "btnNext";
			this.btnNext.Click += new System.EventHandler(this.btnNext_Click);
			// 
			// btnCancel
			// 
			this.btnCancel.Location = new System.Drawing.Point(388, 246);
			this.btnCancel.Size = new System.Drawing.Size(80, 24);
			this.btnCancel.Text = "Cancel";
			this.btnCancel.UseVisualStyleBackColor = true;
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// gbFTP
			// 
			this.gbFTP.Controls.Add(this.rbAccess);
			this.gbFTP.Controls.Add(this.rbSQL);
			this.gbFTP.Controls.Add(this.gbSQL);
			this.gbFTP.Location = new System.Drawing.Point(12, 280);
			this.gbFTP.Size = new System.Drawing.Size(456, 206);
			this.gbFTP.Text = "Recover the Catalog into";
			this.gbFTP.Visible = false;
			this.gbFTP.Name = "gbFTP";
			// 
			// rbAccess
			// 
			this.rbAccess.Location = new System.Drawing.Point(16, 22);
			this.rbAccess.Size = new System.Drawing.Size(200, 20);
			this.rbAccess.Text = "An Access catalog file";
			this.rbAccess.Name = "rbAccess";
			this.rbAccess.CheckedChanged += new System.EventHandler(this.rbAccess_CheckedChanged);
			// 
			// rbSQL
			// 
			this.rbSQL.Location = new System.Drawing.Point(230, 22);
			this.rbSQL.Size = new System.Drawing.Size(200, 20);
			this.rbSQL.Text = "SQL Server";
			this.rbSQL.Name = "rbSQL";
			this.rbSQL.CheckedChanged += new System.EventHandler(this.rbSQL_CheckedChanged);
			// 
			// gbSQL
			// 
			this.gbSQL.Controls.Add(this.lblSQLServerName);
			this.gbSQL.Controls.Add(this.txtSQLServerName);
			this.gbSQL.Controls.Add(this.lblSQLDatabase);
			this.gbSQL.Controls.Add(this.txtSQLDatabase);
			this.gbSQL.Controls.Add(this.rbUseWindowsAuthendication);
			this.gbSQL.Controls.Add(this.rbUseSQLAuthendication);
			this.gbSQL.Controls.Add(this.lblSQLUsername);
			this.gbSQL.Controls.Add(this.txtSQLUsername);
			this.gbSQL.Controls.Add(this.txtSQLPassword);
			this.gbSQL.Controls.Add(this.lblSQLDataFilePath);
			this.gbSQL.Controls.Add(this.txtSQLDataFilePath);
			this.gbSQL.Location = new System.Drawing.Point(10, 46);
			this.gbSQL.Size = new System.Drawing.Size(436, 152);
			this.gbSQL.Text = "SQL Server";
			this.gbSQL.Name = "gbSQL";
			// 
			// lblSQLServerName
			// 
			this.lblSQLServerName.Location = new System.Drawing.Point(10, 21);
			this.lblSQLServerName.Size = new System.Drawing.Size(110, 20);
			this.lblSQLServerName.Text = "Server";
			this.lblSQLServerName.Name = "lblSQLServerName";
			// 
			// txtSQLServerName
			// 
			this.txtSQLServerName.Location = new System.Drawing.Point(120, 18);
			this.txtSQLServerName.Size = new System.Drawing.Size(300, 20);
			this.txtSQLServerName.Name = "txtSQLServerName";
			// 
			// lblSQLDatabase
			// 
			this.lblSQLDatabase.Location = new System.Drawing.Point(10, 45);
			this.lblSQLDatabase.Size = new System.Drawing.Size(110, 20);
			this.lblSQLDatabase.Text = "Database";
			this.lblSQLDatabase.Name = "lblSQLDatabase";
			// 
			// txtSQLDatabase
			// 
			this.txtSQLDatabase.Location = new System.Drawing.Point(120, 42);
			this.txtSQLDatabase.Size = new System.Drawing.Size(300, 20);
			this.txtSQLDatabase.Name = "txtSQLDatabase";
			// 
			// rbUseWindowsAuthendication
			// 
			this.rbUseWindowsAuthendication.Location = new System.Drawing.Point(120, 66);
			this.rbUseWindowsAuthendication.Size = new System.Drawing.Size(140, 20);
			this.rbUseWindowsAuthendication.Text = "Windows login";
			this.rbUseWindowsAuthendication.Name = "rbUseWindowsAuthendication";
			this.rbUseWindowsAuthendication.CheckedChanged += new System.EventHandler(this.rbUseWindowsAuthendication_CheckedChanged);
			// 
			// rbUseSQLAuthendication
			// 
			this.rbUseSQLAuthendication.Location = new System.Drawing.Point(270, 66);
			this.rbUseSQLAuthendication.Size = new System.Drawing.Size(150, 20);
			this.rbUseSQLAuthendication.Text = "SQL Server login";
			this.rbUseSQLAuthendication.Name = "rbUseSQLAuthendication";
			this.rbUseSQLAuthendication.CheckedChanged += new System.EventHandler(this.rbUseSQLAuthendication_CheckedChanged);
			// 
			// lblSQLUsername
			// 
			this.lblSQLUsername.Location = new System.Drawing.Point(10, 93);
			this.lblSQLUsername.Size = new System.Drawing.Size(110, 20);
			this.lblSQLUsername.Text = "User / Password";
			this.lblSQLUsername.Name = "lblSQLUsername";
			// 
			// txtSQLUsername
			// 
			this.txtSQLUsername.Location = new System.Drawing.Point(120, 90);
			this.txtSQLUsername.Size = new System.Drawing.Size(145, 20);
			this.txtSQLUsername.Name = "txtSQLUsername";
			// 
			// txtSQLPassword
			// 
			this.txtSQLPassword.Location = new System.Drawing.Point(275, 90);
			this.txtSQLPassword.Size = new System.Drawing.Size(145, 20);
			this.txtSQLPassword.PasswordChar = '*';
			this.txtSQLPassword.Name = "txtSQLPassword";
			// 
			// lblSQLDataFilePath
			// 
			this.lblSQLDataFilePath.Location = new System.Drawing.Point(10, 121);
			this.lblSQLDataFilePath.Size = new System.Drawing.Size(110, 20);
			this.lblSQLDataFilePath.Text = "Data File Folder";
			this.lblSQLDataFilePath.Name = "lblSQLDataFilePath";
			// 
			// txtSQLDataFilePath
			// 
			this.txtSQLDataFilePath.Location = new System.Drawing.Point(120, 118);
			this.txtSQLDataFilePath.Size = new System.Drawing.Size(300, 20);
			this.txtSQLDataFilePath.Name = "txtSQLDataFilePath";
			// 
			// frmEncryptionKey
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.AutoSize = true;
			this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.ClientSize = new System.Drawing.Size(480, 282);
			this.Padding = new System.Windows.Forms.Padding(0, 0, 12, 12);
			this.Controls.Add(this.lblHead);
			this.Controls.Add(this.grpWebInput);
			this.Controls.Add(this.grpInput);
			this.Controls.Add(this.grpRestore);
			this.Controls.Add(this.grpProgress);
			this.Controls.Add(this.btnHelp);
			this.Controls.Add(this.btnBack);
			this.Controls.Add(this.btnNext);
			this.Controls.Add(this.btnCancel);
			this.Controls.Add(this.gbFTP);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.MaximizeBox = false;
			this.Name = "frmEncryptionKey";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Restore Agent";
			this.Load += new System.EventHandler(this.frmEncryptionKey_Load);
			this.grpWebInput.ResumeLayout(false);
			this.grpInput.ResumeLayout(false);
			this.grpRestore.ResumeLayout(false);
			this.grpProgress.ResumeLayout(false);
			this.gbFTP.ResumeLayout(false);
			this.gbSQL.ResumeLayout(false);
			this.ResumeLayout(false);
		}

		private System.Windows.Forms.Label lblHead;
		private System.Windows.Forms.GroupBox grpWebInput;
		private System.Windows.Forms.RadioButton rdBtn;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.TextBox txtWebKeyLocation;
		private System.Windows.Forms.Button btnWebBrowseKey;
		private System.Windows.Forms.RadioButton rdManualBtn;
		private System.Windows.Forms.GroupBox grpInput;
		private System.Windows.Forms.Label lblRoot;
		private System.Windows.Forms.TextBox txtRoot;
		private System.Windows.Forms.Button btnBrowseRoot;
		private System.Windows.Forms.Label lblEncryptionKey;
		private System.Windows.Forms.TextBox txtEncryptionKey;
		private System.Windows.Forms.TextBox txtEnKey;
		private System.Windows.Forms.Button btnKeyFile;
		private System.Windows.Forms.RadioButton rbHex;
		private System.Windows.Forms.RadioButton rbAscii;
		private System.Windows.Forms.CheckBox chkText;
		private System.Windows.Forms.TextBox txtTemp;
		private System.Windows.Forms.Button btnLocalAdvanced;
		private System.Windows.Forms.GroupBox grpRestore;
		private System.Windows.Forms.Label lblFTPUser;
		private System.Windows.Forms.TextBox txtFTPUser;
		private System.Windows.Forms.Label lblFTPPassword;
		private System.Windows.Forms.TextBox txtFTPPassword;
		private System.Windows.Forms.Label lblFTPAccountGroup;
		private System.Windows.Forms.TextBox txtFTPAccountGroup;
		private System.Windows.Forms.Label lblKey;
		private System.Windows.Forms.TextBox txtKey;
		private System.Windows.Forms.TextBox txtEKey;
		private System.Windows.Forms.Button btnKey;
		private System.Windows.Forms.RadioButton rbHexFormat;
		private System.Windows.Forms.RadioButton rbAsciiFormat;
		private System.Windows.Forms.CheckBox chkAscii;
		private System.Windows.Forms.TextBox txtFTPURL;
		private System.Windows.Forms.TextBox txtFTPPort;
		private System.Windows.Forms.Button btnAdvanced;
		private System.Windows.Forms.GroupBox grpProgress;
		private System.Windows.Forms.Label lblProgress;
		private System.Windows.Forms.ProgressBar prgDisaster;
		private System.Windows.Forms.Button btnHelp;
		private System.Windows.Forms.Button btnBack;
		private System.Windows.Forms.Button btnNext;
		private System.Windows.Forms.Button btnCancel;
		private System.Windows.Forms.GroupBox gbFTP;
		private System.Windows.Forms.RadioButton rbAccess;
		private System.Windows.Forms.RadioButton rbSQL;
		private System.Windows.Forms.GroupBox gbSQL;
		private System.Windows.Forms.Label lblSQLServerName;
		private System.Windows.Forms.TextBox txtSQLServerName;
		private System.Windows.Forms.Label lblSQLDatabase;
		private System.Windows.Forms.TextBox txtSQLDatabase;
		private System.Windows.Forms.RadioButton rbUseWindowsAuthendication;
		private System.Windows.Forms.RadioButton rbUseSQLAuthendication;
		private System.Windows.Forms.Label lblSQLUsername;
		private System.Windows.Forms.TextBox txtSQLUsername;
		private System.Windows.Forms.TextBox txtSQLPassword;
		private System.Windows.Forms.Label lblSQLDataFilePath;
		private System.Windows.Forms.TextBox txtSQLDataFilePath;
		private System.Windows.Forms.FolderBrowserDialog fldrBrowserDlg;
		private Dart.PowerTCP.Ftp.Ftp ftpClient;
	}
}
