using System.Windows;
using System.Windows.Controls;
using ContactTechnicalSupport.ViewModel;

namespace ContactTechnicalSupport.Controls
{
    /// <summary>
    /// The chat page (ChatVM). The view is made when its window is first laid out, which Show does
    /// at once, so the browser gets its placeholder before ChatVM shows it.
    /// </summary>
    public partial class Chat : UserControl
    {
        public Chat()
        {
            InitializeComponent();
            DataContextChanged += Chat_DataContextChanged;
        }

        private void Chat_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            ChatVM chatVM = e.NewValue as ChatVM;
            if (chatVM != null)
                chatVM.ChatWebBrowser.AddToWPFControl(BrowserPlaceholder);
        }
    }
}
