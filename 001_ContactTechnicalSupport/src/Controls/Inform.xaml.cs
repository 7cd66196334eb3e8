using System.Windows.Controls;

namespace ContactTechnicalSupport.Controls
{
    /// <summary>
    /// The request form (InformVM).
    /// </summary>
    public partial class Inform : UserControl
    {
        public Inform()
        {
            InitializeComponent();
        }
    }
}
