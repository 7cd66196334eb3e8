/*
 * WPF user control code-behind with no logic beyond loading its XAML-declared layout.
 */
using System.Windows;
using System.Windows.Controls;


namespace OpticalDriveCheck.View.Controls
{
    /// <summary>
    /// Interaction logic for DiscIdentification.xaml
    /// </summary>
    public partial class DiscIdentification : UserControl
    {
        public DiscIdentification()
        {
            // Loads the generated XAML content; without this call the control renders empty.
            InitializeComponent();
        }
    }
}
