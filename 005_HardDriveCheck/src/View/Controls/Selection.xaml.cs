using System.Windows.Controls;

namespace HardDriveCheck.View.Controls
{
    public partial class Selection : UserControl
    {
        public Selection()
        {
            InitializeComponent();
        }
    }
}
