namespace DrariRix.Views.Overlays
{
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for NoInternet.xaml
    /// </summary>
    public partial class NoInternet : UserControl
    {
        public NoInternet()
        {
            this.InitializeComponent();
        }
    }
}
