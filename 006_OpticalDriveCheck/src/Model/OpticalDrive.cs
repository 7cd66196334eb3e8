using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Management;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls.Primitives;
using System.Windows.Controls;
using System.Windows.Documents;
using IXVEVO.SupportFramework.UI.ViewModel;
using IXVEVO.SupportFramework.UI.Navigation;


namespace OpticalDriveCheck.Model
{
    public class OpticalDrive
    {

        private string drivename;
        private string modeldata;
        private string firmwaredata;
        private string typedata;
        private bool boxischecked;
        public UInt32 DriveIndex;

        /// <summary>
        /// Gets or sets the BoxChecked command.
        /// </summary>
        public ICommand BoxChecked { get; set; }
        csSettings HCSettings = (csSettings)Application.Current.Properties["csSettings"];
        csODDDiags testDiag = (csODDDiags)Application.Current.Properties["ODDDiags"];

        
        /// <summary>
        /// Create a List of Optical Drives 
        /// </summary>
        /// <param name="DriveNum"></param>
        public OpticalDrive(UInt32 DriveNum)
        {
            // Only drive 0 selects itself, so drive 0 must be constructed for a default selection
            // to exist. ODDDrivesTest must already hold an entry for that index.
            if (DriveNum == 0) // the first drive is selected by default
            {
                BoxIsChecked = true;
                testDiag.DriveSelected = DriveNum;
                testDiag.ODDDrivesTest[testDiag.DriveSelected].TestState = csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_NOT_STARTED;
            }
            DriveIndex = DriveNum;
            BoxChecked = new RelayCommand(BoxCheckHandler);
            // Every construction adds to the shared static list. Building the same drive twice
            // yields duplicates, and nothing shown clears the list.
            OpticalDrive.opticalDrives.Add(this);    // put it into the collection of available drives
        }
        /// <summary>
        /// Runs when the checkbox is clicked on select page
        /// </summary>
        /// <param name="sender"></param>
        private void BoxCheckHandler(object sender)
        {
            // We don't need to track which boxes are checked because we support 1 per table
            
            // reset the test state to Not Started
            testDiag.DriveSelected = DriveIndex;
            // Selecting a drive resets its state so the monitor loop in TestingVM does not see a
            // stale COMPLETE and exit at once.
            testDiag.ODDDrivesTest[testDiag.DriveSelected].TestState = csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_NOT_STARTED;
        }
        public string Name
        {
            get { return drivename; }
            set { drivename = value; }
        }

        public string ModelData
        {
            get { return modeldata; }
            set { modeldata = value; }
        }

        public string FirmwareData
        {
            get { return firmwaredata; }
            set { firmwaredata = value; }
        }

        public string TypeData
        {
            get { return typedata; }
            set { typedata = value; }
        }

        /// <summary>
        /// A plain property with no change notification, so the checkbox will not follow changes
        /// made in code after binding.
        /// </summary>
        public bool BoxIsChecked
        {
            get { return boxischecked; }
            set { boxischecked = value; }
        }

        
        public static ObservableCollection<OpticalDrive> opticalDrives = new ObservableCollection<OpticalDrive>();
    }
}
