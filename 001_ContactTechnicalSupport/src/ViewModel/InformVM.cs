/*
 * Backs the contact form, where the user gives last and first name, e-mail twice, phone and a
 * problem description, then accepts the terms. Each text setter trims its input, then recomputes a
 * red-tip flag. Each tip recomputation ends by recomputing whether Next is enabled. Fields are
 * prefilled from the core's stored user info. Next writes a new UserInformation back to the core
 * before asking the main window for the Transfer page.
 */
using System;
using System.Linq;
using System.Windows.Input;
using System.Windows;
using ContactTechnicalSupport.CommonHelp;
using IXVEVO.SupportFramework.Utilities.Contact;

namespace ContactTechnicalSupport.ViewModel
{
    using UserInformation = IXVEVO.SupportFramework.Utilities.Contact.ContactTechnicalSupport.UserInformation;
    using ContactPage = IXVEVO.SupportFramework.Utilities.Contact.ContactTechnicalSupport.ContactPage;

    public class InformVM : ViewModelBase
    {
        private MainWindowVM _mainWindow;
        /// <summary>
        /// When true, only AcceptTerms decides whether Next is enabled. The tips are still colored
        /// but don't block.
        /// </summary>
        private bool _quickSession;

        private string _lastName;
        private string _firstName;
        private string _eMail;
        private string _confirmEMail;
        private string _phoneNumber;
        private string _shortDesctiption;
        private bool _acceptTerms;
        private bool _enableNextButton;
        /// <summary>
        /// True while last name, first name, e-mail or phone is empty, or while the e-mail pair
        /// fails IsValidEmailAddress.
        /// </summary>
        private bool _redInformationTip;
        /// <summary>
        /// True while the description is empty.
        /// </summary>
        private bool _redDescriptionTip;

        private RelayCommand _termslinkCommand;
        private RelayCommand _collectedDataLinkCommand;
        private RelayCommand _nextCommand;

        public InformVM(MainWindowVM mainWindow, bool quickSession)
        {
            _mainWindow = mainWindow;
            _quickSession = quickSession;

            // Prefill writes the fields directly, not through the setters, so prefilled values
            // aren't trimmed. The tip flags are then computed once for the starting state.
            InitEditControls();
        }

        public string LastName
        {
            get
            {
                return _lastName;
            }
            set
            {
                // Trimming turns whitespace-only input such as "   " into "", which the tip check
                // counts as missing.
                _lastName = StringFormat.SaftTrim(value);
                OnPropertyChanged("LastName");
                SetInformationTipColor();
            }
        }

        public string FirstName
        {
            get
            {
                return _firstName;
            }
            set
            {
                _firstName = StringFormat.SaftTrim(value);
                OnPropertyChanged("FirstName");
                SetInformationTipColor();
            }
        }

        public string EMail
        {
            get
            {
                return _eMail;
            }
            set
            {
                _eMail = StringFormat.SaftTrim(value);
                OnPropertyChanged("EMail");
                SetInformationTipColor();
            }
        }

        public string ConfirmEMail
        {
            get
            {
                return _confirmEMail;
            }
            set
            {
                // Changing the confirmation also re-runs the match check, so fixing either box can
                // clear the red tip.
                _confirmEMail = StringFormat.SaftTrim(value);
                OnPropertyChanged("ConfirmEMail");
                SetInformationTipColor();
            }
        }

        public string PhoneNumber
        {
            get
            {
                return _phoneNumber;
            }
            set
            {
                _phoneNumber = StringFormat.SaftTrim(value);
                OnPropertyChanged("PhoneNumber");
                SetInformationTipColor();
            }

        }

        public string ShortDescription
        {
            get
            {
                return _shortDesctiption;
            }
            set
            {
                _shortDesctiption = StringFormat.SaftTrim(value);
                OnPropertyChanged("ShortDescription");

                // Each edit is also mirrored into App.ProblemDescription. This requires
                // Application.Current to be this program's App.
                App appRef = System.Windows.Application.Current as App;
                appRef.ProblemDescription = _shortDesctiption;

                SetDescriptionTipColor();
            }

        }

        public bool AcceptTerms
        {
            get
            {
                return _acceptTerms;
            }
            set
            {
                // No equality check here, so every set raises PropertyChanged and re-evaluates
                // Next.
                _acceptTerms = value;
                OnPropertyChanged("AcceptTerms");
                SetNextButtonStatus();
            }
        }

        public bool EnableNextButton
        {
            get
            {
                return _enableNextButton;
            }
            set
            {
                // Written by SetNextButtonStatus after any field, tip or terms change.
                _enableNextButton = value;
                OnPropertyChanged("EnableNextButton");
            }
        }

        public bool RedInformationTip
        {
            get
            {
                return _redInformationTip;
            }
            set
            {
                if (_redInformationTip != value)
                {
                    _redInformationTip = value;
                    OnPropertyChanged("RedInformationTip");
                }
            }
        }

        public bool RedDescriptionTip
        {
            get
            {
                return _redDescriptionTip;
            }
            set
            {
                if (_redDescriptionTip != value)
                {
                    _redDescriptionTip = value;
                    OnPropertyChanged("RedDescriptionTip");
                }
            }
        }

        public ICommand TermsLinkCommand
        {
            get
            {
                if (_termslinkCommand == null)
                {
                    _termslinkCommand = new RelayCommand(param => this.OnTermsLinkCommand());
                }
                return _termslinkCommand;
            }
        }

        public ICommand CollectedDataLinkCommand
        {
            get
            {
                if (_collectedDataLinkCommand == null)
                {
                    _collectedDataLinkCommand = new RelayCommand(param => this.OnCollectedDataLinkCommand());
                }
                return _collectedDataLinkCommand;
            }
        }

        public ICommand NextCommand
        {
            get
            {
                if (_nextCommand == null)
                {
                    _nextCommand = new RelayCommand(param => this.OnNextCommand());
                }
                return _nextCommand;
            }
        }

        private void InitEditControls()
        {
            // If UserInfo is null, all fields stay null and both tips start red.
            if (_mainWindow.ContactCore.UserInfo != null)
            {
                // Each stored value is copied only when it differs from the fixed value it is
                // compared with. On a match the field is left null, so the user has to enter it.
                if (_mainWindow.ContactCore.UserInfo.LastName != "NotProvided")
                {
                    _lastName = _mainWindow.ContactCore.UserInfo.LastName;
                }

                if (_mainWindow.ContactCore.UserInfo.FirstName != "NotProvided")
                {
                    _firstName = _mainWindow.ContactCore.UserInfo.FirstName;
                }

                if (_mainWindow.ContactCore.UserInfo.Email != "support@vendor.example")
                {
                    _eMail = _mainWindow.ContactCore.UserInfo.Email;
                    // The stored address fills both boxes, so a prefilled e-mail passes the match
                    // check at once.
                    _confirmEMail = _mainWindow.ContactCore.UserInfo.Email;
                }

                if (_mainWindow.ContactCore.UserInfo.Phone != "555-555-5555")
                {
                    _phoneNumber = _mainWindow.ContactCore.UserInfo.Phone;
                }
            }

            SetInformationTipColor();
            SetDescriptionTipColor();
        }

        private void SaveEditControls()
        {
            // A new object replaces the core's UserInfo. The confirmation e-mail isn't stored, and
            // the values saved are whatever the fields hold, even in quick-session mode.
            UserInformation userInfo = new UserInformation();

            userInfo.LastName = _lastName;
            userInfo.FirstName = _firstName;
            userInfo.Email = _eMail;
            userInfo.Phone = _phoneNumber;
            userInfo.ProblemDescription = _shortDesctiption;

            _mainWindow.ContactCore.UserInfo = userInfo;
        }

        private void SetInformationTipColor()
        {
            // Example: "Doe", "Ann", "a@b" confirmed as "a@b", and phone "1" clears the tip.
            // Changing the confirmation to "a@c" turns it red again.
            if (string.IsNullOrEmpty(_lastName)
                || string.IsNullOrEmpty(_firstName)
                || string.IsNullOrEmpty(_eMail)
                || string.IsNullOrEmpty(_phoneNumber)
                || !IsValidEmailAddress())
            {
                RedInformationTip = true;
            }
            else
            {
                RedInformationTip = false;
            }

            // Both tip methods end here, so every field edit also refreshes the Next button.
            SetNextButtonStatus();
        }

        private void SetDescriptionTipColor()
        {
            if (string.IsNullOrEmpty(_shortDesctiption))
            {
                RedDescriptionTip = true;
            }
            else
            {
                RedDescriptionTip = false;
            }

            SetNextButtonStatus();
        }

        private void SetNextButtonStatus()
        {
            if (_quickSession)
            {
                // Quick session: Next follows the terms checkbox alone.
                if (AcceptTerms)
                {
                    EnableNextButton = true;
                }
                else
                {
                    EnableNextButton = false;
                }
            }
            else
            {
                // Full form: Next needs both tips clear and the terms accepted.
                if (!RedInformationTip && !RedDescriptionTip && AcceptTerms)
                {
                    EnableNextButton = true;
                }
                else
                {
                    EnableNextButton = false;
                }
            }
        }

        private bool IsValidEmailAddress()
        {
            // Either box being empty fails the check before any comparison.
            if (string.IsNullOrEmpty(_eMail) || string.IsNullOrEmpty(_confirmEMail))
            {
                return false;
            }
            else if ((_eMail == _confirmEMail) && (_eMail.Contains("@")))
            {
                return true;
            }
            return false;
        }

        private void OnNextCommand()
        {
            // Saving first means the core holds the entered data before Next builds the Transfer
            // page's view model.
            SaveEditControls();
            _mainWindow.Next(ContactPage.Transfer);
        }

        private void OnTermsLinkCommand()
        {
            _mainWindow.ContactCore.ShowDisclaimer();
        }

        private void OnCollectedDataLinkCommand()
        {
            // Passes the current field values directly, including edits not yet saved to the core.
            _mainWindow.ContactCore.ShowCollectedSystemData(_lastName, _firstName, _eMail, _phoneNumber, _shortDesctiption);
        }
    }
}
