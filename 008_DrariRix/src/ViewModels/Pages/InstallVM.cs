using System.ComponentModel;
using System.Windows;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using DrariRix.Models;

namespace DrariRix.ViewModels.Pages
{
    /// <summary>
    /// Installs the detected patches and SoftPAQs off the UI thread (download, signature check and move, launch), then
    /// shows the outcome on the Complete page.
    /// </summary>
    public class InstallVM : ViewModelBase
    {
        private BackgroundWorker bw = new BackgroundWorker();
        private static CommonFunctions cf = new CommonFunctions();

        public InstallVM()
        {
            bw.DoWork += new DoWorkEventHandler(bw_DoWork);
            bw.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bw_RunWorkerCompleted);
            if (!DesignerProperties.GetIsInDesignMode(new DependencyObject()))
                bw.RunWorkerAsync();
        }

        private void bw_DoWork(object sender, DoWorkEventArgs e)
        {
            string[] strListPatches = GlobalDataClass.strArrayGARRIRADetectObjectList;
            int intReturnCode = cf.DownloadPatchFiles(strListPatches, GlobalDataClass.ServerLocation);
            intReturnCode += cf.VerifyAndMovePatchCabs(strListPatches);
            e.Result = intReturnCode + cf.LaunchPatches(strListPatches);
        }

        /// <summary>
        /// The steps' codes are summed; installers that asked for a reboot (3010, which LaunchPatches has passed on
        /// to GARRIRA /Reboot) count as success.
        /// </summary>
        private void bw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            GlobalDataClass.CompleteMessageToken = ((int)e.Result % 3010 == 0) ? "SystemUpToDate" : "GeneralErrorOccurred";
            Navigator.NavigateToUserControl(new Views.Pages.Complete());
        }
    }
}
