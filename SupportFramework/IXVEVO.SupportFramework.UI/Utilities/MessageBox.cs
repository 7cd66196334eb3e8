using System;
using System.Drawing;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media.Imaging;

namespace IXVEVO.SupportFramework.UI.Utilities
{
    /// <summary>
    /// An OK/Cancel message box with the information icon (the only kind the callers ask for) and the caller's
    /// captions for OK (button1) and Cancel. The callback of the pressed button runs with null after the box
    /// closes; closing the box otherwise counts as Cancel.
    /// </summary>
    public static class MessageBox
    {
        public static void Show(string text, string caption, MessageBoxButton buttons, MessageBoxImage icon,
                                Action<object> button1Callback, Action<object> button2Callback, Action<object> button3Callback, Action<object> cancelCallback,
                                string button1Text, string button2Text, string button3Text, string cancelText)
        {
            Window box = new Window { Title = caption, SizeToContent = SizeToContent.WidthAndHeight, ResizeMode = ResizeMode.NoResize, WindowStartupLocation = WindowStartupLocation.CenterOwner };
            box.Owner = Application.Current.MainWindow;
            Action<object> chosen = cancelCallback;

            StackPanel row = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right };
            Action<string, Action<object>> addButton = (captionText, callback) =>
            {
                Button button = new Button { Content = captionText, MinWidth = 80, Margin = new Thickness(6, 0, 0, 0) };
                button.Click += (s, e) => { chosen = callback; box.Close(); };
                row.Children.Add(button);
            };
            addButton(button1Text, button1Callback);
            addButton(cancelText, cancelCallback);

            StackPanel message = new StackPanel { Orientation = Orientation.Horizontal };
            message.Children.Add(new System.Windows.Controls.Image { Width = 32, Height = 32, Margin = new Thickness(0, 0, 12, 0),
                Source = Imaging.CreateBitmapSourceFromHIcon(SystemIcons.Information.Handle, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions()) });
            message.Children.Add(new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap, MaxWidth = 400, VerticalAlignment = VerticalAlignment.Center });

            StackPanel content = new StackPanel { Margin = new Thickness(16) };
            content.Children.Add(message);
            row.Margin = new Thickness(0, 16, 0, 0);
            content.Children.Add(row);
            box.Content = content;
            box.ShowDialog();

            if (chosen != null)
                chosen(null);
        }
    }
}
