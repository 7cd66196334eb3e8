/*
 * Backs the chat page by exposing the formatted case ID and the phone number, and by creating a
 * WebBrowserWF with the URL and WebBrowserReady as its ready callback. When the browser reports
 * ready, the caller's callback runs, the loading animation is turned off and the browser is shown.
 * This is skipped if the application is already exiting. HideWebBrowser lets the owner hide the
 * browser again.
 */
using System.Windows;
using ContactTechnicalSupport.Controls;
using ContactTechnicalSupport.CommonHelp;
using IXVEVO.SupportFramework.Localization;

namespace ContactTechnicalSupport.ViewModel
{
    public class ChatVM : ViewModelBase
    {
        public delegate void ChatControlCallback();

        private ChatControlCallback _chatControlCallBack;

        private string _phoneNumber;
        private string _sessionID;
        private bool _showAnimation = true;

        private WebBrowserWF _chatWebBrowser;

        public ChatVM(string caseID, string phone, string url, bool noticeIfCaseAssigned, ChatControlCallback callBack, bool bidirectionalLanguage)
        {
            _sessionID = StringFormat.FormatSessionID(caseID);
            _phoneNumber = phone;
            _chatControlCallBack = callBack;

            _chatWebBrowser = new WebBrowserWF(url, noticeIfCaseAssigned, WebBrowserReady, bidirectionalLanguage);
        }

        /// <summary>
        /// Runs once the browser signals ready. It needs Application.Current to be this program's
        /// App, or appRef is null.
        /// </summary>
        private void WebBrowserReady()
        {
            App appRef = System.Windows.Application.Current as App;
            // While the application is shutting down, the caller's callback is not invoked and
            // nothing is shown.
            if (appRef.AppToExit == true)
                return;

            _chatControlCallBack();
            ShowAnimation = false;
            _chatWebBrowser.Show();
        }

        /// <summary>
        /// Collapses the phone row when no number was supplied, whether null or empty.
        /// </summary>
        public Visibility ShowPhoneNumber
        {
            get
            {
                if (string.IsNullOrEmpty(_phoneNumber))
                    return Visibility.Collapsed;
                else
                    return Visibility.Visible;
            }
        }

        public string PhoneNumber
        {
            get
            {
                return _phoneNumber;
            }
        }

        public string SessionID
        {
            get
            {
                return _sessionID;
            }
        }

        public bool ShowAnimation
        {
            get
            {
                return _showAnimation;
            }
            set
            {
                // PropertyChanged is raised only on a real change, so repeated sets of the same
                // value don't refresh the view.
                if (_showAnimation != value)
                {
                    _showAnimation = value;
                    OnPropertyChanged("ShowAnimation");
                }
            }
        }

        public WebBrowserWF ChatWebBrowser
        {
            get
            {
                return _chatWebBrowser;
            }
        }

        public void HideWebBrowser()
        {
            _chatWebBrowser.Hide();
        }
    }
}
