using System.Windows.Controls;

namespace OpticalDriveCheck.View.Controls
{
    public partial class Testing : UserControl
    {
        public Testing()
        {
            InitializeComponent();
        }
    }
}
