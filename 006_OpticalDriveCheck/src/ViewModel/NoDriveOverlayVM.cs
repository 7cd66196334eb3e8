using System;
using System.Windows;
using System.Windows.Input;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using OpticalDriveCheck.Model;
using OpticalDriveCheck.View.Controls;

namespace OpticalDriveCheck.ViewModel
{
    class NoDriveOverlayVM : ViewModelBase
    {
        #region Public members

        /// <summary>
        /// Gets or sets the GetAssistCommand
        /// </summary>
        public ICommand GetAssistCommand
        { get; set; }

        /// <summary>
        /// Gets or sets the closecommand which handles the user requests to exit the tool.
        /// </summary>
        public ICommand CloseCommand
        { get; set; }
        #endregion

        // Access the test diag object and DriveSelected
        csODDDiags testDiag = (csODDDiags) Application.Current.Properties["ODDDiags"];
        
        /// <summary>
        /// Initializes a new instance of the ViewModel class.
        /// </summary>
        public NoDriveOverlayVM()
        {
            GetAssistCommand = new RelayCommand(HandleGetAssistCommand);
            CloseCommand = new RelayCommand(HandleCloseCommand);
        }

        /// <summary>
        /// Runs GARRIRA Get Assistance Enginge
        /// </summary>
        /// <param name="sender"></param>
        public void HandleGetAssistCommand(object sender)
        {
            // Only assistance is offered from this overlay; there is no navigation back to drive
            // selection.
            testDiag.RunGARRIRAGetAssistance();
        }
        /// <summary>
        /// Exits the tool
        /// </summary>
        /// <param name="sender"></param>
        public void HandleCloseCommand(object sender)
        {
            // Ends the process immediately with code 0, so no window closing events or pending
            // background work get a chance to run.
            Environment.Exit(0);
        }
    }
}
