/*
 * Lays out a form filled by one restore control and routes that control's events to this form's
 * handlers.
 */
using System;
using System.Data;
using System.Windows.Forms;

namespace RBRestoreControl
{

	public partial class rbRestoreControl: System.Windows.Forms.Form
	{
		private Restore.UIControls.RestoreUIControl RBrestoreUI;

		private void InitializeComponent()
		{
			this.RBrestoreUI = new Restore.UIControls.RestoreUIControl();
			this.SuspendLayout();
			// 
			// RBrestoreUI
			// 
			this.RBrestoreUI.BackColor = System.Drawing.SystemColors.Window;
			this.RBrestoreUI.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.RBrestoreUI.Dock = System.Windows.Forms.DockStyle.Fill;
			this.RBrestoreUI.ImeMode = System.Windows.Forms.ImeMode.NoControl;
			this.RBrestoreUI.Location = new System.Drawing.Point(0, 0);
			this.RBrestoreUI.Name = "RBrestoreUI";
			this.RBrestoreUI.Size = new System.Drawing.Size(862, 478);
			this.RBrestoreUI.TabIndex = 0;
			this.RBrestoreUI.Load += new System.EventHandler(this.RBrestoreUI_Load);
			this.RBrestoreUI.Cancelled += new System.EventHandler(this.RBrestoreUI_Cancel);
			this.RBrestoreUI.RestoreFinished += new Restore.UIControls.RestoreDoneEventHandler(this.RBrestoreUI_RestoreFinished);
			this.RBrestoreUI.RestoreStarted += new Restore.UIControls.RestoreEventHandler(this.RBrestoreUI_RestoreStarted);
			this.RBrestoreUI.FileInfoRequested += new Restore.UIControls.FileInfoEventHandler(this.RBrestoreUI_FileInfoRequested);
			this.RBrestoreUI.SearchStarted += new Restore.UIControls.SearchEventHandler(this.RBrestoreUI_SearchStarted);
			this.RBrestoreUI.Checked += new Restore.UIControls.CheckEventHandler(this.RBrestoreUI_Checked);
			this.RBrestoreUI.FileRestoreFinished += new Restore.UIControls.FileRestoreDoneEventHandler(this.RBrestoreUI_FileRestoreFinished);
			// 
			// rbRestoreControl
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(862, 478);
			this.Controls.Add(this.RBrestoreUI);
			this.Name = "rbRestoreControl";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Select Files to Restore";
			this.Load += new System.EventHandler(this.rbRestoreControl_Load);
			this.ResumeLayout(false);
		}

		private static bool bDevLog = false;
		/// <summary>
		/// These tables are static, so every instance of the form shares them.
		/// </summary>
		private static DataTable dsLongPaths = new DataTable();
		private static DataTable dsVMs = new DataTable();
		private static DataTable dsLPaths256 = new DataTable();
		private static DataTable dsTempPath = new DataTable();
		private static String strFleName = "";

		public delegate void IdleDelegate();
	}
}
