/*
 * View model for the welcome overlay: NextCommand hides the overlay through Navigator, and the
 * "don't show" state lives in _boxchecked, which BoxChecked exposes to binding.
 */
using System;
using IXVEVO.SupportFramework.UI.ViewModel;
using System.Windows.Input;
using IXVEVO.SupportFramework.UI.Navigation;
using OpticalDriveCheck.Resource;
using System.Windows;

namespace OpticalDriveCheck.ViewModel
{
    public class WelcomeOverlayVM : ViewModelBase
    {
        #region Properties

        public bool _boxchecked { get; set; }

        public ICommand NextCommand { get; set; }

        public ICommand DontShowCommand { get; set; }

        #endregion

        public WelcomeOverlayVM()
        {
            // Instantiate a new command and point it to our handler
            NextCommand = new RelayCommand(new Action<object>(HandleNextAction));
            // Both commands are built in the constructor, so they exist before the view binds to
            // them.
            DontShowCommand = new RelayCommand(new Action<object>(HandleDontShow));
        }

        #region Methods
        private void HandleNextAction(object sender)
        {
            Navigator.SetOverlayVisibility(false);
        }

        private void HandleDontShow(object sender)
        {
            // Flips _boxchecked directly rather than through BoxChecked, so this toggle raises no
            // PropertyChanged.
            if (_boxchecked == true)
            {
                _boxchecked = false;
            }
            else if (_boxchecked == false)
            {
                _boxchecked = true;
            }
        }
        #endregion

        #region Properties
        public bool BoxChecked
        {
            get
            {
                return _boxchecked;
            }
            set
            {
                _boxchecked = value;
                // Only this setter notifies the view of a change.
                OnPropertyChanged("BoxChecked");
            }
        }
        #endregion


    }
}
