/*
 * Backs the error overlay. It copies the core's transfer error message when it is built. On close
 * it hides the overlay through Navigator and asks the main window for the Inform page, which
 * creates a fresh InformVM.
 */
using System.Windows.Input;
using ContactTechnicalSupport.CommonHelp;
using IXVEVO.SupportFramework.UI.Navigation;

namespace ContactTechnicalSupport.ViewModel
{
    using ContactPage = IXVEVO.SupportFramework.Utilities.Contact.ContactTechnicalSupport.ContactPage;

    public class ExceptionVM : ViewModelBase
    {
        private MainWindowVM _mainWindow;
        private string _error;
        private RelayCommand _closeCommand;


        public ExceptionVM(MainWindowVM mainWindow)
        {
            _mainWindow = mainWindow;
            // Read only once, so later changes to TransferErrorMessage don't show up in Error.
            _error = mainWindow.ContactCore.TransferErrorMessage;
        }

        public string Error
        {
            get
            {
                return _error;
            }
        }

        public ICommand CloseCommand
        {
            get
            {
                if (_closeCommand == null)
                {
                    _closeCommand = new RelayCommand(param => this.OnClose());
                }

                return _closeCommand;
            }
        }

        private void OnClose()
        {
            Navigator.SetOverlayVisibility(false);
            _mainWindow.Next(ContactPage.Inform);
        }
    }
}
