''' <summary>
''' Raises RegChanged, on a background thread, when the values under one registry key change. The key
''' is compared with its last reading once a second.
''' </summary>
Public Class RegistryMonitor
    Public Event RegChanged As EventHandler
    Private hive As Microsoft.Win32.RegistryHive
    Private subKey As String

    Public Sub New(ByVal hive As Microsoft.Win32.RegistryHive, ByVal subKey As String)
        Me.hive = hive
        Me.subKey = subKey
    End Sub

    Public Sub Start()
        Dim monitorThread As New System.Threading.Thread(AddressOf monitor)
        monitorThread.IsBackground = True
        monitorThread.Start()
    End Sub

    Private Sub monitor()
        Dim lastValues As String = readValues()
        Do
            System.Threading.Thread.Sleep(1000)
            Dim values As String = readValues()
            If values <> lastValues Then
                lastValues = values
                RaiseEvent RegChanged(Me, EventArgs.Empty)
            End If
        Loop
    End Sub

    Private Function readValues() As String
        Dim values As String = ""
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(hive, Microsoft.Win32.RegistryView.Default).OpenSubKey(subKey)
            If Not key Is Nothing Then
                For Each name As String In key.GetValueNames()
                    values &= name & "=" & Convert.ToString(key.GetValue(name)) & vbLf
                Next
            End If
        End Using
        Return values
    End Function
End Class
