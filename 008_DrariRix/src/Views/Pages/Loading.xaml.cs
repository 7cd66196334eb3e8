namespace DrariRix.Views.Pages
{
    using System.Windows.Controls;

    public partial class Loading : UserControl
    {
        public Loading()
        {
            this.InitializeComponent();
        }
    }
}
