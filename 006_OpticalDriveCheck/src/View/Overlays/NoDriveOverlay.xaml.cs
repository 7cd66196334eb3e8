using System.Windows.Controls;

namespace OpticalDriveCheck.View.Overlays
{
    /// <summary>
    /// Interaction logic for NoDriveOverlay.xaml
    /// </summary>
    public partial class NoDriveOverlay : UserControl
    {
        public NoDriveOverlay()
        {
            // InitializeComponent loads the layout from the markup; without it the overlay renders
            // empty.
            InitializeComponent();
        }

    }
}
