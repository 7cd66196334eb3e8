using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace UninstallDORDALIO
{
    /// <summary>
    /// Last step of a full uninstall: cleans up the OEM help and support content, refreshes it with the help updater
    /// that temp.bat copied to the temp folder, adds that log to the uninstall log and closes itself.
    /// </summary>
    public class PostInstall : Form
    {
        private BackgroundWorker bgCleanup = new BackgroundWorker();

        internal PostInstall(bool bIsSilent)
        {
            Label lblUninstall = new Label();
            ProgressBar progressBar1 = new ProgressBar();
            lblUninstall.Dock = DockStyle.Top;
            lblUninstall.Size = new Size(375, 42);
            lblUninstall.TextAlign = ContentAlignment.MiddleCenter;
            lblUninstall.Text = Program.UninstallSettings.getResourceTranslation("Uninstall_Finishing");
            progressBar1.Style = ProgressBarStyle.Marquee;
            progressBar1.SetBounds(12, 60, 351, 23);
            this.ClientSize = new Size(375, 112);
            this.Controls.Add(progressBar1);
            this.Controls.Add(lblUninstall);
            this.ControlBox = false;
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "IXVEVO Support Assistant";
            this.TopMost = true;
            if (bIsSilent)
            {
                this.WindowState = FormWindowState.Minimized;
                this.ShowInTaskbar = false;
            }
            bgCleanup.DoWork += delegate
            {
                HelpAndSupport.CleanupHSC();
                HelpAndSupport.RunHelpUpdater(Environment.GetEnvironmentVariable("temp"));
            };
            bgCleanup.RunWorkerCompleted += delegate (object sender, RunWorkerCompletedEventArgs e)
            {
                Program.sbInstall.Append(HelpAndSupport.sbInstall.ToString());
                if (e.Error != null)
                    Program.sbInstall.AppendLine("An Error occured in PostInstall: " + e.Error.Message);
                this.Close();
            };
            this.Load += delegate { bgCleanup.RunWorkerAsync(); };
        }
    }
}
