using System;
using System.Windows.Input;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using DrariRix.Models;
using DrariRix.ViewModels.Main;

namespace DrariRix.ViewModels.Overlays
{
    /// <summary>
    /// The no-internet overlay: try the step again, or close on the Complete page's no-connection message. A silent
    /// run has no one to answer and ends here, as the Complete page ends it.
    /// </summary>
    public class NoInternetVM : ViewModelBase
    {
        public NoInternetVM()
        {
            HandleCommandRetry = new RelayCommand(handlecomretry);
            HandleCommandClose = new RelayCommand(handlecomclose);
            if (GlobalDataClass.OptionS) { Environment.Exit(0); }
        }

        public ICommand HandleCommandRetry { get; set; }
        public ICommand HandleCommandClose { get; set; }

        private void handlecomretry(object sender)
        {
            MainWindowVM.InternetRetry = true;
            Navigator.SetOverlayVisibility(false);
        }

        private void handlecomclose(object sender)
        {
            Navigator.SetOverlayVisibility(false);
            GlobalDataClass.CompleteMessageToken = "NoInternet";
            Navigator.NavigateToUserControl(new Views.Pages.Complete());
        }
    }
}
