/*
 * Runs the main window. The constructor records the session start time, wires the close and about
 * commands, and subscribes to the Navigator events that deliver the main view, overlay content and
 * overlay visibility. Each event handler treats the event sender as its payload and sets a
 * notifying property that the window binds to. Closing runs an exit sequence that cleans up,
 * reports the session with its duration from the recorded start time, and ends the process.
 */
using IXVEVO.SupportFramework.UI.ViewModel;
using System.Windows.Controls;
using System.Windows;
using System.Windows.Input;
using IXVEVO.SupportFramework.UI.Navigation;
using HardDriveCheck.Model;
using HardDriveCheck.View.Controls;
using HardDriveCheck.View.Overlays;
using IXVEVO.SupportFramework;
using System;
using Microsoft.Win32;
using IXVEVO.SupportFramework.Common;

namespace HardDriveCheck.ViewModel
{
    public class MainWindowVM : ViewModelBase
    {
        string title;
        public ICommand CloseApp { get; set; }
        public ICommand DispAboutCommand { get; set; }

		private System.Windows.Controls.UserControl _currentusercontrol;
        private System.Windows.Controls.UserControl _currentoverlaycontrol;

		private Translations trans = new Translations();

        private System.Windows.Visibility _overlayvisible = System.Windows.Visibility.Collapsed;
        private csHddDiags testDiag = (csHddDiags)(Application.Current.Properties["HDDDiags"]);

        private DateTime sessionStartTime;

        public MainWindowVM()
        {
            sessionStartTime = System.DateTime.Now;

            CloseApp = new RelayCommand(new Action<object>(HandleAppExit));
            DispAboutCommand = new RelayCommand(new Action<object>(HandleAboutCommand));
            // Navigator passes the payload as sender: a UserControl for navigation and overlay
            // content, and a bool for overlay visibility.
            Navigator.NavigationUpdated += new System.EventHandler(HandleNavigationEvent);
            Navigator.OverlayVisibilityChanged += new System.EventHandler(HandleOverlayVisibilityChanged);
            Navigator.OverlayContentChanged += new System.EventHandler(HandleOverlayContentChanged);
        }

        private void HandleOverlayContentChanged(object sender, System.EventArgs args)
        {
            if (sender is System.Windows.Controls.UserControl)
            {
                OverlayContent = sender as System.Windows.Controls.UserControl;
            }
        }

        private void HandleOverlayVisibilityChanged(object sender, System.EventArgs args)
        {
            // Senders that are not bool are ignored, leaving the overlay as it was.
            if (sender is bool)
            {
                if((bool)sender == true)
                    IsOverlayVisible = System.Windows.Visibility.Visible;
                else
                    IsOverlayVisible = System.Windows.Visibility.Collapsed;
            }
        }
		
		public void HandleAboutCommand(object sender)
        {
            // Shows whatever OverlayContent holds. This is the AboutOverlay created lazily by the
            // getter unless an overlay-content event has replaced it.
            IsOverlayVisible = System.Windows.Visibility.Visible;
        }

        /// <summary>
        /// Exit order: delete temp files, send the report with GarriraExecutionStatus as the result,
        /// remove this app's registry settings, close the debug log, then terminate the process.
        /// </summary>
        private void HandleAppExit(object sender)
        {
            csHddDiags testDiag = (csHddDiags)(Application.Current.Properties["HDDDiags"]);
            testDiag.DeleteTempFiles();

            csSettings dashboardsettings = new csSettings();
            // Sends the status as decimal text, so 107 from a failed translation lookup is
            // reported as "107".
            string resultString = testDiag.GarriraExecutionStatus.ToString("d");
            dashboardsettings.sendReportData("DorroRen", resultString, this.sessionStartTime);

            try
            {
                // Deletion failures, including a key that does not exist, are ignored so the exit
                // continues.
                Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\\MellaDor\\HP Hard Drive Check");
            }
            catch { }            

            // createLog leaves a log whenever WRITE_DEBUG_FILES is set.
            if (testDiag.WRITE_DEBUG_FILES)
            {
                debugLog.log.Close();
            }

            // Ends the process at once with exit code 0, so nothing queued after this handler
            // runs.
            System.Environment.Exit(0);
        }

        public void HandleNavigationEvent(object sender, System.EventArgs args)
        {
            // The cast throws if a navigation event arrives with a sender that is not a
            // UserControl, because unlike the overlay handlers this one does no type check.
            AppContent = (System.Windows.Controls.UserControl)sender;
        }

        public System.Windows.Visibility IsOverlayVisible 
        {
            get { return _overlayvisible; }
            set 
            {
                _overlayvisible = value;
                OnPropertyChanged("IsOverlayVisible");
            }
        }

        public System.Windows.Controls.UserControl AppContent
        {
            get
            {
                // On first read, this asks Navigator to show the Testing view and then returns the
                // field as it stands. The view appears only once NavigationUpdated has set it,
                // either during that call or later through the setter's notification.
                if (_currentusercontrol == null)
                {
                    // Launch initial view
                    Navigator.NavigateToUserControl(new Testing());             
                }
                return _currentusercontrol;
            }

            set
            {
                _currentusercontrol = value;
                OnPropertyChanged("AppContent");
            }
        }

        public string Title
        {
            get
            {
                // Translated on first read and then cached, so a later UI language change does not
                // refresh it unless the setter is used.
                if (title == null)
                {
                    title = IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("ObvoNo_Title");
                }
                return title;
            }

            set
            {
                title = value;
                OnPropertyChanged("Title");
            }
        }

        public System.Windows.Controls.UserControl OverlayContent
        {
            get
            {
                if (_currentoverlaycontrol == null)
                {
                    _currentoverlaycontrol = new AboutOverlay();
                }
                return _currentoverlaycontrol;
            }

            set
            {
                _currentoverlaycontrol = value;
                OnPropertyChanged("OverlayContent");
            }
        }
    }
}
