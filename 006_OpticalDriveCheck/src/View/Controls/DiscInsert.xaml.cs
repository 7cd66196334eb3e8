/*
 * Code-behind for a user control; construction only loads the content its markup defines.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Effects;

namespace OpticalDriveCheck.View.Controls
{
    public partial class DiscInsert : UserControl
    {
        public DiscInsert()
        {
            InitializeComponent();
        }

    }
}
