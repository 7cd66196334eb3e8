/*
 * Code-behind for the main window, whose constructor loads its markup-defined content.
 */
using System.Windows.Controls;
using System.Windows;
using System.Windows.Threading;

namespace OpticalDriveCheck
{
    public partial class MainWindow : System.Windows.Window
    {
        public MainWindow()
        {
            InitializeComponent();
        }
    }
}
