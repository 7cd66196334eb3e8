using System.Windows.Controls;

namespace ContactTechnicalSupport.Controls
{
    /// <summary>
    /// Interaction logic for Transfer.xaml
    /// </summary>
    public partial class Transfer : UserControl
    {
        public Transfer()
        {
            InitializeComponent();
        }
    }
}
