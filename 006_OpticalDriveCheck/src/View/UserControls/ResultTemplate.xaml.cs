/*
 * Code-behind for a WPF user control; its constructor builds the visual tree declared in the
 * matching XAML markup.
 */
using System.Windows;
using System.Windows.Controls;

namespace OpticalDriveCheck.View.UserControls
{
    /// <summary>
    /// Interaction logic for ResultTemplate.xaml
    /// </summary>
    public partial class ResultTemplate : UserControl
    {

        public ResultTemplate()
        {
            // Creates the XAML-declared elements, so named elements are unset until this call
            // returns.
            InitializeComponent();
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
        }


    }
}
