using System;
using System.Drawing;
using System.Windows.Forms;

namespace InstallDORDALIO
{
    /// <summary>
    /// Last dialog of an attended install: tells the user whether the install succeeded for the given exit code.
    /// </summary>
    public class Completed : Form
    {
        internal Completed(string exitCode)
        {
            Label lblResult = new Label();
            Button btnOK = new Button();
            lblResult.Dock = DockStyle.Top;
            lblResult.Size = new Size(375, 60);
            lblResult.TextAlign = ContentAlignment.MiddleCenter;
            lblResult.Text = exitCode == "0"
                ? Program.InstallSettings.getResourceTranslation("Install_Completed")
                : Program.InstallSettings.getResourceTranslation("Install_Failed") + " " + exitCode;
            btnOK.Text = "OK";
            btnOK.DialogResult = DialogResult.OK;
            btnOK.Location = new Point(150, 70);
            this.AcceptButton = btnOK;
            this.ClientSize = new Size(375, 105);
            this.Controls.Add(btnOK);
            this.Controls.Add(lblResult);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "IXVEVO Support Assistant";
        }
    }
}
