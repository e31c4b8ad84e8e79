/*
 * Edits the FTP address and port held in General, and an override root folder held in
 * rbManager.strOverrideRoot. The constructor and PopulateInfo copy General's values into the text
 * boxes, and OK copies them back even though the designer hides those boxes. On load, the override
 * checkbox is hidden when OverrideDR.INI exists in the executable's folder.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace RBRestoreControl {
	public partial class frmServer : System.Windows.Forms.Form {
		private System.ComponentModel.IContainer components = null;
		string strServerAddress = null;
		string strServerPort = null;
		bool bChanged = false;
		/// <summary>
		/// Set by PopulateInfo; when true, the server text boxes keep their current contents.
		/// </summary>
		bool bLocalRestore = false;

		public frmServer() {
			InitializeComponent();
			txtServerAddress.Text = General.FTPURL;
			txtServerPort.Text = General.FTPPort;
		}

		public void PopulateInfo(bool bLocal) {
			bLocalRestore = bLocal;
			if (!bLocalRestore) {
				txtServerAddress.Text = General.FTPURL;
				txtServerPort.Text = General.FTPPort;
			}
		}

		private void btnOK_Click(object sender, EventArgs e) {
			General.FTPURL = txtServerAddress.Text;
			General.FTPPort = txtServerPort.Text;
			// With override checked, a blank or whitespace-only root clears the stored root and
			// keeps the form open for correction.
			if (cbOverrideDR.Checked) {
				if (txtRoot.Text.Trim() != "") {
					// The untrimmed text is stored, so surrounding spaces are kept.
					rbManager.strOverrideRoot = txtRoot.Text;
					this.Close();
				}
				else {
					rbManager.strOverrideRoot = "";
					MessageBox.Show("Please enter a valid User Root Folder", "User Root Folder", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					txtRoot.Focus();
				}
			}
			else {
				rbManager.strOverrideRoot = "";
				this.Close();
			}

		}

		private void btnCancel_Click(object sender, EventArgs e) {
			bChanged = false;
			this.Close();
		}

		private void btnBrowseTempLocation_Click(object sender, EventArgs e) {
			// The temp location changes only when the user confirms the folder dialog.
			if (System.Windows.Forms.DialogResult.OK == fldrBrowserDlg.ShowDialog()) { txtTempLocation.Text = fldrBrowserDlg.SelectedPath; }
		}

		private void cbOverrideDR_CheckedChanged(object sender, EventArgs e) {
			txtRoot.Visible = cbOverrideDR.Checked;
			lblRoot.Visible = cbOverrideDR.Checked;
		}

		private void frmServer_Load(object sender, EventArgs e) {
			string strPath = System.IO.Path.GetDirectoryName(Application.ExecutablePath);
			strPath = rbManager.AppendBS(strPath) + "OverrideDR.INI";
			// A hidden checkbox keeps its initial unchecked state, so OK then always clears the
			// override root.
			if (System.IO.File.Exists(strPath)) { cbOverrideDR.Visible = false; } else { cbOverrideDR.Visible = true; }

			// CheckedChanged fires only on a change, so the initial visibility is set here.
			txtRoot.Visible = cbOverrideDR.Checked;
			lblRoot.Visible = cbOverrideDR.Checked;
		}
	}
}
