using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using OpticalDriveCheck.Model;
using OpticalDriveCheck.View.Controls;

namespace OpticalDriveCheck.ViewModel
{
    class ErrorScreenVM : ViewModelBase
    {
        /// <summary>
        /// Gets or sets the Get Assistance Command
        /// </summary>
        public ICommand TroubleShooterCommand
        { get; set; }

        #region Private members

        #region Public members

        csODDDiags testDiag = (csODDDiags)Application.Current.Properties["ODDDiags"];
        csSettings HCSettings = (csSettings)Application.Current.Properties["csSettings"];
        private bool bNoDevicesDetected;
        /// <summary>
        /// Static, so the count carries across ErrorScreenVM instances for the life of the process.
        /// This is what lets a return visit skip straight to assistance.
        /// </summary>
        private static int iNoDeviceDetectedCnt;

        /// <summary>
        /// Initializes a new instance of the ErrorScreenVM class.
        /// </summary>
        public ErrorScreenVM()
        {
            TroubleShooterCommand = new RelayCommand(TroubleShooterHandler);
            bNoDevicesDetected = (testDiag.TotalODDDrives == 0);

        }

        #endregion
        #endregion

        private void TroubleShooterHandler(object sender)
        {
            // From the second press on after a no-device press, assistance is shown and the
            // counter stays set until the branch below resets it.
            if (iNoDeviceDetectedCnt > 0)
            {
                // Show Assist Screen
                testDiag.RunGARRIRAGetAssistance();
                return;
            }
            if (bNoDevicesDetected)
            {
                // Counting first means a later press on any new error screen goes to assistance.
                iNoDeviceDetectedCnt++;
                // First see if there's a ODD
                testDiag.RunWindowsODDTroubleshooter();
                // Then a chance to select them; the no-drive overlay this screen sits in shows again
                // if there is still none
                Navigator.SetOverlayVisibility(false);
                Navigator.NavigateToUserControl(new Selection());
                // If the user ignores the warning about no device is present, they'll likely return here. Then we'll assume the ODD did not fix it and move on
                return;
            }
            // The help content path is built from the application path plus the MAML folder.
            HCSettings.launchSolutionViewer("BranoFenMissingDevice", HCSettings.getAppPath() + "\\MAML");
            // Reset so the next no-device case starts again with the Windows troubleshooter.
            iNoDeviceDetectedCnt = 0;
        }

    

    }
}
