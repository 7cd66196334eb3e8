/*
 * Supplies the connection-success page. It chooses the title and info visibility by the selected
 * contact type, and shows the formatted session ID, the agent phone, product and OS detail rows,
 * and a command that copies text to the clipboard. All data is read live from the core held by the
 * main window view model. Building this view model also has the app create the hidden chat window,
 * so the later switch to chat finds it ready.
 */
using IXVEVO.SupportFramework.Localization;
using IXVEVO.SupportFramework.Utilities.Contact;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using ContactTechnicalSupport.CommonHelp;
using ContactCore = IXVEVO.SupportFramework.Utilities.Contact.ContactTechnicalSupport;

namespace ContactTechnicalSupport.ViewModel
{
    /// <summary>
    /// A label and value row for the detail tables, with an ID for UI automation lookup. Rows are
    /// plain data with no change notification.
    /// </summary>
    public class MessagePair
    {
        #region private
        private string _label;
        private string _value;
        private string _automationID;
        #endregion
        #region property
        public string Label
        {
            set { _label = value; }
            get { return _label; }
        }

        public string Value
        {
            set { _value = value; }
            get { return _value; }
        }

        public string AutomationID
        {
            set { _automationID = value; }
            get { return _automationID; }
        }
        #endregion

        #region constructor
        public MessagePair()
        { }

        public MessagePair(string label, string value, string automationID)
        {
            _label = label;
            _value = value;
            _automationID = automationID;
        }
        #endregion
    }

    public class ConnectVM : ViewModelBase
    {
        #region private
        private MainWindowVM _mainWindow;
        private string _title;
        private Visibility _showInfo;
        private RelayCommand _clipCommand;
        #endregion

        #region constructor
        public ConnectVM(MainWindowVM mainWindow)
        {
            _mainWindow = mainWindow;
            // Only the voice remote-assistance type gets the first title and the visible info
            // block. Every other type gets the second title with the block collapsed.
            if (mainWindow.ContactCore.ContactOptionInfo.ContactOptionType == ContactCore.CONTACT_RAVOICE)
            {
                _title = Translations.Instance.GetTranslationFromKey("CON_Success_title1");
                _showInfo = Visibility.Visible;
            }
            else
            {
                _title = Translations.Instance.GetTranslationFromKey("CON_Success_title2");
                _showInfo = Visibility.Collapsed;
            }
            
            App app = App.Current as App;
            // Creates the chat window hidden now, so App.ShowChatWindow has a window to show
            // later.
            app.PrepareChatWindow();
        }
        #endregion

        #region Property
        public string Title
        {
            get { return _title; }
        }

        public Visibility ShowInfo
        {
            get { return _showInfo; }
        }

        public string TicketID
        {
            // The session ID is formatted on every read, so the value always reflects the core's
            // current session.
            get { return StringFormat.FormatSessionID(_mainWindow.ContactCore.SessionID); }
        }

        public string CallingNumber
        {
            get { return _mainWindow.ContactCore.ContactOptionInfo.AgentPhone; }
        }

        public List<MessagePair> ProductTable
        {
            get
            {
                // A fresh list is built on every read, so values reflect the core at binding time.
                // Each label goes through string.Format with an empty argument, which fills a {0}
                // slot in the translated text if there is one.
                return new List<MessagePair>()
                {
                    new MessagePair(string.Format(Translations.Instance.GetTranslationFromKey("GLB_ProdName"),"")
                        ,_mainWindow.ContactCore.ProductName,"ProductTableItem1"),
                    new MessagePair(string.Format(Translations.Instance.GetTranslationFromKey("GLB_SerialNo"),"")
                        ,_mainWindow.ContactCore.SerialNumber,"ProductTableItem2"),
                    new MessagePair(string.Format(Translations.Instance.GetTranslationFromKey("GLB_ProductNo"),"")
                        ,_mainWindow.ContactCore.ProductNumber,"ProductTableItem3"),
                };
            }
        }

        public List<MessagePair> OSTable
        {
            get
            {
                return new List<MessagePair>()
                {
                    new MessagePair(Translations.Instance.GetTranslationFromKey("MPC_Spec_OS")
                        ,_mainWindow.ContactCore.OS,"OSTableItem1"),
                };
            }
        }

        public ICommand ClipCommand
        {
            get
            {
                if (_clipCommand == null)
                {
                    // Created on first access and reused after that.
                    _clipCommand = new RelayCommand(param => this.OnClipCommand(param));
                }
                return _clipCommand;
            }
        }
        #endregion

        #region private
        private void OnClipCommand(object param)
        {
            // ToString is called on the parameter, so it must not be null. The second argument
            // keeps the copied text on the clipboard after the application exits.
            System.Windows.Clipboard.SetDataObject(param.ToString(), true);
        }
        #endregion
    }
}
