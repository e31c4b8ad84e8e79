namespace JalriLin
{
    // The designer's part of the dialog: the form holding 016's control, the handlers wired.
    public partial class jalriLin
    {
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.ftp1 = new Dart.PowerTCP.Ftp.Ftp(this.components);
            this.RBrestoreUI = new Restore.UIControls.RestoreUIControl();
            this.SuspendLayout();
            // 
            // RBrestoreUI
            // 
            this.RBrestoreUI.BackColor = System.Drawing.SystemColors.Window;
            this.RBrestoreUI.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.RBrestoreUI.Dock = System.Windows.Forms.DockStyle.Fill;
            this.RBrestoreUI.Location = new System.Drawing.Point(0, 0);
            this.RBrestoreUI.Name = "RBrestoreUI";
            this.RBrestoreUI.Size = new System.Drawing.Size(862, 478);
            this.RBrestoreUI.TabIndex = 0;
            this.RBrestoreUI.Load += new System.EventHandler(this.RBrestoreUI_Load);
            WireRestoreUI();
            // 
            // jalriLin
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(862, 478);
            this.Controls.Add(this.RBrestoreUI);
            this.Name = "jalriLin";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Select Files To Delete";
            this.Load += new System.EventHandler(this.jalriLin_Load);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// The silent interface's part (no window): 016's control built for a caller without one, restoring to
        /// strRedirectPath, with the same handlers.
        /// </summary>
        private void InitializeControls(bool bSilent, string strRedirectPath)
        {
            this.RBrestoreUI = new Restore.UIControls.RestoreUIControl(bSilent, strRedirectPath);
            WireRestoreUI();
        }

        private void WireRestoreUI()
        {
            this.RBrestoreUI.Cancelled += new System.EventHandler(this.RBrestoreUI_Cancel);
            this.RBrestoreUI.SearchStarted += new Restore.UIControls.SearchEventHandler(this.RBrestoreUI_SearchStarted);
            this.RBrestoreUI.Checked += new Restore.UIControls.CheckEventHandler(this.RBrestoreUI_Checked);
            this.RBrestoreUI.FileInfoRequested += new Restore.UIControls.FileInfoEventHandler(this.RBrestoreUI_FileInfoRequested);
            this.RBrestoreUI.RestoreStarted += new Restore.UIControls.RestoreEventHandler(this.RBrestoreUI_RestoreStarted);
            this.RBrestoreUI.FileRestoreFinished += new Restore.UIControls.FileRestoreDoneEventHandler(this.RBrestoreUI_FileRestoreFinished);
            this.RBrestoreUI.RestoreFinished += new Restore.UIControls.RestoreDoneEventHandler(this.RBrestoreUI_RestoreFinished);
        }
    }
}
