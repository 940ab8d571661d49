/*
 * A small fixed dialog with no control box or taskbar entry, showing a progress bar above a status
 * label; SetProgress updates both.
 */
using System;
using System.Windows.Forms;

namespace FRxConversionAssistant
{
    /// <summary>
    /// A modeless progress window. Its callers work on the UI thread, so SetProgress repaints it
    /// at once.
    /// </summary>
    public class frmProgress : Form
    {
        private ProgressBar pbProgress;
        private Label lblStatus;

        public frmProgress()
        {
            InitializeComponent();
        }

        private void InitializeComponent()
        {
            this.pbProgress = new ProgressBar();
            this.lblStatus = new Label();
            this.SuspendLayout();
            this.pbProgress.Name = "pbProgress";
            this.lblStatus.Name = "lblStatus";
            this.Name = "frmProgress";
            this.pbProgress.SetBounds(12, 12, 360, 23);
            this.lblStatus.SetBounds(12, 44, 360, 20);
            this.ClientSize = new System.Drawing.Size(384, 76);
            this.Controls.Add(this.pbProgress);
            this.Controls.Add(this.lblStatus);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.ControlBox = false;
            this.ShowInTaskbar = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.ResumeLayout(false);
        }

        public void SetProgress(int percent, string status)
        {
            // ProgressBar.Value throws outside 0 to 100, so the percent is clamped first: 150
            // shows as 100 and -5 as 0.
            this.pbProgress.Value = Math.Max(0, Math.Min(100, percent));
            this.lblStatus.Text = status;
            this.Refresh();
        }
    }
}
