namespace RBRestoreControl {
	public partial class frmServer : System.Windows.Forms.Form {
		protected override void Dispose(bool disposing) {
			if (disposing && (components != null)) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent() {
			this.grpServer = new System.Windows.Forms.GroupBox();
			this.btnBrowseTempLocation = new System.Windows.Forms.Button();
			this.txtTempLocation = new System.Windows.Forms.TextBox();
			this.lblTempLOcation = new System.Windows.Forms.Label();
			this.cmbMethod = new System.Windows.Forms.ComboBox();
			this.lblMethod = new System.Windows.Forms.Label();
			this.txtServerPort = new System.Windows.Forms.TextBox();
			this.txtServerAddress = new System.Windows.Forms.TextBox();
			this.lblPort = new System.Windows.Forms.Label();
			this.label1 = new System.Windows.Forms.Label();
			this.btnOK = new System.Windows.Forms.Button();
			this.btnCancel = new System.Windows.Forms.Button();
			this.fldrBrowserDlg = new System.Windows.Forms.FolderBrowserDialog();
			this.txtRoot = new System.Windows.Forms.TextBox();
			this.cbOverrideDR = new System.Windows.Forms.CheckBox();
			this.lblRoot = new System.Windows.Forms.Label();
			this.grpServer.SuspendLayout();
			this.SuspendLayout();
			// 
			// grpServer
			// 
			this.grpServer.Controls.Add(this.lblRoot);
			this.grpServer.Controls.Add(this.txtRoot);
			this.grpServer.Controls.Add(this.cbOverrideDR);
			this.grpServer.Controls.Add(this.btnBrowseTempLocation);
			this.grpServer.Controls.Add(this.txtTempLocation);
			this.grpServer.Controls.Add(this.lblTempLOcation);
			this.grpServer.Controls.Add(this.cmbMethod);
			this.grpServer.Controls.Add(this.lblMethod);
			this.grpServer.Controls.Add(this.txtServerPort);
			this.grpServer.Controls.Add(this.txtServerAddress);
			this.grpServer.Controls.Add(this.lblPort);
			this.grpServer.Controls.Add(this.label1);
			this.grpServer.Location = new System.Drawing.Point(7, 6);
			this.grpServer.Name = "grpServer";
			this.grpServer.Size = new System.Drawing.Size(382, 109);
			this.grpServer.TabIndex = 0;
			this.grpServer.TabStop = false;
			this.grpServer.Text = "Server Parameters";
			// 
			// btnBrowseTempLocation
			// 
			this.btnBrowseTempLocation.Location = new System.Drawing.Point(314, 52);
			this.btnBrowseTempLocation.Name = "btnBrowseTempLocation";
			this.btnBrowseTempLocation.Size = new System.Drawing.Size(32, 20);
			this.btnBrowseTempLocation.TabIndex = 32;
			this.btnBrowseTempLocation.Text = "...";
			this.btnBrowseTempLocation.UseVisualStyleBackColor = true;
			this.btnBrowseTempLocation.Click += new System.EventHandler(this.btnBrowseTempLocation_Click);
			// 
			// txtTempLocation
			// 
			this.txtTempLocation.Location = new System.Drawing.Point(154, 52);
			this.txtTempLocation.Name = "txtTempLocation";
			this.txtTempLocation.Size = new System.Drawing.Size(155, 20);
			this.txtTempLocation.TabIndex = 31;
			// 
			// lblTempLOcation
			// 
			this.lblTempLOcation.Location = new System.Drawing.Point(52, 55);
			this.lblTempLOcation.Name = "lblTempLOcation";
			this.lblTempLOcation.Size = new System.Drawing.Size(94, 20);
			this.lblTempLOcation.TabIndex = 33;
			this.lblTempLOcation.Text = "Temp Location";
			this.lblTempLOcation.TextAlign = System.Drawing.ContentAlignment.TopRight;
			// 
			// cmbMethod
			// 
			this.cmbMethod.AllowDrop = true;
			this.cmbMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cmbMethod.FormattingEnabled = true;
			this.cmbMethod.Items.AddRange(new object[] {
            "Try all Methods",
            "DES (8.2 Compatible)",
            "DES (8.3 Standard)",
            "TDES (Triple DES)",
            "Blowfish (Variable Key)",
            "AES 128-Bit",
            "AES 192-Bit",
            "AES 256-Bit"});
			this.cmbMethod.Location = new System.Drawing.Point(154, 19);
			this.cmbMethod.Name = "cmbMethod";
			this.cmbMethod.Size = new System.Drawing.Size(192, 21);
			this.cmbMethod.TabIndex = 28;
			// 
			// lblMethod
			// 
			this.lblMethod.Location = new System.Drawing.Point(46, 22);
			this.lblMethod.Name = "lblMethod";
			this.lblMethod.Size = new System.Drawing.Size(100, 23);
			this.lblMethod.TabIndex = 30;
			this.lblMethod.Text = "Encryption Method";
			this.lblMethod.TextAlign = System.Drawing.ContentAlignment.TopRight;
			// 
			// txtServerPort
			// 
			this.txtServerPort.Location = new System.Drawing.Point(154, 132);
			this.txtServerPort.Name = "txtServerPort";
			this.txtServerPort.Size = new System.Drawing.Size(68, 20);
			this.txtServerPort.TabIndex = 3;
			this.txtServerPort.Visible = false;
			// 
			// txtServerAddress
			// 
			this.txtServerAddress.Location = new System.Drawing.Point(154, 107);
			this.txtServerAddress.Name = "txtServerAddress";
			this.txtServerAddress.Size = new System.Drawing.Size(189, 20);
			this.txtServerAddress.TabIndex = 2;
			this.txtServerAddress.Visible = false;
			// 
			// lblPort
			// 
			this.lblPort.AutoSize = true;
			this.lblPort.Location = new System.Drawing.Point(120, 135);
			this.lblPort.Name = "lblPort";
			this.lblPort.Size = new System.Drawing.Size(26, 13);
			this.lblPort.TabIndex = 1;
			this.lblPort.Text = "Port";
			this.lblPort.Visible = false;
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(67, 105);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(79, 13);
			this.label1.TabIndex = 0;
			this.label1.Text = "Server Address";
			this.label1.Visible = false;
			// 
			// btnOK
			// 
			this.btnOK.Location = new System.Drawing.Point(91, 126);
			this.btnOK.Name = "btnOK";
			this.btnOK.Size = new System.Drawing.Size(93, 26);
			this.btnOK.TabIndex = 1;
			this.btnOK.Text = "&OK";
			this.btnOK.UseVisualStyleBackColor = true;
			this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
			// 
			// btnCancel
			// 
			this.btnCancel.Location = new System.Drawing.Point(210, 126);
			this.btnCancel.Name = "btnCancel";
			this.btnCancel.Size = new System.Drawing.Size(93, 26);
			this.btnCancel.TabIndex = 2;
			this.btnCancel.Text = "&Cancel";
			this.btnCancel.UseVisualStyleBackColor = true;
			this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
			// 
			// txtRoot
			// 
			this.txtRoot.Location = new System.Drawing.Point(218, 83);
			this.txtRoot.Name = "txtRoot";
			this.txtRoot.Size = new System.Drawing.Size(91, 20);
			this.txtRoot.TabIndex = 36;
			// 
			// cbOverrideDR
			// 
			this.cbOverrideDR.AutoSize = true;
			this.cbOverrideDR.Location = new System.Drawing.Point(66, 85);
			this.cbOverrideDR.Name = "cbOverrideDR";
			this.cbOverrideDR.Size = new System.Drawing.Size(85, 17);
			this.cbOverrideDR.TabIndex = 35;
			this.cbOverrideDR.Text = "Override DR";
			this.cbOverrideDR.UseVisualStyleBackColor = true;
			this.cbOverrideDR.CheckedChanged += new System.EventHandler(cbOverrideDR_CheckedChanged);
			// 
			// lblRoot
			// 
			this.lblRoot.AutoSize = true;
			this.lblRoot.Location = new System.Drawing.Point(151, 86);
			this.lblRoot.Name = "lblRoot";
			this.lblRoot.Size = new System.Drawing.Size(62, 13);
			this.lblRoot.TabIndex = 37;
			this.lblRoot.Text = "Root Folder";
			// 
			// frmServer
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(395, 164);
			this.Controls.Add(this.btnCancel);
			this.Controls.Add(this.btnOK);
			this.Controls.Add(this.grpServer);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.MaximizeBox = false;
			this.Name = "frmServer";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Server Parameters";
			this.Load += new System.EventHandler(this.frmServer_Load);
			this.grpServer.ResumeLayout(false);
			this.grpServer.PerformLayout();
			this.ResumeLayout(false);

		}

		private System.Windows.Forms.GroupBox grpServer;
		private System.Windows.Forms.Button btnOK;
		private System.Windows.Forms.Button btnCancel;
		private System.Windows.Forms.Label lblPort;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Button btnBrowseTempLocation;
		private System.Windows.Forms.Label lblTempLOcation;
		private System.Windows.Forms.Label lblMethod;
		public System.Windows.Forms.ComboBox cmbMethod;
		public System.Windows.Forms.TextBox txtTempLocation;
		public System.Windows.Forms.TextBox txtServerPort;
		public System.Windows.Forms.TextBox txtServerAddress;
		private System.Windows.Forms.FolderBrowserDialog fldrBrowserDlg;
		private System.Windows.Forms.TextBox txtRoot;
		private System.Windows.Forms.CheckBox cbOverrideDR;
		private System.Windows.Forms.Label lblRoot;

	}
}
