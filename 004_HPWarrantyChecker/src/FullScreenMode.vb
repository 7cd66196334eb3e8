' Decides whether the foreground application is running full screen by comparing its window
' rectangle with the bounds of the monitor that holds it. The user32 imports supply the
' foreground, desktop and shell window handles and the owning process id, and CheckFullScreen
' combines them in one pass.
Imports System.Runtime.InteropServices
Imports System.Windows.Interop

Friend Class FullScreenMode


   <DllImport("user32.dll", SetLastError:=False)>
   Private Shared Function GetForegroundWindow() As IntPtr : End Function

   <DllImport("user32.dll", SetLastError:=False)>
   Private Shared Function GetDesktopWindow() As IntPtr : End Function

   <DllImport("user32.dll", SetLastError:=False)>
   Private Shared Function GetShellWindow() As IntPtr : End Function

   <DllImport("user32.dll", SetLastError:=True)>
   Private Shared Function GetWindowRect(ByVal hwnd As IntPtr, ByRef rc As RECT) As Integer : End Function

   <DllImport("user32.dll", SetLastError:=True)>
   Private Shared Function GetWindowThreadProcessId(ByVal hwnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer : End Function

   Public Shared Function CheckFullScreen() As Boolean
      Dim windowHwnd As IntPtr
      Dim desktopHwnd As IntPtr = GetDesktopWindow()
      Dim shellWindows As IntPtr = GetShellWindow()
      Dim fullscreen As Boolean = False
      ' check if Windows 8.1 (or higher)
      If My.Computer.Info.OSVersion.StartsWith("6.2") Then Return False
      windowHwnd = GetForegroundWindow()
      If Not windowHwnd.Equals(IntPtr.Zero) Then
         Dim pid As Integer
         GetWindowThreadProcessId(windowHwnd, pid)
         Dim proc = Process.GetProcessById(pid)
         If debugLog.isDebug Then debugLog.debugMessage("dt=" & desktopHwnd.ToString & "; sh=" & shellWindows.ToString & "; hwnd=" & windowHwnd.ToString & "; proc=" & proc.ProcessName & vbCrLf)
         ' The desktop, the shell window and any window of a process named explorer are never
         ' treated as full screen.
         If Not (windowHwnd.Equals(desktopHwnd) Or windowHwnd.Equals(shellWindows) Or proc.ProcessName = "explorer") Then
            Dim appBounds As New RECT
            GetWindowRect(windowHwnd, appBounds)
            Dim screenBounds = System.Windows.Forms.Screen.FromHandle(windowHwnd).Bounds
            ' Only the size is compared, not the position. A 1920x1080 window on a 1920x1080
            ' screen gives 1080 and 1920 on both sides, so it counts as full screen.
            If (appBounds.Bottom - appBounds.Top = screenBounds.Height) AndAlso (appBounds.Right - appBounds.Left = screenBounds.Width) Then
               If debugLog.isDebug Then debugLog.debugMessage("current app is in full screen mode")
               fullscreen = True
            End If
         End If
      End If

      Return fullscreen
   End Function

End Class
