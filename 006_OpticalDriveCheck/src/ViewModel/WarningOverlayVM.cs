using System.Windows;
using System.Windows.Input;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using OpticalDriveCheck.View.Controls;
using IXVEVO.SupportFramework.Localization;

namespace OpticalDriveCheck.ViewModel
{
    class WarningOverlayVM : ViewModelBase
    {
        #region Public members

        /// <summary>
        /// Gets or sets the YesCommand
        /// </summary>
        public ICommand YesCommand
        { get; set; }

        /// <summary>
        /// Gets or sets the NoCommand
        /// </summary>
        public ICommand NoCommand
        { get; set; }


        /// <summary>
        /// Backing field of the binding property WarningTitle
        /// </summary>
        private string warningtitle;

        /// <summary>
        /// Backing field of the binding property WarningMessage
        /// </summary>
        private string warningmessage;

        #endregion

       

        /// <summary>
        /// Initializes a new instance of the ViewModel class.
        /// </summary>
        public WarningOverlayVM()
        {
            YesCommand = new RelayCommand(HandleYesCommand);
            NoCommand = new RelayCommand(HandleNoCommand);
            //if test type = erase, title and message are "This will resultin data loss and cannot be undone"
            string testType = Application.Current.Properties["testType"].ToString();
            if (testType == "erase")
            {
                WarningTitle = Translations.Instance.GetTranslationFromKey("DalteTro_strEraseAreUSureTitle");
                WarningMessage =  Translations.Instance.GetTranslationFromKey("DalteTro_strEraseAreUSure");
            }
            //if test type = write, title and message are "this is a one-time fixand cannot be repeated"
            else if (testType == "write")
            {
                WarningTitle = Translations.Instance.GetTranslationFromKey("DalteTro_strWriteOnceAreUSureTitle");
                WarningMessage = Translations.Instance.GetTranslationFromKey("DalteTro_strWriteOnceAreUSure");

            }
        }

        public void HandleYesCommand(object sender)
        {
            //Hide Overlay, navigate to Testing
            Navigator.SetOverlayVisibility(false);
            // A confirmed erase makes the test start with the quick erase (see TestEnableInit).
            if (Application.Current.Properties["testType"].ToString() == "erase")
            {
                Model.csODDDiags testDiag = (Model.csODDDiags)Application.Current.Properties["ODDDiags"];
                testDiag.ODDDrivesTest[testDiag.DriveSelected].bPreEraseDone = true;
            }
            // The bool argument matches the one TestingVM passes when navigating to Results, while
            // the stop path omits it.
            Navigator.NavigateToUserControl(new Testing(), true);
        }

        public void HandleNoCommand(object sender)
        {
            //Hide Overlay
            Navigator.SetOverlayVisibility(false);
            // The disc identification page stopped polling the drive before this warning; a new
            // page polls it again.
            Navigator.NavigateToUserControl(new DiscIdentification(), true);
        }

        /// <summary>
        /// No change notification is raised; the values are set only in the constructor, before the
        /// view binds.
        /// </summary>
        public string WarningTitle
        {
            get { return warningtitle; }
            set { warningtitle = value; }
        }
        public string WarningMessage
        {
            get { return warningmessage; }
            set { warningmessage = value; }
        }
    }
}
