using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;

namespace ContactTechnicalSupport.CommonHelp
{
    /// <summary>
    /// Keeps a maximized window inside the work area of its monitor (off the taskbar): the window's
    /// answer to WM_GETMINMAXINFO is set to that area.
    /// </summary>
    public static class FullScreenManager
    {
        private const int WM_GETMINMAXINFO = 0x0024;
        private const int MONITOR_DEFAULTTONEAREST = 2;

        [StructLayout(LayoutKind.Sequential)]
        private struct POINT { public int X, Y; }

        [StructLayout(LayoutKind.Sequential)]
        private struct RECT { public int Left, Top, Right, Bottom; }

        [StructLayout(LayoutKind.Sequential)]
        private struct MINMAXINFO { public POINT Reserved, MaxSize, MaxPosition, MinTrackSize, MaxTrackSize; }

        [StructLayout(LayoutKind.Sequential)]
        private class MONITORINFO { public int Size = Marshal.SizeOf(typeof(MONITORINFO)); public RECT Monitor, Work; public int Flags; }

        [DllImport("user32.dll")]
        private static extern IntPtr MonitorFromWindow(IntPtr hwnd, int flags);

        [DllImport("user32.dll")]
        private static extern bool GetMonitorInfo(IntPtr monitor, [In, Out] MONITORINFO info);

        public static void RepairWpfWindowFullScreenBehavior(Window window)
        {
            window.SourceInitialized += (s, e) => HwndSource.FromHwnd(new WindowInteropHelper(window).Handle).AddHook(WindowProc);
        }

        private static IntPtr WindowProc(IntPtr hwnd, int msg, IntPtr wParam, IntPtr lParam, ref bool handled)
        {
            if (msg == WM_GETMINMAXINFO)
            {
                MONITORINFO info = new MONITORINFO();
                GetMonitorInfo(MonitorFromWindow(hwnd, MONITOR_DEFAULTTONEAREST), info);
                MINMAXINFO minMax = (MINMAXINFO)Marshal.PtrToStructure(lParam, typeof(MINMAXINFO));
                minMax.MaxPosition.X = info.Work.Left - info.Monitor.Left;
                minMax.MaxPosition.Y = info.Work.Top - info.Monitor.Top;
                minMax.MaxSize.X = info.Work.Right - info.Work.Left;
                minMax.MaxSize.Y = info.Work.Bottom - info.Work.Top;
                Marshal.StructureToPtr(minMax, lParam, true);
            }
            return IntPtr.Zero;
        }
    }
}
