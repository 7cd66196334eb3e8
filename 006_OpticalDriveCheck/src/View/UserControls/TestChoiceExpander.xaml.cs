/*
 * Code-behind for a user control whose content and event wiring come from its markup, which the
 * constructor loads.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace OpticalDriveCheck.View.UserControls
{
    /// <summary>
    /// Interaction logic for TestChoiceExpander.xaml
    /// </summary>
    public partial class TestChoiceExpander : UserControl
    {

        public TestChoiceExpander()
        {
            // Fields for elements named in the markup stay null until this call returns.
            InitializeComponent();
        }

        private void CheckBoxItem_Checked(object sender, RoutedEventArgs e)
        {

        }
    }
}
