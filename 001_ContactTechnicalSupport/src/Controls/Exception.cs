using System;

using System.Windows.Controls;

namespace ContactTechnicalSupport.Controls
{
    /// <summary>
    /// Interaction logic for Exception.xaml
    /// </summary>
    public partial class Exception : UserControl
    {
        /// <summary>
        /// Inside this namespace the name Exception refers to this control, not System.Exception.
        /// </summary>
        public Exception()
        {
            InitializeComponent();
        }
    }
}
