/*
 * Code-behind for the chat window: after loading its XAML it passes the window to a full-screen
 * helper, and on each resize it sets the chat area's margin and height according to the window
 * state.
 */
using System.Windows;
using System.Windows.Controls;
using ContactTechnicalSupport.CommonHelp;

namespace ContactTechnicalSupport
{
    /// <summary>
    /// Interaction logic for ChatWindow.xaml
    /// </summary>
    public partial class ChatWindow : Window
    {
        public ChatWindow()
        {
            InitializeComponent();
            FullScreenManager.RepairWpfWindowFullScreenBehavior(this);           
        }

        private void Window_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (WindowState == WindowState.Maximized)
            {
                ChatResourceWindow.Margin = new Thickness(-1);
            }
            else if (WindowState == WindowState.Normal)
            {
                ChatResourceWindow.Margin = new Thickness(0);
                // On returning to Normal state the height is fixed at 640 and also capped there,
                // so the restored window cannot be dragged taller.
                MaxHeight = 640;
                Height = 640;
            }
        }
    }
}
