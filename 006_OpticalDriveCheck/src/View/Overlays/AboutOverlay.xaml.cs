/*
 * Code-behind whose constructor just loads the overlay's markup-defined content.
 */
using System.Windows.Controls;

namespace OpticalDriveCheck.View.Overlays
{
    public partial class AboutOverlay : UserControl
    {
        public AboutOverlay()
        {
            InitializeComponent();

        }
    }
}
