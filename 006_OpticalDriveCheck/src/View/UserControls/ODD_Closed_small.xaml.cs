/*
 * A WPF user control with a string Color dependency property that serves as its own data context,
 * so its XAML can bind to Color directly.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Ink;
using System.Windows.Media;
using OpticalDriveCheck.Model;
using IXVEVO.SupportFramework.Logging;

namespace OpticalDriveCheck.View.UserControls
{
    public partial class ODD_Closed_small : UserControl
    {
        public string Color
        {
            get { return GetValue(ColorProperty) as string; }
            set { SetValue(ColorProperty, value); }
        }

        public static readonly DependencyProperty ColorProperty =
        DependencyProperty.Register("Color", typeof(string), typeof(ODD_Closed_small));

        public ODD_Closed_small()
        {
            InitializeComponent();
            // Pointing bindings at the control itself replaces any data context it would inherit
            // from its parent.
            DataContext = this;
        }

        #region events
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
        }
        #endregion
    }
}
