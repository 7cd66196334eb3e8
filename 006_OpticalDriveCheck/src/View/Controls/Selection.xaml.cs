using System.Windows.Controls;

namespace OpticalDriveCheck.View.Controls
{
    public partial class Selection : UserControl
    {
        public Selection()
        {
            InitializeComponent();
        }
    }
}
