/*
 * Starts an updater pass when the loading page's view model is created, and turns the result into
 * navigation. The constructor sends CloseSafely through a DORDALIOCommunicator, then runs
 * DrariRixLoading.PerformDrariRixLoading on a BackgroundWorker, skipping this in the designer.
 * When the pass returns a token, the completed handler detaches both worker handlers and picks a
 * page or overlay from it, setting GlobalDataClass fields first where needed. An exception during
 * the pass ends the process instead of producing a page.
 */
using System;
using System.Windows;

using IXVEVO.SupportFramework.UI.ViewModel;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.Communicator;
using System.ComponentModel;



using DrariRix.Models;
using DrariRix.Views.Pages;
using DrariRix.Views.Overlays;

namespace DrariRix.ViewModels.Pages
{
    public class LoadingVM : ViewModelBase
    {
        #region Instance Variables

        private string _loadingtext;
        #endregion

        private Translations trans = new Translations();
        private BackgroundWorker bw = new BackgroundWorker();
        private static CommonFunctions cf = new CommonFunctions();
        private static LogWriter LogWrite = new LogWriter();

        /// <summary>
        /// This is the constructor.
        /// </summary>
        public LoadingVM()
        {
            //Communicate a close safely event to communicate an application exit
            IHPSACommunicator Communicator = new DORDALIOCommunicator();
            Communicator.CloseSafely();

            bw.WorkerReportsProgress = true;
            bw.WorkerSupportsCancellation = true;
            bw.DoWork += new DoWorkEventHandler(bw_DoWork);
            bw.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bw_RunWorkerCompleted);

            // In the designer the worker is not started, so no updater steps, sleeps or process
            // exits run while the view is being edited.
            if (!DesignerProperties.GetIsInDesignMode(new DependencyObject()))
                bw.RunWorkerAsync();
        }

        /// <summary>
        /// Removing with new delegate instances works because delegates compare equal when their
        /// target and method match.
        /// </summary>
        private void DestroyHandlers()
        {
            bw.DoWork -= new DoWorkEventHandler(bw_DoWork);
            bw.RunWorkerCompleted -= new RunWorkerCompletedEventHandler(bw_RunWorkerCompleted);
        }

        /// <summary>
        /// Runs on the BackgroundWorker thread, and the returned token travels to
        /// bw_RunWorkerCompleted through e.Result. The catch sends a report with code 98885 and
        /// exits with that same code, so no page is shown after an exception.
        /// </summary>
        private void bw_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                DrariRixLoading DrariRixLoad = new DrariRixLoading();
                e.Result = DrariRixLoad.PerformDrariRixLoading();
            }
            catch (Exception ex)
            {
                    LogWrite.addEntry("App.StartUp(): Catch statement e = " + ex.Message);
                    cf.CreateSendReport(98885, GlobalDataClass.strLaunchPoint);
                    LogWrite.addEntry("App.StartUp(): Catch statement: WaitWindow.exe closed.");
                    cf.killProcess("WaitWindow.exe", true);
                    Environment.Exit(98885);
            }

        }

        private void bw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // Detaches the worker handlers, so a later start of this worker raises no work or
            // completion in this view model.
            this.DestroyHandlers();
            
            // e.Result return define: 
            // SystemUpToDate --> go to complete page normally.
            // NoInternet --> show no internet overlay and option retry to continue loading/clicking next will close app.            
            string strLoadingPageReturnValue = (string)e.Result;
            // "UserPromptNoPostponed" is not returned by PerformDrariRixLoading. Any token it
            // does not match, including a null result, falls through to the up-to-date Complete
            // page.
            switch (strLoadingPageReturnValue)
            {
                case "SystemUpToDate":
                    // Pages of type Complete get their message from CompleteMessageToken, which is
                    // set before navigating. InstallPatches and UserUpdatePromptNeeded leave the
                    // token unchanged.
                    GlobalDataClass.CompleteMessageToken = "SystemUpToDate";
                    Navigator.NavigateToUserControl(new Views.Pages.Complete());
                    break;
                case "InstallPatches":
                    Navigator.NavigateToUserControl(new Views.Pages.Install());
                    break;
                case "NoInternet":
                    // Both offline tokens show the same NoInternet overlay and clear
                    // InternetRetry. They differ only in NoInternetPromptCaller, which is set to
                    // Loading or Install.
                    ViewModels.Main.MainWindowVM.InternetRetry = false;
                    GlobalDataClass.NoInternetPromptCaller = "Loading";
                    Navigator.SetOverlayContent(new Views.Overlays.NoInternet());
                    Navigator.SetOverlayVisibility(true);                    
                    break;
                case "NoInternetInstall":
                    ViewModels.Main.MainWindowVM.InternetRetry = false;
                    GlobalDataClass.NoInternetPromptCaller = "Install";
                    Navigator.SetOverlayContent(new Views.Overlays.NoInternet());
                    Navigator.SetOverlayVisibility(true);
                    break;
                case "UserPromptNoPostponed":
                    GlobalDataClass.CompleteMessageToken = "UserPromptNoPostponed";
                    Navigator.NavigateToUserControl(new Views.Pages.Complete());
                    break;
                case "GeneralErrorOccurred":
                    GlobalDataClass.CompleteMessageToken = "GeneralErrorOccurred";
                    Navigator.NavigateToUserControl(new Views.Pages.Complete());
                    break;
                case "UserUpdatePromptNeeded":
                    Navigator.NavigateToUserControl(new Views.Pages.PromptUpdate());
                    break;
                default:
                    GlobalDataClass.CompleteMessageToken = "SystemUpToDate";
                    Navigator.NavigateToUserControl(new Views.Pages.Complete());
                    break;
            }
        }
        
        #region Properties

        /// <summary>
        /// Specifies the text displayed below the loader. 
        /// Setting this to null or empty will hide the control.
        /// </summary>
        public string LoadingText
        {
            get
            {
                // The backing field starts null, so the first get copies Translations.LoadingText.
                // If the field is later set to null, the next get copies it again.
                if (_loadingtext == null)
                    _loadingtext = trans.LoadingText;
                return _loadingtext;
            }
            set
            {

                _loadingtext = value;

            }
        }
        #endregion
    }
}
