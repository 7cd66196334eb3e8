namespace DrariRix.Views.Pages
{
    using System.Windows.Controls;

    /// <summary>
    /// Displays prompt for update information
    /// </summary>
    public partial class PromptUpdate : UserControl
    {
        public PromptUpdate()
        {
            this.InitializeComponent();
        }
    }

}//End namespace
