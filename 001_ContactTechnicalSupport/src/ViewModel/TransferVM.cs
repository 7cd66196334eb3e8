/*
 * Drives the transfer page. Construction starts a worker thread; for a quick session it first
 * selects the voice remote-assistance contact option and fills missing user details. It then
 * registers and loads remote assistance and moves the main window to the connect or result page.
 * The worker shares an auto-reset stop event with StopTransferThread, which both the Stop command
 * and application exit call. The worker checks that event between its blocking steps and returns
 * without changing pages once it is set.
 */
using System.Windows;
using ContactTechnicalSupport.CommonHelp;
using System.Windows.Input;
using System.Threading;
using IXVEVO.SupportFramework.Utilities.Contact;
using IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration;
using ContactCore = IXVEVO.SupportFramework.Utilities.Contact.ContactTechnicalSupport;

namespace ContactTechnicalSupport.ViewModel
{
    public class TransferVM : ViewModelBase
    {
        #region private
        private MainWindowVM _mainWindow;
        private Thread _transferThread;
        private RelayCommand _stopCommand;
        private bool _quickSession;

        /// <summary>
        /// Polled with WaitOne(0), which consumes the signal on an auto-reset event. A Set before
        /// the first check is seen there, and a later one is seen at the second check.
        /// </summary>
        AutoResetEvent _stopEvent = new AutoResetEvent(false);
        #endregion

        #region constructor
        public TransferVM(MainWindowVM mainWindow, bool quickSession)
        {
            _mainWindow = mainWindow;
            _quickSession = quickSession;

            // Hooked to application exit so that a worker still running is stopped before the
            // process ends.
            App.Current.Exit += new ExitEventHandler(Current_Exit);

            // TransferThreadProc takes an object parameter, so this is a parameterized thread, and
            // Start() passes null as its state.
            _transferThread = new Thread(TransferThreadProc);
            _transferThread.Start();
        }

        private void Current_Exit(object sender, ExitEventArgs e)
        {
            this.StopTransferThread();
        }

        #endregion

        #region Public
        public void TransferThreadProc(object state)
        {
            if (_quickSession)
            {
                // If the options cannot be loaded or none has the voice type, the worker ends here
                // without registering or changing pages.
                if (!SetQuickSessionType())
                {
                    return;
                }
                SetQuickSessionInfo();
            }

            if (_stopEvent.WaitOne(0))
            {
                return;
            }

            _mainWindow.ContactCore.RegisterRemoteAssist();
            App app = App.Current as App;
            // Flagged right after registering, so App_Exit unregisters even if the load then fails
            // or the worker is stopped.
            app.RemoteAssistRegistered = true;
            bool result = _mainWindow.ContactCore.LoadRemoteAssistance();

            if (_stopEvent.WaitOne(0))
            {
                return;
            }

            // Page changes must happen on the UI thread. A false load result shows the result
            // page, and success shows the connect page.
            App.Current.Dispatcher.Invoke(new System.Action(() =>
            {
                if (!result)
                {
                    //Show Error Page
                    _mainWindow.Next(ContactCore.ContactPage.RESULT);
                }
                else
                {
                    //Show Connection Page
                    _mainWindow.Next(ContactCore.ContactPage.CONNECT);
                }
            }));
        }
        #endregion

        #region Command
        public ICommand StopCommand
        {
            get
            {
                if (_stopCommand == null)
                {
                    _stopCommand = new RelayCommand(param => this.OnStopCommand());
                }
                return _stopCommand;
            }
        }
        #endregion

        #region Private
        private void StopTransferThread()
        {
            _stopEvent.Set();
            // Waits up to 10 × 200 ms, about two seconds, for the worker to see the event, and
            // then aborts it.
            int i = 0;
            while (_transferThread.IsAlive && i++ < 10)
            {
                Thread.Sleep(200);
            }
            if (_transferThread.IsAlive)
            {
                _transferThread.Abort();
            }
        }

        private void OnStopCommand()
        {
            StopTransferThread();
            // Returns the main window to the form page after the worker has ended or been aborted.
            _mainWindow.Next(ContactCore.ContactPage.FORM);
        }

        private bool SetQuickSessionType()
        {
            // Saves the first option whose type is the voice type. Returns false when the list is
            // null or has no match.
            var contactOptions = _mainWindow.ContactCore.LoadContactOptions();
            if (contactOptions == null)
            {
                return false;
            }

            foreach (ServiceProperties item in contactOptions)
            {
                if (item.Type == ContactCore.CONTACT_RAVOICE)
                {
                    _mainWindow.ContactCore.SaveContactOptionSelection(item);
                    return true;
                }
            }
            return false;
        }

        private void SetQuickSessionInfo()
        {
            // Only empty fields get fixed defaults, so details the user already entered are kept.
            // A missing UserInfo is replaced by a new object before the write-back.
            ContactCore.UserInformation tmpUserInfo = _mainWindow.ContactCore.UserInfo;
            if (tmpUserInfo == null)
            {
                tmpUserInfo = new ContactCore.UserInformation();
            }
            if (string.IsNullOrEmpty(tmpUserInfo.FirstName))
            {
                tmpUserInfo.FirstName = "NotProvided";
            }
            if (string.IsNullOrEmpty(tmpUserInfo.LastName))
            {
                tmpUserInfo.LastName = "NotProvided";
            }
            if (string.IsNullOrEmpty(tmpUserInfo.Email))
            {
                tmpUserInfo.Email = "support@vendor.example";
            }
            if (string.IsNullOrEmpty(tmpUserInfo.Phone))
            {
                tmpUserInfo.Phone = "555-555-5555";
            }
            if (string.IsNullOrEmpty(tmpUserInfo.ProblemDescription))
            {
                tmpUserInfo.ProblemDescription = "HP75 – DORDALIO Rapid Connect";
            }
            _mainWindow.ContactCore.UserInfo = tmpUserInfo;
        }
        #endregion
    }
}
