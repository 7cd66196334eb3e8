using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using IXVEVO.SupportFramework.Localization;

namespace IXVEVO.SupportFramework.UI.UserControls.Windows
{
    /// <summary>
    /// The frame of a window: a title bar (title, feedback and close) over the window view model's
    /// WindowContent, and its overlay (OverlayContent, IsOverlayVisible) above both.
    /// </summary>
    public partial class ResourceWindow : UserControl
    {
        public ResourceWindow()
        {
            InitializeComponent();
            FeedbackButton.Content = Translations.Instance.GetTranslationFromKey("GLB_Feedback");
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            Window.GetWindow(this).DragMove();
        }
    }
}
