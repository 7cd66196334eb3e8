/*
 * Code-behind for a user control whose content and behavior come from its markup, which the
 * constructor loads.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;

namespace OpticalDriveCheck.View.Controls
{
    /// <summary>
    /// Interaction logic for Results.xaml
    /// </summary>
    public partial class Results : UserControl
    {
        public Results()
        {
            InitializeComponent();
        }

    }
}
