using System;
using System.Windows.Forms;

namespace Restore.UIControls
{
    /// <summary>
    /// Asked when a SharePoint backup is to go to a new server instead of its original place:
    /// OK sets the new-server restore, Cancel leaves the item unmarked (bCancalled).
    /// </summary>
    public class SpRedirectRestore : Form
    {
        public bool bCancalled = true;

        private Label lblInfo;
        private Button btnOK;
        private Button btnCancel;

        public SpRedirectRestore()
        {
            lblInfo = new Label();
            btnOK = new Button();
            btnCancel = new Button();
            SuspendLayout();
            lblInfo.Text = "The contents and settings of SharePoint will be restored to a new server.";
            lblInfo.SetBounds(12, 12, 360, 40);
            btnOK.Text = "OK";
            btnOK.SetBounds(216, 64, 75, 23);
            btnOK.Click += new EventHandler(btnOK_Click);
            btnCancel.Text = "Cancel";
            btnCancel.SetBounds(297, 64, 75, 23);
            btnCancel.Click += new EventHandler(btnCancel_Click);
            ClientSize = new System.Drawing.Size(384, 99);
            Controls.Add(lblInfo);
            Controls.Add(btnOK);
            Controls.Add(btnCancel);
            AcceptButton = btnOK;
            CancelButton = btnCancel;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = "SharePoint Restore - New Server";
            ResumeLayout(false);
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            Manager.SPNewRestore = true;
            bCancalled = false;
            Close();
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            bCancalled = true;
            Close();
        }
    }
}
