using System;
using System.Windows.Controls;

namespace IXVEVO.SupportFramework.UI.Navigation
{
    /// <summary>
    /// Page and overlay navigation: each call raises its event at once, with the page, the
    /// overlay or the boxed visibility as sender, to the window view model that listens.
    /// </summary>
    public static class Navigator
    {
        public static event EventHandler NavigationUpdated;
        public static event EventHandler OverlayContentChanged;
        public static event EventHandler OverlayVisibilityChanged;

        public static void NavigateToUserControl(UserControl userControl)
        {
            if (NavigationUpdated != null)
                NavigationUpdated(userControl, EventArgs.Empty);
        }

        /// <summary>
        /// The pages pass true here; it changes nothing.
        /// </summary>
        public static void NavigateToUserControl(UserControl userControl, bool flag)
        {
            NavigateToUserControl(userControl);
        }

        public static void SetOverlayContent(UserControl overlay)
        {
            if (OverlayContentChanged != null)
                OverlayContentChanged(overlay, EventArgs.Empty);
        }

        public static void SetOverlayVisibility(bool visible)
        {
            if (OverlayVisibilityChanged != null)
                OverlayVisibilityChanged(visible, EventArgs.Empty);
        }
    }
}
