using System;
using System.Drawing;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Interop;
using System.Windows.Media.Imaging;

namespace IXVEVO.SupportFramework.UI.Utilities
{
    /// <summary>
    /// A message box with the caller's button captions: OK (button1), Yes (button2), No (button3) and
    /// Cancel as the MessageBoxButton value shows them. The callback of the pressed button runs with
    /// null after the box closes; closing the box otherwise counts as Cancel (as OK for an OK box).
    /// </summary>
    public static class MessageBox
    {
        public static void Show(string text, string caption, MessageBoxButton buttons, MessageBoxImage icon,
                                Action<object> button1Callback, Action<object> button2Callback, Action<object> button3Callback, Action<object> cancelCallback,
                                string button1Text, string button2Text, string button3Text, string cancelText)
        {
            Window box = new Window { Title = caption, SizeToContent = SizeToContent.WidthAndHeight, ResizeMode = ResizeMode.NoResize, WindowStartupLocation = WindowStartupLocation.CenterOwner };
            box.Owner = Application.Current.MainWindow;
            Action<object> chosen = (buttons == MessageBoxButton.OK) ? button1Callback : cancelCallback;

            StackPanel row = new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right };
            Action<string, Action<object>> addButton = (captionText, callback) =>
            {
                Button button = new Button { Content = captionText, MinWidth = 80, Margin = new Thickness(6, 0, 0, 0) };
                button.Click += (s, e) => { chosen = callback; box.Close(); };
                row.Children.Add(button);
            };
            if (buttons == MessageBoxButton.OK || buttons == MessageBoxButton.OKCancel)
                addButton(button1Text, button1Callback);
            if (buttons == MessageBoxButton.YesNo || buttons == MessageBoxButton.YesNoCancel)
            {
                addButton(button2Text, button2Callback);
                addButton(button3Text, button3Callback);
            }
            if (buttons == MessageBoxButton.OKCancel || buttons == MessageBoxButton.YesNoCancel)
                addButton(cancelText, cancelCallback);

            StackPanel message = new StackPanel { Orientation = Orientation.Horizontal };
            Icon image = (icon == MessageBoxImage.Error) ? SystemIcons.Error : (icon == MessageBoxImage.Question) ? SystemIcons.Question
                       : (icon == MessageBoxImage.Warning) ? SystemIcons.Warning : (icon == MessageBoxImage.Information) ? SystemIcons.Information : null;
            if (image != null)
                message.Children.Add(new System.Windows.Controls.Image { Width = 32, Height = 32, Margin = new Thickness(0, 0, 12, 0),
                    Source = Imaging.CreateBitmapSourceFromHIcon(image.Handle, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions()) });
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
