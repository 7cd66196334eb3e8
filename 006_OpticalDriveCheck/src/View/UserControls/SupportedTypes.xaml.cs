/*
 * Code-behind for a WPF user control whose content and layout live in its XAML.
 */
using System.Windows;
using System.Windows.Controls;

namespace OpticalDriveCheck.View.UserControls
{
    /// <summary>
    /// Interaction logic for SupportedTypes.xaml
    /// </summary>
    public partial class SupportedTypes : UserControl
    {
        public SupportedTypes()
        {
            // Named XAML elements stay null until this call runs, so it must come first.
            InitializeComponent();
        }
    }
}
