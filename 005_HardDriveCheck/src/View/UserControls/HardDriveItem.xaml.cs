using System.Windows.Controls;

namespace HardDriveCheck.View.UserControls
{
    public partial class HardDriveItem : UserControl
    {
        public HardDriveItem()
        {
            InitializeComponent();
        }
    }
}
