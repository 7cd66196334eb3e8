namespace DrariRix.Views.Pages
{
    using System.Windows.Controls;

    public partial class Complete : UserControl
    {
        public Complete()
        {
            this.InitializeComponent();
        }
    }
}
