' Keeps a debug switch in a registry value named debug under HKLM and, while the switch is on,
' appends timestamped messages to a log under the common application data folder. Setting
' debugFlagRegkeyPath opens the key and loads the switch, so it must be set before isDebug can
' reflect the stored value.
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows

Public Class debugLog
   Private Shared debugFlagRegkey As RegistryKey
   Private Shared logFile As StreamWriter
   Public Shared appDataFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" &
      Forms.Application.CompanyName & "\" & Forms.Application.ProductName
   Public Shared WriteOnly Property debugFlagRegkeyPath As String
      Set(value As String)
         Try
            ' Write access is tried first so that isDebug changes can be saved. If that throws,
            ' the key is opened read-only, and later saves in the isDebug setter fail silently.
            debugFlagRegkey = Registry.LocalMachine.OpenSubKey(value, True)
         Catch ex1 As Exception
            Try
               debugFlagRegkey = Registry.LocalMachine.OpenSubKey(value, False)
            Catch ex2 As Exception
               ' do nothing
            End Try
         End Try
         If debugFlagRegkey IsNot Nothing Then
            _isDebug = CBool(debugFlagRegkey.GetValue("debug", "False"))
         End If
      End Set
   End Property
   Private Shared _isDebug As Boolean = False
   Public Shared Property isDebug As Boolean
      Get
         Return _isDebug
      End Get
      Set(value As Boolean)
         _isDebug = value
         If debugFlagRegkey IsNot Nothing Then
            Try
               debugFlagRegkey.SetValue("debug", _isDebug.ToString)
            Catch ex As Exception
               ' do nothing
            End Try
         End If
      End Set
   End Property

   Public Shared Sub debugMessage(msg As String, Optional popup As Boolean = False)
      If Not _isDebug Then Return
      If popup Then MsgBox(msg, MsgBoxStyle.Exclamation)
      ' The writer is created, used and closed on every call, so the file is not held open between
      ' messages. If the folder or file cannot be created, the message is dropped.
      If logFile Is Nothing Then
         Try
            Dim logDirStr As String = appDataFolder & "\logs"
            If Not Directory.Exists(logDirStr) Then
               Directory.CreateDirectory(logDirStr)
            End If
            logFile = New StreamWriter(logDirStr & "\" & Forms.Application.ProductName & ".log", True)
         Catch ex As Exception
            Return
         End Try
      End If
      logFile.WriteLine(Now() & ": " & msg)
      logFile.Close()
      logFile = Nothing
   End Sub

End Class
