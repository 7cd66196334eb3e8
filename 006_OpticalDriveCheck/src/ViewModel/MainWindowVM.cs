using System;
using IXVEVO.SupportFramework.Logging;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.Runtime.CompilerServices;
using OpticalDriveCheck.Model;
using IXVEVO.SupportFramework.UI.ViewModel;
using IXVEVO.SupportFramework.UI.Navigation;
using OpticalDriveCheck.View.Controls;
using IXVEVO.SupportFramework.Localization;
using OpticalDriveCheck.View.Overlays;
using System.Diagnostics;


namespace OpticalDriveCheck.ViewModel
{
    class MainWindowVM : ViewModelBase
    {
        String _mainwindowtitle;
        UserControl _currentusercontrol;
        UserControl _currentoverlaycontrol;
        Visibility _overlayvisible = Visibility.Visible;
        csSettings HCSettings = new Model.csSettings();
        csODDDiags testDiag = (csODDDiags)Application.Current.Properties["ODDDiags"];
        private String feedbacktxt = null;
        private string title = null;

        public ICommand CloseApp
        {
            get;
            set;
        }

        public ICommand DispAboutCommand
        {
            get;
            set;
        }

        public ICommand CustomerFeedbackCommand
        {
            get;
            set;
        }

        public MainWindowVM()
        {
            FeedbackTxt = Translations.Instance.GetTranslationFromKey("GLB_Feedback");

            CloseApp = new RelayCommand(HandleAppExit);
            DispAboutCommand = new RelayCommand(HandleAboutCommand);
            CustomerFeedbackCommand = new RelayCommand(o => new IXVEVO.SupportFramework.UI.Utilities.CustomerFeedback().LaunchCustomerFeedback(0));
            Navigator.NavigationUpdated += HandleNavigationEvent;
            Navigator.OverlayVisibilityChanged += HandleOverlayVisibilityChanged;
            Navigator.OverlayContentChanged += HandleOverlayContentChanged;
        }

        private void HandleOverlayContentChanged(object sender, EventArgs args)
        {
            if (sender is UserControl)
                OverlayContent = (UserControl)sender;
        }

        private void HandleOverlayVisibilityChanged(object sender, EventArgs args)
        {
            if (sender is bool)
            {
                if ((bool)sender)
                {
                    IsOverlayVisible = Visibility.Visible;
                }
                else
                {
                    IsOverlayVisible = Visibility.Collapsed;
                }
            }
        }

        public void HandleAboutCommand(Object sender)
        {
            OverlayContent = new View.Overlays.AboutOverlay();
            IsOverlayVisible = Visibility.Visible;
        }

        private void HandleAppExit(Object sender)
        {
            csODDDiags testDiag = (csODDDiags)Application.Current.Properties["ODDDiags"];
            try
            {
                csODDDiags.RestoreAutoplaySetting();
                testDiag.DeleteTempFiles();
                if (testDiag.DriveSelected == UInt32.MaxValue)
                {
                    if (testDiag.TotalODDDrives == 0) // No optical drives, send report to server.
                        HCSettings.sendReportData("BranoFen", "206");
                }
                else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].bMediaDetectionTimeout) // Detection Timed out
                    HCSettings.sendReportData("BranoFen", "204");
                else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].isMediaBlank && !testDiag.ODDDrivesTest[testDiag.DriveSelected].isMediaWriteSupported) // Blank media with non-write supported drive
                    HCSettings.sendReportData("BranoFen", "205");
                else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode == csODDDiags.START_PROCESS_ERROR || testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == csODDDiags.START_PROCESS_ERROR)
                    HCSettings.sendReportData("BranoFen", "101");
                else if (testDiag.SubtestEnable[(int)csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_ERASE] && testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_ERASE].bTimeout)
                    HCSettings.sendReportData("BranoFen", "201");
                else if ((testDiag.SubtestEnable[(int)csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_BEGIN] && testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_BEGIN].bTimeout) || (testDiag.SubtestEnable[(int)csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_END] && testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_END].bTimeout) || (testDiag.SubtestEnable[(int)csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_RANDOM_READ] && testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_RANDOM_READ].bTimeout))
                    HCSettings.sendReportData("BranoFen", "202");
                else if (testDiag.SubtestEnable[(int)csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_OPTICAL_WRC] && testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_OPTICAL_WRC].bTimeout)
                    HCSettings.sendReportData("BranoFen", "203");
                else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode == csODDDiags.PROCESS_TERMINATED)
                    HCSettings.sendReportData("BranoFen", "102");
                else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == csODDDiags.PROCESS_TERMINATED)
                    HCSettings.sendReportData("BranoFen", "103");
                else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode == csODDDiags.UNKNOWN_EXCEPTION)
                    HCSettings.sendReportData("BranoFen", "104");
                else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == csODDDiags.UNKNOWN_EXCEPTION)
                    HCSettings.sendReportData("BranoFen", "105");
                else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].eraseErrorCode == csODDDiags.ERASE_EXCEPTION)
                    HCSettings.sendReportData("BranoFen", "106");
                else
                    HCSettings.sendReportData("BranoFen", "0");
            }
            catch (Exception e)
            {
                GARRIRAException hpe = new GARRIRAException(GARRIRAException.SeverityLevel.INFO, GARRIRAException.ExceptionType.EXCEPTION, e);
#if DEBUG
                Debug.Write(e);
#endif
            }

            System.Environment.Exit(0);
        }

        public void HandleNavigationEvent(Object sender, EventArgs args)
        {
            AppContent = (UserControl)sender;
        }

        #region Properties
        public String MainWindowTitle
        {
            get
            {
                return _mainwindowtitle;
            }
            set
            {
                _mainwindowtitle = value;
                OnPropertyChanged("MainWindowTitle");
            }
        }

        public Visibility IsOverlayVisible
        {
            get
            {
                return _overlayvisible;
            }
            set
            {
                _overlayvisible = value;
                OnPropertyChanged("IsOverlayVisible");
            }
        }

        public string FeedbackTxt
        {
            get 
            {
                return feedbacktxt;
            }
            set 
            { 
                feedbacktxt = value;
                OnPropertyChanged("FeedbackTxt"); 
            }
             
        }

        public string Title
        {
            get
            {
                if (title == null)
                {
                    title = Translations.Instance.GetTranslationFromKey("HPODDCk_Application_Title");
                }

                return title;
            }
            set
            {
                title = value;
                OnPropertyChanged("Title");
            }
        }

        public UserControl AppContent
        {
            get
            {
                if (_currentusercontrol == null)
                {
                    Navigator.NavigateToUserControl(new View.Controls.Selection());
                }
                return _currentusercontrol;
            }
            set
            {
                _currentusercontrol = value;
                OnPropertyChanged("AppContent");
            }
        }

        public UserControl OverlayContent
        {
            get
            {
                if (_currentoverlaycontrol == null)
                {
                    _currentoverlaycontrol = new WelcomeOverlay();
                }
                return _currentoverlaycontrol;
            }
            set
            {
                _currentoverlaycontrol = value;
                OnPropertyChanged("OverlayContent");
            }
        }
        #endregion Properties
    }
}
