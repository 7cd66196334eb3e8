using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using HardDriveCheck.Model;
using HardDriveCheck.View.Controls;
using System.Collections.ObjectModel;


namespace HardDriveCheck.ViewModel
{
    /// <summary>
    /// Holds the drive list shown on the selection screen and starts a test by navigating to the
    /// testing view.
    /// </summary>
    public class SelectionVM : ViewModelBase
    {
        public System.Windows.Input.ICommand StartTestCommand { get; set; }
        private ObservableCollection<HardDrive> hardDriveList = new ObservableCollection<HardDrive>();

        public SelectionVM()
        {
            StartTestCommand = new RelayCommand(StartTestCommandHandler);
        }

        /// <summary>
        /// Setter replaces the collection without raising a change notification.
        /// </summary>
        public ObservableCollection<HardDrive> HardDriveList
        {
            get
            {
                int i = hardDriveList.Count;    // This is just a workaround so the GUI will pick up the updated collection automatically
                return hardDriveList;
            }
            set
            {
                hardDriveList = value;
            }
        }


        /// <summary>
        /// StartTest button handler - Navigate to the Testing view
        /// </summary>
        public void StartTestCommandHandler(object sender)
        {
            // A new Testing control is created on every start.
            Navigator.NavigateToUserControl(new HardDriveCheck.View.Controls.Testing(), true);
        }
    }
}
