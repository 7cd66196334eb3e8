/*
 * Code-behind for a user control whose visual tree comes from its markup, which the constructor
 * loads.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace OpticalDriveCheck.View.UserControls
{
    /// <summary>
    /// Interaction logic for ODD_Closed.xaml
    /// </summary>
    public partial class ODD_Closed : UserControl
    {
        public ODD_Closed()
        {
            // This must run before any element named in the markup is used.
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {

        }
    }
}
