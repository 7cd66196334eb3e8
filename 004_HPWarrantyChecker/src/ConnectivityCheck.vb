' Answers whether the machine can reach the Internet, and supplies a wait that keeps the UI
' responsive. isInternetConnected honours a registry override and otherwise reads
' IsConnectedToInternet from a COM object that it creates once and reuses. checkInternet probes a
' fixed list of hosts over HTTP through WinInet and records the outcome in the shared
' checkCompleted and internetConnected flags. yieldedDelay reads appRef, so appRef must be set
' before yieldedDelay is called.
Imports System.ComponentModel
Imports System.Threading
Imports System.Runtime.InteropServices

Public Class ConnectivityCheck

   ' import WinInet for IP connectivity check
   ' https://msdn.microsoft.com/en-us/library/windows/desktop/aa385473(v=vs.85).aspx
   Public Declare Ansi Function InternetOpen Lib "wininet.dll" Alias "InternetOpenA" (ByVal sAgent As String, ByVal lAccessType As Integer, ByVal sProxyName As String, ByVal sProxyBypass As String, ByVal lFlags As Integer) As IntPtr

   Public Declare Auto Function InternetConnect Lib "wininet.dll" (ByVal hInternetSession As IntPtr, ByVal sServerName As String, ByVal nServerPort As Integer, ByVal sUsername As String, ByVal sPassword As String, ByVal lService As Integer, ByVal lFlags As Integer, ByVal lContext As IntPtr) As IntPtr

   Public Declare Auto Function HttpOpenRequest Lib "wininet.dll" (ByVal hConnect As IntPtr, ByVal pwszVerb As String, ByVal pwszObjectName As String, ByVal pwszVersion As String, ByVal pwszReferrer As String, ByVal ppwszAcceptTypes As IntPtr, ByVal dwFlags As Integer, ByVal dwContext As Integer) As IntPtr

   ''' <summary>
   ''' sBuffer receives the queried text in place of the spaces the caller fills it with.
   ''' lBufferLength passes the buffer size in and receives the written length back.
   ''' </summary>
   Public Declare Auto Function HttpQueryInfo Lib "wininet.dll" (ByVal hHttpRequest As IntPtr, ByVal lInfoLevel As Integer, ByVal sBuffer As String, ByRef lBufferLength As Integer, ByRef lIndex As Long) As Integer

   Public Declare Auto Function HttpSendRequest Lib "wininet.dll" (ByVal hHttpRequest As IntPtr, ByVal sHeaders As String, ByVal lHeadersLength As Integer, ByVal sOptional As String, ByVal lOptionalLength As Integer) As IntPtr

   Public Declare Function InternetCloseHandle Lib "wininet.dll" (ByVal hInet As IntPtr) As Integer

   Private Shared internetChecker As New BackgroundWorker
   ''' <summary>
   ''' These fields hold the results of checkInternet. checkCompleted turns True when a probe run
   ''' ends, whatever the outcome, and internetConnected is set only when a host answers with status
   ''' 200.
   ''' </summary>
   Private Shared checkCompleted As Boolean = False
   Private Shared internetConnected As Boolean = False

   ' --------------------------------------------------------
   ' check Internet connectivity
   ' --------------------------------------------------------
   Private Shared networkListManager As Object = Nothing

   ''' <summary>
   ''' A non-empty simInternetCheck value under wcKey skips the real check and is converted with
   ''' CBool, so "True" or "False" can simulate either state. A value that CBool cannot convert
   ''' throws, ends in the catch and gives False.
   ''' </summary>
   Public Shared Function isInternetConnected(Optional wcKey As Microsoft.Win32.RegistryKey = Nothing) As Boolean
      Try
         If (wcKey IsNot Nothing) AndAlso (wcKey.GetValue("simInternetCheck", "") <> "") Then
            Return CBool(wcKey.GetValue("simInternetCheck"))
         End If
         ' The COM object is created on the first call and kept in the shared field, so later
         ' calls reuse it.
         If networkListManager Is Nothing Then
            Dim t = Type.GetTypeFromCLSID(New System.Guid("DCB00C01-570F-4A9B-8D69-199FDBA5723B"))
            networkListManager = Activator.CreateInstance(t)
         End If
         Return networkListManager.IsConnectedToInternet
      Catch ex As Exception
         If debugLog.isDebug Then debugLog.debugMessage("Exception in isInternetConnected(): " & ex.Message)
      End Try
      Return False
   End Function

   ''' <summary>
   ''' Tries each host in turn and stops at the first one that answers 200, closing its three
   ''' handles before it leaves. A failed connect skips the host, and a failed open, send or status
   ''' query jumps to nextHost. If the session cannot be opened, no host is tried and only
   ''' checkCompleted is set.
   ''' </summary>
   Private Shared Sub checkInternet()
      Dim handleSession As IntPtr
      Dim handleConnect As IntPtr
      Dim handleRequest As IntPtr
      Dim sAgent As String
      Dim lIndex As Integer
      Dim lBuffer As Integer
      Dim strSize As String
      Const internetOpenPreconfig As Integer = 0
      Const internetService As Integer = 3
      Const httpServicePort As Integer = 80
      Const INTERNET_FLAG_DONT_CACHE As Integer = &H4000000
      Const INTERNET_FLAG_RELOAD As Integer = &H80000000
      Const HTTP_QUERY_STATUS_CODE As Integer = 19
      ' these sites are pretty reliable
      Dim testURLs() As String = {
      "www.microsoft.com",
      "www.yahoo.com",
      "www.vendor.example"}
      sAgent = "vb wininet"
      handleSession = InternetOpen(sAgent, internetOpenPreconfig, Nothing, Nothing, 0)
      If handleSession.Equals(IntPtr.Zero) Then GoTo exitTests
      For Each testURL As String In testURLs
         handleConnect = InternetConnect(handleSession, testURL, httpServicePort, Nothing, Nothing, internetService, INTERNET_FLAG_DONT_CACHE, 0)
         If handleConnect.Equals(IntPtr.Zero) Then Continue For
         handleRequest = HttpOpenRequest(handleConnect, "GET", Nothing, "HTTP/1.1", Nothing, 0, INTERNET_FLAG_RELOAD, 0)
         If handleRequest.Equals(IntPtr.Zero) Then GoTo nextHost
         If HttpSendRequest(handleRequest, Nothing, 0, Nothing, 0) = 0 Then GoTo nextHost
         ' The status code lands at the start of the 16 spaces, for example "200" followed by the
         ' unwritten spaces. For this reason only the first three characters are compared, and
         ' Trim is used for logging.
         lBuffer = 16
         strSize = Space(16)
         If HttpQueryInfo(handleRequest, HTTP_QUERY_STATUS_CODE, strSize, lBuffer, lIndex) = 0 Then GoTo nextHost
         If strSize.Substring(0, 3) = "200" Then
            If debugLog.isDebug Then debugLog.debugMessage("isInternetConnected(): connection to " & testURL & " successful")
            InternetCloseHandle(handleRequest)
            InternetCloseHandle(handleConnect)
            InternetCloseHandle(handleSession)
            checkCompleted = True
            internetConnected = True
            Exit Sub
         End If
         If debugLog.isDebug Then debugLog.debugMessage("isInternetConnected(): " & testURL & " : " & strSize.Trim)
nextHost:
         InternetCloseHandle(handleRequest)
         InternetCloseHandle(handleConnect)
      Next
      InternetCloseHandle(handleSession)
exitTests:
      checkCompleted = True
      Exit Sub
   End Sub
   Public Shared appRef As Application

   ''' <summary>
   ''' Returns False as soon as shutdown or an unloaded status window is seen, and True otherwise.
   ''' The step count is the timeout divided by 10 and rounded: 1000 gives 100 sleeps of 10 ms, and
   ''' 4 gives none, so it returns True at once.
   ''' </summary>
   Public Shared Function yieldedDelay(ByVal milliSecondsTimeout As Integer) As Boolean
      For i As Integer = 1 To milliSecondsTimeout / 10
         Thread.Sleep(10)
         System.Windows.Forms.Application.DoEvents()
         If appRef.windowsEnding Then
            Return False
         End If
         If appRef.statusWindow IsNot Nothing Then
            If Not appRef.statusWindow.IsLoaded Then
               Return False
            End If
         End If
      Next
      Return True
   End Function

End Class
