using System;
using System.Windows.Forms;

namespace Restore.UIControls
{
    /// <summary>
    /// The "Loading" dialog the control holds open while its host searches the catalog.
    /// A search that ends before the dialog is on screen leaves a close request that the
    /// next showing takes at once; SearchBegun clears what an earlier search left.
    /// </summary>
    public class frmLoading : Form
    {
        private Label lblLoading;
        private ProgressBar pbLoading;
        private bool bSearching;
        private bool bClosePending;

        public frmLoading()
        {
            lblLoading = new Label();
            pbLoading = new ProgressBar();
            SuspendLayout();
            lblLoading.Text = "Loading Please Wait ...";
            lblLoading.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            lblLoading.SetBounds(12, 12, 260, 24);
            pbLoading.Style = ProgressBarStyle.Marquee;
            pbLoading.SetBounds(12, 44, 260, 18);
            ClientSize = new System.Drawing.Size(284, 76);
            Controls.Add(lblLoading);
            Controls.Add(pbLoading);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            ControlBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Loading";
            ResumeLayout(false);
        }

        /// <summary>A search starts: the dialog will close when it ends.</summary>
        public void SearchBegun()
        {
            bSearching = true;
            bClosePending = false;
        }

        /// <summary>The search ended: close the dialog, or have it close as soon as it shows.</summary>
        public new void Close()
        {
            if (!bSearching)
                return;
            bSearching = false;
            if (Visible)
                base.Close();
            else
                bClosePending = true;
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            if (bClosePending)
            {
                bClosePending = false;
                base.Close();
            }
        }
    }
}
