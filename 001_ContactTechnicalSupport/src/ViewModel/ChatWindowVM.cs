/*
 * Backs the chat window. The constructor chooses the title and whether an agent phone number is
 * shown from the session's contact option type, builds the ChatVM for the embedded chat, and
 * subscribes to navigator events to mirror overlay content and visibility. A named global event
 * lets another process close the main window. Closing marks the app for exit, may prompt for
 * feedback, and then shuts the application down.
 */
using IXVEVO.SupportFramework.Localization;
using IXVEVO.SupportFramework.Utilities;
using IXVEVO.SupportFramework.Utilities.Contact;
using IXVEVO.SupportFramework.Utilities.CustomerExperience;
using IXVEVO.SupportFramework.UI.Utilities;
using System;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using ContactTechnicalSupport.CommonHelp;
using IXVEVO.SupportFramework.UI.Navigation;

namespace ContactTechnicalSupport.ViewModel
{
    class ChatWindowVM : ViewModelBase
    {
        private bool _newSession = false;
        private IXVEVO.SupportFramework.Utilities.Contact.ContactTechnicalSupport _contactCore;
        private WaitHandle _chatWindowHandle;
        private String _title;
        private ChatVM _windowContent;
        private ICommand _closeCommand;
        private ICommand _feedbackCommand;
        private UserControl _currentoverlaycontrol;
        private Visibility _overlayvisible;

        public ChatWindowVM(IXVEVO.SupportFramework.Utilities.Contact.ContactTechnicalSupport contactCore, bool newSession, bool quickSession)
        {
            bool createdNew;
            // The name in the Global namespace lets any process that opens the same name signal
            // this one object; AutoReset releases one wait per signal, and createdNew is not read.
            _chatWindowHandle = new EventWaitHandle(false, EventResetMode.AutoReset, @"Global\ContactChatWindowEvent", out createdNew);
            // The wait never times out, and passing false keeps the registration active, so
            // the callback runs on every signal, not just the first.
            ThreadPool.RegisterWaitForSingleObject(_chatWindowHandle, new WaitOrTimerCallback(ChatWindowCallback), null, Timeout.Infinite, false);

            _contactCore = contactCore;
            _newSession = newSession;

            bool agentPhoneFlag = false;
            String agentPhoneNumber = null;

            // A quick session uses a fixed title and shows a phone number only for the
            // CONTACT_RAVOICE type.
            if (quickSession)
            {
                _title = "HP75";

                if (contactCore.ContactOptionInfo.ContactOptionType == IXVEVO.SupportFramework.Utilities.Contact.ContactTechnicalSupport.CONTACT_RAVOICE)
                {
                    agentPhoneFlag = true;
                    agentPhoneNumber = contactCore.AgentPhone;
                }
                else
                {
                    agentPhoneFlag = false;
                }
            }
            else
            {
                // Outside quick sessions, CONTACT_RATEXT gets the chat title and CONTACT_RAVOICE
                // gets the call title plus the phone number; any other type leaves _title null and
                // shows no phone.
                if (contactCore.ContactOptionInfo.ContactOptionType == IXVEVO.SupportFramework.Utilities.Contact.ContactTechnicalSupport.CONTACT_RATEXT)
                {
                    _title = Translations.Instance.GetTranslationFromKey("CON_Title_Chat");
                }
                else if (contactCore.ContactOptionInfo.ContactOptionType == IXVEVO.SupportFramework.Utilities.Contact.ContactTechnicalSupport.CONTACT_RAVOICE)
                {
                    agentPhoneFlag = true;
                    agentPhoneNumber = contactCore.AgentPhone;

                    _title = Translations.Instance.GetTranslationFromKey("CON_Title_Call");
                }
            }

            // ChatControlReady is handed to ChatVM as a delegate, so showing the window depends on
            // ChatVM invoking it.
            _windowContent = new ChatVM(contactCore.SessionID, agentPhoneNumber, contactCore.GetSessionURL(), agentPhoneFlag, ChatControlReady, _contactCore.BidirectionalLanguage);
            // The navigator passes its payload in the sender argument, not in the EventArgs, which
            // is why the handlers below test and cast sender.
            Navigator.OverlayVisibilityChanged += Navigator_OverlayVisibilityChanged;
            Navigator.OverlayContentChanged += Navigator_OverlayContentChanged;
        }

        private void ChatControlReady()
        {
            // Only a new session shows the window from here; for any other session this callback
            // does nothing.
            if (_newSession)
            {
                var app = Application.Current as App;
                app.ShowChatWindow();
            }
        }

        public String Title
        {
            get
            {
                return _title;
            }
        }

        public ChatVM WindowContent
        {
            get
            {
                return this._windowContent;
            }
        }

        public ICommand CloseCommand
        {
            get
            {
                // Created lazily on first access, and the same instance is returned on every later
                // get.
                if (this._closeCommand == null)
                    this._closeCommand = new RelayCommand(param => this.OnCloseCommand());

                return this._closeCommand;
            }
        }

        public ICommand FeedbackCommand
        {
            get
            {
                if (this._feedbackCommand == null)
                    this._feedbackCommand = new RelayCommand(param => this.RunFeedback());

                return this._feedbackCommand;
            }
        }

        private void OnCloseCommand()
        {
            try
            {
                var app = Application.Current as App;
                // Set before the prompt, so it is already true whichever exit path follows.
                app.AppToExit = true;

                IXVEVO.SupportFramework.Utilities.CustomerExperience.CustomerFeedback cf = new IXVEVO.SupportFramework.Utilities.CustomerExperience.CustomerFeedback();
                // Both callbacks given to the box end in ExitApp, so whichever one it invokes, the
                // app shuts down; the return skips the direct exit below.
                if (cf.ShowFeedbackPrompt("contact"))
                {
                    IXVEVO.SupportFramework.UI.Utilities.MessageBox.Show(Translations.Instance.GetTranslationFromKey("CON_Feedback"),
                    Title, MessageBoxButton.OKCancel, MessageBoxImage.Asterisk, RunFeedbackBeforeExit, null, null, ExitApp,
                       Translations.Instance.GetTranslationFromKey("GLB_Acknowledgment"), "", "", IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("GLB_CancelButtonText"));
                    return;
                }
            }
            catch { }

            // Reached when no prompt is needed or when anything above threw, since the catch
            // swallows the exception and the app exits without asking for feedback.
            ExitApp(null);
        }

        private void ExitApp(object param)
        {
            System.Windows.Application.Current.Shutdown();
        }

        private void RunFeedbackBeforeExit(object param)
        {
            RunFeedback();

            ExitApp(null);
        }

        private void RunFeedback()
        {
            // Looks up the index of the FEEDBACK page and passes it to the feedback launcher.
            int pageNumber = _contactCore.GetPageIndex(null, IXVEVO.SupportFramework.Utilities.Contact.ContactTechnicalSupport.ContactPage.FEEDBACK);

            var feedbackObj = new IXVEVO.SupportFramework.UI.Utilities.CustomerFeedback();
            feedbackObj.LaunchCustomerFeedback(pageNumber);                        
        }

        /// <summary>
        /// Runs on a thread-pool thread on every signal; timeout cannot be true because the wait is
        /// infinite. The close is marshalled through the Dispatcher because the window must be
        /// closed on the UI thread.
        /// </summary>
        private void ChatWindowCallback(object state, bool timeout)
        {
            System.Windows.Application.Current.Dispatcher.Invoke(new Action(() =>
            {
                System.Windows.Application.Current.MainWindow.Close();
                
            }));
        }

        #region Overlay

        /// <summary>
        /// Both setters raise change notifications, so a bound view updates whenever the navigator
        /// handlers assign them.
        /// </summary>
        public UserControl OverlayContent { get { return this._currentoverlaycontrol; } set { this._currentoverlaycontrol = value; OnPropertyChanged("OverlayContent"); } }
        public Visibility IsOverlayVisible { get { return this._overlayvisible; } set { this._overlayvisible = value; OnPropertyChanged("IsOverlayVisible"); } }
              
        void Navigator_OverlayVisibilityChanged(object sender, EventArgs e)
        {
            // A non-Boolean sender is ignored and leaves the visibility unchanged.
            if (sender is Boolean)
            {
                if ((Boolean)sender == true)
                {
                    IsOverlayVisible = Visibility.Visible;
                    
                    //hide the web browser if there's no animation for this overlay
                    if (!_windowContent.ShowAnimation)
                    {
                        _windowContent.HideWebBrowser();
                    }
                }
                else
                {
                    IsOverlayVisible = Visibility.Collapsed;

                    //show the web browser again once it is ready
                    if (!_windowContent.ShowAnimation)
                    {
                        _windowContent.ChatWebBrowser.Show();
                    }
                }
            }
        }

        void Navigator_OverlayContentChanged(object sender, EventArgs e)
        {
            // Any sender other than a UserControl is ignored, so the previous overlay content
            // stays.
            if (sender is UserControl)
            {
                OverlayContent = (UserControl)sender;
            }
        }

        #endregion Overlay

    }
}
