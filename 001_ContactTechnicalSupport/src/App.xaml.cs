/*
 * Starts the support tool as a single running copy and picks its first window from the first
 * command-line argument. /ValidateSessions checks stored sessions and quits, /New and
 * /QuickSession open the main request window, and /Active opens the chat window directly. A
 * thread-pool wait on the shared event brings this copy's current main window to the front
 * whenever another copy starts. Startup records which kind of request ran, and the Exit handler
 * uses that state to unregister remote assistance and send a report. Views call PrepareChatWindow
 * and then ShowChatWindow to move from the request window to the chat window.
 */
using System;
using System.Threading;
using System.Windows;
using System.Windows.Data;
using System.Windows.Controls;
using IXVEVO.SupportFramework.Utilities.Contact;
using IXVEVO.SupportFramework.Localization;
using ContactTechnicalSupport.ViewModel;
using ContactCore = IXVEVO.SupportFramework.Utilities.Contact.ContactTechnicalSupport;

namespace ContactTechnicalSupport
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        ContactCore _contactCore = null;
        WaitHandle _activeHandle = null;
        /// <summary>
        /// Set by the transfer worker once remote assistance is registered, so App_Exit knows to
        /// unregister it before the process ends.
        /// </summary>
        private bool _remoteAssistRegistered = false;
        private bool _quickSession = false;
        /// <summary>
        /// Set only by the three window-opening modes, so /ValidateSessions and rejected starts
        /// send no report at exit.
        /// </summary>
        private bool _sendReport = false;
        private DateTime _appStartTime;
        private int _newRequest = 0;                        //1:New Request 2:Active
        private string _problemDescription = null;
        private bool _appToExit = false;

        MainWindow _mainWindow = null;
        ChatWindow _chatWindow = null;

        internal bool RemoteAssistRegistered
        {
            set { _remoteAssistRegistered = value; }
            get { return _remoteAssistRegistered; }
        }

        /// <summary>
        /// Write-only; the value is read only when the exit report is sent, and it stays null if
        /// nothing ever sets it.
        /// </summary>
        public string ProblemDescription
        {
            set { _problemDescription = value; }
        }

        public App()
        {
            Startup += new StartupEventHandler(App_Startup);
            Exit += new ExitEventHandler(App_Exit);
        }

        private void App_Startup(object sender, StartupEventArgs e)
        {
            bool createdNew;
            // A named global event makes only one copy run; when it already exists another copy is
            // running, and this one signals it to come to the front and exits.
            _activeHandle = new EventWaitHandle(false, EventResetMode.AutoReset, @"Global\ContactTechnicalSupportEvent", out createdNew);
            if (!createdNew)
            {
                ((EventWaitHandle)_activeHandle).Set();
                Shutdown();
                return;
            }

            // executeOnlyOnce is false, so ActiveCallback runs again on every later signal.
            // Because the event is auto-reset, each Set from another copy triggers exactly one
            // callback.
            ThreadPool.RegisterWaitForSingleObject(_activeHandle,
                new WaitOrTimerCallback(this.ActiveCallback),
                null,
                Timeout.Infinite,
                false);

            _contactCore = new ContactCore();

            if (e.Args.Length == 0)
            {
                Shutdown();
                return;
            }

            // Kept for the exit report and only set when a mode argument is present.
            _appStartTime = DateTime.Now;
            string mode = e.Args[0];
            // The mode names are matched case-sensitively, so "/new" in lowercase falls through to
            // default and the copy shuts down.
            switch (mode)
            {
                //'ContactTechnicalSupport /ValidateSessions'
                case "/ValidateSessions":
                    {
                        _contactCore.LoadActiveSessions();
                        Shutdown();
                    }
                    break;
                //'ContactTechnicalSupport /new'
                case "/New":
                    {
                        LoadTranslationFile();
                        SetLanguageDirection();

                        _mainWindow = new MainWindow();
                        // The second argument is the quick-session flag. Apart from the
                        // availability check and _quickSession, it is the only difference between
                        // this path and /QuickSession.
                        MainWindowVM mainWindowVM = new MainWindowVM(_contactCore, false);
                        _mainWindow.DataContext = mainWindowVM;
                        _mainWindow.Show();
                        App.Current.MainWindow = _mainWindow;
                        _sendReport = true;
                        _newRequest = 1;
                    }
                    break;
                //'ContactTechnicalSupport /QuickSession'
                case "/QuickSession":
                    {
                        // If no quick session is available, the copy exits at once and sends no
                        // report, because _sendReport is still false.
                        if (!_contactCore.IsQuickSessionAvailable())
                        {
                            Shutdown();
                            return;
                        }

                        _quickSession = true;

                        LoadTranslationFile();
                        SetLanguageDirection();

                        _mainWindow = new MainWindow();
                        MainWindowVM mainWindowVM = new MainWindowVM(_contactCore, true);
                        _mainWindow.DataContext = mainWindowVM;
                        _mainWindow.Show();
                        App.Current.MainWindow = _mainWindow;
                        _sendReport = true;
                        _newRequest = 1;
                    }
                    break;
                //'ContactTechnicalSupport /active'
                case "/Active":
                    {
                        LoadTranslationFile();
                        SetLanguageDirection();

                        _chatWindow = new ChatWindow();
                        // Both flags are false here, while PrepareChatWindow passes true and the
                        // startup quick-session flag for the chat reached from the request window.
                        ChatWindowVM chatWindowVM = new ChatWindowVM(_contactCore, false, false);
                        _chatWindow.DataContext = chatWindowVM;
                        _chatWindow.Show();
                        App.Current.MainWindow = _chatWindow;
                        _sendReport = true;
                        _newRequest = 2;
                    }
                    break;
                default:
                    {
                        Shutdown();
                    }
                    break;
            }
        }

        /// <summary>
        /// Also runs after the early Shutdown calls. Both flags are then still false, so
        /// _contactCore is never touched, even in a second copy that exits before creating it.
        /// </summary>
        private void App_Exit(object sender, ExitEventArgs e)
        {
            if (_remoteAssistRegistered)
            {
                _contactCore.UnregisterRemoteAssist();
            }
            if (_sendReport)
            {
                Report.SendReport(_contactCore.ContactOptionInfo.ServiceName, _newRequest, _problemDescription, _appStartTime);
            }
        }

        #region Property
        public bool AppToExit
        {
            set { _appToExit = value; }
            get { return _appToExit; }
        }
        #endregion

        #region Public
        /// <summary>
        /// Builds the chat window ahead of time and keeps it hidden. ShowChatWindow does nothing
        /// until this has run.
        /// </summary>
        public void PrepareChatWindow()
        {
            _chatWindow = new ChatWindow();
            ChatWindowVM chatWindowVM = new ChatWindowVM(_contactCore, true, _quickSession);
            _chatWindow.DataContext = chatWindowVM;
            _chatWindow.Hide();
        }

        public void ShowChatWindow()
        {
            if (_chatWindow != null)
            {
                // Closes the request window, then shows the chat window and makes it the
                // application's main window so ActiveCallback raises it. Turning Topmost on and
                // then off pulls it above other windows without leaving it pinned there.
                _mainWindow.Close();
                _chatWindow.Show();
                App.Current.MainWindow = _chatWindow;
                _chatWindow.Activate();
                _chatWindow.Topmost = true;
                _chatWindow.Topmost = false;
                _chatWindow.Focus();
            }
        }
        #endregion

        #region private
        /// <summary>
        /// Runs on a thread-pool thread, so the window work is marshalled to the UI dispatcher with
        /// a blocking Invoke. WindowState is reset to Normal so a minimized window is restored
        /// before it is activated.
        /// </summary>
        private void ActiveCallback(object state, bool timeout)
        {
            Application.Current.Dispatcher.Invoke(new Action(() =>
            {
                Application.Current.MainWindow.WindowState = WindowState.Normal;
                Application.Current.MainWindow.Activate();
                Application.Current.MainWindow.Topmost = true;
                Application.Current.MainWindow.Topmost = false;
                Application.Current.MainWindow.Focus();
            }));
        }

        private void LoadTranslationFile()
        {
            // FindResource throws if the key is absent. The document's LOCALIZATION element
            // becomes the root that translation bindings query.
            XmlDataProvider translationProvider = App.Current.FindResource("GARRIRA_Trans") as XmlDataProvider;
            translationProvider.Document = new Translations().TranslationsDoc;
            translationProvider.XPath = "LOCALIZATION";
        }

        private void SetLanguageDirection()
        {
            // An implicit Grid style sets the flow direction of every Grid that has no style of
            // its own. Resources.Add throws on a duplicate key, and each startup path calls this
            // once.
            Style gridStyle = new Style(typeof(Grid));
            if (_contactCore.BidirectionalLanguage)
            {
                gridStyle.Setters.Add(new Setter(Grid.FlowDirectionProperty, FlowDirection.RightToLeft));
            }
            else
            {
                gridStyle.Setters.Add(new Setter(Grid.FlowDirectionProperty, FlowDirection.LeftToRight));
            }

            this.Resources.Add(typeof(Grid), gridStyle);
        }
        #endregion
    }
}
