using System.Windows;

namespace ContactTechnicalSupport
{
    /// <summary>
    /// The request window: its frame shows the page of MainWindowVM.WindowContent and closes
    /// through MainWindowVM.CloseCommand.
    /// </summary>
    public partial class MainWindow : Window
    {
        public MainWindow()
        {
            InitializeComponent();
        }
    }
}
