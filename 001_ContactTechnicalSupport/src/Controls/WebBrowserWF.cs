/*
 * Hosts a Windows Forms web browser in a borderless owned form that floats over a WPF element,
 * keeping it aligned as the window moves or the element resizes. The constructor builds the form
 * and starts navigation. AddToWPFControl must run before Show or OnSizeLocationChanged, because
 * both use the owner window it records. The page signals readiness once, through a single
 * callback: either after enough chat page navigations, or, when noticeIfCaseAssigned is set, when
 * page script calls CaseAssigned.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Forms;
using System.Drawing;
using Forms = System.Windows.Forms;
using Point = System.Windows.Point;

namespace ContactTechnicalSupport.Controls
{
    [System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name = "FullTrust")]
    [ComVisible(true)]
    public class WebBrowserWF
    {
        public delegate void WebBrowserCallback();

        [DllImport("Gdi32.dll")]
        static extern System.IntPtr CreateRoundRectRgn(int nLeftRect, int nTopRect,
        int nRightRect, int nBottomRect, int nWidthEllipse, int nHeightEllipse);

        private Window _owner = null;
        private FrameworkElement _placementTarget = null;
        private Form _form;
        private WebBrowser _wb;
        private WebBrowserCallback _callback;
        /// <summary>
        /// Guards the callback so it fires at most once, from whichever path reaches it first.
        /// </summary>
        private bool _firstTag = true;
        private bool _noticeIfCaseAssigned;
        private int _iStepLoading = 0;

        private bool _bidirectionalLanguage;

        public WebBrowserWF(string url, bool noticeIfCaseAssigned, WebBrowserCallback callBack, bool bidirectionalLanguage)
        {
            _noticeIfCaseAssigned = noticeIfCaseAssigned;

            _callback = callBack;
            _bidirectionalLanguage = bidirectionalLanguage;

            _form = new Form();
            _form.SuspendLayout();
            _wb = new WebBrowser();

            _wb.Dock = DockStyle.Fill;
            _wb.Location = new System.Drawing.Point(3, 3);
            _wb.Margin = new System.Windows.Forms.Padding(5, 5, 5, 5);
            _wb.MinimumSize = new System.Drawing.Size(20, 20);
            _wb.ScrollBarsEnabled = false;
            _wb.WebBrowserShortcutsEnabled = false;
            _wb.AllowWebBrowserDrop = false;
            // Because the class is ComVisible, page script can call public methods such as
            // CaseAssigned through window.external.
            _wb.ObjectForScripting = this;
            _wb.Navigated += new WebBrowserNavigatedEventHandler(_wb_Navigated);

            _form.Dock = DockStyle.Fill;
            _form.Padding = new System.Windows.Forms.Padding(2, 0, 2, 0);
            _form.BackColor = Color.DarkGray;
            _form.MinimumSize = new System.Drawing.Size(275, 435);
            _form.ShowInTaskbar = false;
            _form.FormBorderStyle = FormBorderStyle.None;

            _form.Controls.Add(_wb);

            _form.ResumeLayout(false);
            _form.PerformLayout();

            _wb.Navigate(url);
        }

        private void _wb_Navigated(object sender, WebBrowserNavigatedEventArgs e)
        {
            if (e != null)
            {
                string url = e.Url.AbsolutePath.ToLower();

                if (url.Contains("saytext") 
                    || url.Contains("chatview")
                    || url.Contains("chatuserskim"))
                {
                    // Counts navigations whose path contains one of three chat page fragments; the
                    // third such navigation makes the count exceed 2.
                    _iStepLoading++;
                }
                if (_iStepLoading > 2 && _firstTag)
                {
                    // Inside this block _firstTag is true, so the test reduces to
                    // !_noticeIfCaseAssigned. In notice mode, navigations never fire the callback
                    // and CaseAssigned does instead.
                    if (!(_firstTag && _noticeIfCaseAssigned))
                    {
                        _firstTag = false;
                        _callback();
                    }
                }
            }
        }

        public void CaseAssigned()
        {
            if (_firstTag && _noticeIfCaseAssigned)
            {
                _firstTag = false;
                _callback();
            }
        }

        public void AddToWPFControl(FrameworkElement placementTarget)
        {
            _placementTarget = placementTarget;
            _owner = Window.GetWindow(placementTarget);

            _owner.LocationChanged += (sender, args) => { OnSizeLocationChanged(); };
            _placementTarget.SizeChanged += (sender, args) => { OnSizeLocationChanged(); };
        }

        public void Show()
        {
            // Wraps the WPF window's handle in a NativeWindow so Forms can use it as the owner,
            // which keeps the form above that window. ReleaseHandle afterwards detaches the
            // wrapper without destroying the window.
            Forms.NativeWindow win = new Forms.NativeWindow();
            win.AssignHandle(((HwndSource)PresentationSource.FromVisual(_owner)).Handle);

            // Positions the form before it becomes visible, so it first appears over the target.
            OnSizeLocationChanged();

            _form.Show(win);
            _wb.Visible = true;
            win.ReleaseHandle();
        }

        public void Hide()
        {
            _form.Visible = false;
            _wb.Visible = false;
        }

        public void OnSizeLocationChanged()
        {
            // Converts the target's top-left corner from WPF units to device pixels with the
            // window's DPI transform, and then to screen coordinates, because MoveWindow takes
            // screen pixels.
            HwndSource source = (HwndSource)PresentationSource.FromVisual(_owner);
            System.Windows.Media.Matrix matrix = source.CompositionTarget.TransformToDevice;

            Point pt1 = _placementTarget.TranslatePoint(new Point(0, 0), _owner);
            pt1 = matrix.Transform(pt1);
            Win32.POINT ptTarget = new Win32.POINT(pt1);
            Win32.ClientToScreen(source.Handle, ref ptTarget);

            double width = _placementTarget.ActualWidth;
            double height = _placementTarget.ActualHeight;
            // When the target is not exactly 50 units narrower than the window, the size is taken
            // from the window instead. For example, a 400 by 600 window with the target top at 100
            // (at 100% scaling) gives width 355 and height 600 - 100 - 8 - 45 = 447.
            if (_owner.ActualWidth - 50 != width)
            {
                width = _owner.ActualWidth - 45;
                height = _owner.ActualHeight - pt1.Y - 8 - 45;
            }

            Point pt = new Point(width, height);
            pt = matrix.Transform(pt);
            Win32.POINT ptSize = new Win32.POINT(pt);
            // Clips the form to the computed size with rounded 4-pixel corners.
            _form.Region = Region.FromHrgn(CreateRoundRectRgn(0,0,ptSize.X,ptSize.Y, 4, 4));
            // For right-to-left layouts, the form is placed so that it extends leftward from the
            // target point.
            if (_bidirectionalLanguage)
            {
                Win32.MoveWindow(_form.Handle, ptTarget.X-ptSize.X, ptTarget.Y, ptSize.X, ptSize.Y, true);
            }
            else
            {
                Win32.MoveWindow(_form.Handle, ptTarget.X, ptTarget.Y, ptSize.X, ptSize.Y, true);
            }
        }
    }

    internal static class Win32
    {
        [DllImport("user32.dll")]
        internal static extern bool ClientToScreen(IntPtr hWnd, ref POINT lpPoint);

        [DllImport("user32.dll")]
        internal static extern bool MoveWindow(IntPtr hWnd, int X, int Y, int nWidth, int nHeight, bool bRepaint);

        public struct POINT
        {
            public int X;
            public int Y;

            public POINT(int x, int y)
            {
                this.X = x;
                this.Y = y;
            }

            /// <summary>
            /// Convert.ToInt32 rounds half to even, so 10.5 becomes 10 and 11.5 becomes 12.
            /// </summary>
            public POINT(Point pt)
            {
                this.X = System.Convert.ToInt32(pt.X);
                this.Y = System.Convert.ToInt32(pt.Y);
            }
        }
    }
}
