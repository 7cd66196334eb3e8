/*
 * Code-behind for a user control that loads its markup on construction; its loaded handler has no
 * body.
 */
using System.Windows.Controls;
using System.Windows;
using System.Windows.Media.Animation;

namespace OpticalDriveCheck.View.UserControls
{
    public partial class ODD_insert_disk : UserControl
    {
        public ODD_insert_disk()
        {
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
        }
    }
}
