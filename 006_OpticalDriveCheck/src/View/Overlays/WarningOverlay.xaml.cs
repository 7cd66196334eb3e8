/*
 * Code-behind for an overlay control; its constructor only loads markup-defined content.
 */
using System.Windows.Controls;
using System.Windows;

namespace OpticalDriveCheck.View.Overlays
{
    public partial class WarningOverlay : UserControl
    {
        public WarningOverlay()
        {
            InitializeComponent();
        }
    }
}
