using System.Windows.Controls;

namespace HardDriveCheck.View.Overlays
{
    public partial class AboutOverlay : UserControl
    {
        public AboutOverlay()
        {
            InitializeComponent();
            DataContext = new HardDriveCheck.ViewModel.AboutOverlayVM();
        }
    }
}
