/*
 * Drives the contact window. The title comes from quick-session mode or from the core's contact
 * option type. The Inform page is shown first, and each Next call swaps WindowContent for a newly
 * built page view model. The Exception page instead appears as an overlay through Navigator, whose
 * visibility and content events are mirrored into IsOverlayVisible and OverlayContent. Closing may
 * offer a feedback prompt before shutting the application down.
 */
using System;
using System.Windows.Input;
using System.Windows;
using System.Windows.Controls;
using System.Threading;

using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.Utilities;
using IXVEVO.SupportFramework.Localization;
using IXVEVO.SupportFramework.Utilities.Contact;
using IXVEVO.SupportFramework.Utilities;
using IXVEVO.SupportFramework.Utilities.CustomerExperience;

using ContactTechnicalSupport.Controls;
using ContactTechnicalSupport.CommonHelp;

namespace ContactTechnicalSupport.ViewModel
{
    using ContactTechnicalSupport = IXVEVO.SupportFramework.Utilities.Contact.ContactTechnicalSupport;
    using ContactPage = IXVEVO.SupportFramework.Utilities.Contact.ContactTechnicalSupport.ContactPage;

    public class MainWindowVM : ViewModelBase
    {
        private WaitHandle _mainWindowHandle;

        private bool _quickSession;
        private ViewModelBase _windowContent;
        /// <summary>
        /// Set only for Inform, Transfer and Connect. The Exception overlay leaves it alone, so
        /// feedback sent during an error reports the page underneath.
        /// </summary>
        private ContactPage _currentPage;
        private string _title;

        private ICommand _closeCommand;
        private ICommand _feedbackCommand;

        private UserControl _currentoverlaycontrol;
        private Visibility _overlayvisible;

        private ContactTechnicalSupport _contactCore;

        public MainWindowVM(ContactTechnicalSupport contactCore, bool quickSession)
        {
            bool createdNew;
            // The "Global\\" prefix puts the named event in the machine-wide kernel namespace, so
            // processes opening the same name share it. It starts non-signaled and resets
            // automatically after releasing one waiter.
            _mainWindowHandle = new EventWaitHandle(false, EventResetMode.AutoReset, "Global\\ContactMainWindowEvent", out createdNew);

            _contactCore = contactCore;

            _quickSession = quickSession;

            if (quickSession)
            {
                // The quick-session title is a fixed string, not a translation key.
                _title = "HP75";
            }
            else
            {
                // Contact option types other than these two leave _title null.
                if (_contactCore.ContactOptionInfo.ContactOptionType == ContactTechnicalSupport.CONTACT_RATEXT)
                {
                    _title = Translations.Instance.GetTranslationFromKey("CON_Title_Chat");
                }
                else if (_contactCore.ContactOptionInfo.ContactOptionType == ContactTechnicalSupport.CONTACT_RAVOICE)
                {
                    _title = Translations.Instance.GetTranslationFromKey("CON_Title_Call");
                }
            }

            Next(ContactPage.Inform);

            // Register for Frame events
            Navigator.OverlayVisibilityChanged += new EventHandler(Navigator_OverlayVisibilityChanged);
            // Navigator raises these events with the new value as the sender, which the handlers
            // below unpack.
            Navigator.OverlayContentChanged += new EventHandler(Navigator_OverlayContentChanged);
        }

        public ViewModelBase WindowContent
        {
            get
            {
                return _windowContent;
            }
            set
            {
                // Compared by reference, so only assigning a different view model object notifies
                // the view.
                if (_windowContent != value)
                {
                    _windowContent = value;
                    OnPropertyChanged("WindowContent");
                }
            }
        }

        /// <summary>
        /// Each call builds a fresh view model. Returning to Inform therefore prefills again from
        /// the core's UserInfo instead of keeping earlier typing.
        /// </summary>
        public void Next(ContactPage controlType)
        {
            switch (controlType)
            {
                case ContactPage.Inform:
                    _currentPage = ContactPage.Inform;
                    WindowContent = new InformVM(this, _quickSession);
                    break;
                case ContactPage.Transfer:
                    _currentPage = ContactPage.Transfer;
                    WindowContent = new TransferVM(this, _quickSession);
                    break;
                case ContactPage.Connect:
                    _currentPage = ContactPage.Connect;
                    WindowContent = new ConnectVM(this);
                    break;
                case ContactPage.Exception:
                    ExceptionVM exceptionVM = new ExceptionVM(this);
                    // Shown as an overlay, so WindowContent and _currentPage keep the page
                    // beneath. ExceptionVM's close hides the overlay again.
                    Navigator.SetOverlayContent(new Controls.Exception{DataContext = exceptionVM});
                    Navigator.SetOverlayVisibility(true);
                    break;
            }
        }

        public string Title
        {
            get
            {
                return _title;
            }
        }

        public ICommand CloseCommand
        {
            get
            {
                return this._closeCommand ?? (_closeCommand = new RelayCommand(param => OnCloseCommand()));
            }
        }

        public ICommand FeedbackCommand
        {
            get
            {
                return this._feedbackCommand ?? (_feedbackCommand = new RelayCommand(param => RunFeedback()));
            }
        }

        private void RunFeedback()
        {
            // The feedback index is looked up from the contact option type together with the page
            // currently shown.
            int index = _contactCore.GetPageIndex(_contactCore.ContactOptionInfo.ContactOptionType, _currentPage);
            IXVEVO.SupportFramework.UI.Utilities.CustomerFeedback customerFeedback = new IXVEVO.SupportFramework.UI.Utilities.CustomerFeedback();
            customerFeedback.LaunchCustomerFeedback(index);
        }

        private void OnCloseCommand()
        {
            // Any exception while checking or showing the prompt is swallowed and falls through to
            // a plain exit.
            try
            {
                IXVEVO.SupportFramework.Utilities.CustomerExperience.CustomerFeedback customerFeedback = new IXVEVO.SupportFramework.Utilities.CustomerExperience.CustomerFeedback();
                // When the prompt applies, the message box gets RunFeedbackBeforeExit and ExitApp
                // as callbacks and the method returns. Shutdown then happens from whichever
                // callback runs, not from here.
                if (customerFeedback.ShowFeedbackPrompt("contact") == true)
                {
                    IXVEVO.SupportFramework.UI.Utilities.MessageBox.Show(Translations.Instance.GetTranslationFromKey("CON_Feedback"), 
                                    Title, MessageBoxButton.OKCancel, MessageBoxImage.Information,
                                    RunFeedbackBeforeExit, null, null, ExitApp, Translations.Instance.GetTranslationFromKey("GLB_Acknowledgment"), "", "", Translations.Instance.GetTranslationFromKey("GLB_CancelButtonText"));
                    return;
                }
            }
            catch
            {
            }

            ExitApp(null);
        }

        private void ExitApp(object param)
        {
            Application.Current.Shutdown();
        }

        private void RunFeedbackBeforeExit(object param)
        {
            // Feedback is launched before shutdown starts.
            RunFeedback();
            ExitApp(null);
        }

        public UserControl OverlayContent
        {
            get 
            {
                return _currentoverlaycontrol; 
            }
            set 
            { 
                // No equality check, so setting the same control still raises PropertyChanged.
                _currentoverlaycontrol = value;
                OnPropertyChanged("OverlayContent");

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

        private void Navigator_OverlayVisibilityChanged(object sender, EventArgs e)
        {
            // The visibility arrives as the sender, and senders that aren't bool are ignored.
            if (sender is bool)
            {
                if ((bool)sender == true)
                {
                    IsOverlayVisible = Visibility.Visible;
                }
                else
                {
                    IsOverlayVisible = Visibility.Collapsed;
                }
            }
        }

        private void Navigator_OverlayContentChanged(object sender, EventArgs e)
        {
            // Senders that aren't UserControl, including null, are ignored, so this handler never
            // clears the overlay content.
            if (sender is UserControl)
            {
                OverlayContent = (UserControl)sender;
            }
        }

        public ContactTechnicalSupport ContactCore
        {
            get
            {
                return _contactCore;
            }
        }
    }
}
