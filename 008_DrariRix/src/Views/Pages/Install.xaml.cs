namespace DrariRix.Views.Pages
{
    using System.Windows.Controls;

    public partial class Install : UserControl
    {
        public Install()
        {
            this.InitializeComponent();
        }
    }
}
