using System.Windows.Controls;

namespace OpticalDriveCheck.View.Overlays
{
    /// <summary>
    /// Interaction logic for WelcomeOverlay.xaml
    /// </summary>
    public partial class WelcomeOverlay : UserControl
    {
        public WelcomeOverlay()
        {
            // InitializeComponent loads the layout from the markup; without it the overlay renders
            // empty.
            InitializeComponent();
        }
    }
}
