using System.Windows;
using System.Windows.Controls;

namespace OpticalDriveCheck.View.Controls
{
    /// <summary>
    /// Interaction logic for ErrorScreen.xaml
    /// </summary>
    public partial class ErrorScreen : UserControl
    {
        public ErrorScreen()
        {
            // InitializeComponent loads the XAML layout and wires its named elements; reading
            // those elements before this call finds them unset.
            InitializeComponent();
        }
    }
}
