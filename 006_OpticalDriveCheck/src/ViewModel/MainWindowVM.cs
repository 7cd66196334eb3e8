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
                else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode == 0xFFFFFFFDu || testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == 0xFFFFFFFDu)
                    HCSettings.sendReportData("BranoFen", "101");
                else if (testDiag.SubtestEnable[6] && testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[6].bTimeout)
                    HCSettings.sendReportData("BranoFen", "201");
                else if ((testDiag.SubtestEnable[2] && testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[2].bTimeout) || (testDiag.SubtestEnable[3] && testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[3].bTimeout) || (testDiag.SubtestEnable[4] && testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[4].bTimeout))
                    HCSettings.sendReportData("BranoFen", "202");
                else if (testDiag.SubtestEnable[5] && testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[5].bTimeout)
                    HCSettings.sendReportData("BranoFen", "203");
                else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode == 0xFFFFFFFCu)
                    HCSettings.sendReportData("BranoFen", "102");
                else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == 0xFFFFFFFCu)
                    HCSettings.sendReportData("BranoFen", "103");
                else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode == 0xFFFFFFF0u)
                    HCSettings.sendReportData("BranoFen", "104");
                else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == 0xFFFFFFF0u)
                    HCSettings.sendReportData("BranoFen", "105");
                else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].eraseErrorCode == 0xFFFFFFFBu)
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
