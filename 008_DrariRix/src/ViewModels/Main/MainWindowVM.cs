using System.Windows;
using System.Windows.Controls;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using DrariRix.Models;

namespace DrariRix.ViewModels.Main
{
    /// <summary>
    /// Hosts the page and the overlay that the Navigator names; the first page is Loading, which starts the run.
    /// </summary>
    public class MainWindowVM : ViewModelBase
    {
        /// <summary>
        /// Set false before the no-internet overlay shows, true when the user asks there to try again.
        /// </summary>
        public static bool InternetRetry;

        private UserControl currentPage;
        private UserControl overlayContent;
        private Visibility overlayVisibility = Visibility.Collapsed;

        public MainWindowVM()
        {
            Navigator.NavigationUpdated += (sender, e) => CurrentPage = (UserControl)sender;
            Navigator.OverlayContentChanged += (sender, e) => OverlayContent = (UserControl)sender;
            Navigator.OverlayVisibilityChanged += OverlayVisibilityChanged;
            if (!System.ComponentModel.DesignerProperties.GetIsInDesignMode(new DependencyObject()))
                CurrentPage = new Views.Pages.Loading();
        }

        /// <summary>
        /// When the no-internet overlay closes for a retry, the step that found no connection runs again.
        /// </summary>
        private void OverlayVisibilityChanged(object sender, System.EventArgs e)
        {
            OverlayVisibility = (bool)sender ? Visibility.Visible : Visibility.Collapsed;
            if (!(bool)sender && InternetRetry)
            {
                InternetRetry = false;
                Navigator.NavigateToUserControl(GlobalDataClass.NoInternetPromptCaller == "Install" ? (UserControl)new Views.Pages.Install() : new Views.Pages.Loading());
            }
        }

        public string Title
        {
            get { return new Translations().ResourceTitle; }
        }

        public UserControl CurrentPage
        {
            get { return currentPage; }
            set { currentPage = value; OnPropertyChanged("CurrentPage"); }
        }

        public UserControl OverlayContent
        {
            get { return overlayContent; }
            set { overlayContent = value; OnPropertyChanged("OverlayContent"); }
        }

        public Visibility OverlayVisibility
        {
            get { return overlayVisibility; }
            set { overlayVisibility = value; OnPropertyChanged("OverlayVisibility"); }
        }
    }
}
