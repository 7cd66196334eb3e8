using System.Windows;
using System.Windows.Controls;
using ContactTechnicalSupport.ViewModel;

namespace ContactTechnicalSupport.Controls
{
    /// <summary>
    /// The chat page (ChatVM). The browser gets its placeholder once the placeholder is in its
    /// window: on its first Loaded or SizeChanged, which Show's layout raises before ChatVM shows it.
    /// </summary>
    public partial class Chat : UserControl
    {
        public Chat()
        {
            InitializeComponent();
            BrowserPlaceholder.Loaded += BrowserPlaceholder_InWindow;
            BrowserPlaceholder.SizeChanged += BrowserPlaceholder_InWindow;
        }

        private void BrowserPlaceholder_InWindow(object sender, RoutedEventArgs e)
        {
            BrowserPlaceholder.Loaded -= BrowserPlaceholder_InWindow;
            BrowserPlaceholder.SizeChanged -= BrowserPlaceholder_InWindow;
            ChatVM chatVM = DataContext as ChatVM;
            if (chatVM != null)
                chatVM.ChatWebBrowser.AddToWPFControl(BrowserPlaceholder);
        }
    }
}
