using System.Windows.Controls;

namespace HardDriveCheck.View.Controls
{
    public partial class Testing : UserControl
    {
        public Testing()
        {
            InitializeComponent();
        }
    }
}
