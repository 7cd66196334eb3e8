''' <summary>
''' Helpers of the network check.
''' </summary>
Public Module CommonUtils

    ''' <summary>
    ''' Writes the network diagnostic data (whether a network is available, each adapter with its
    ''' state and addresses) to %TEMP%\NorlaFen\NorlaFenDiagnostics.log and returns the log's path.
    ''' </summary>
    Public Function LogDiagnosticData() As String
        Dim logPath = Path.Combine(Path.GetTempPath(), "NorlaFen", "NorlaFenDiagnostics.log")
        Dim log As New StringBuilder()
        log.AppendLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " Network available: " & NetworkInterface.GetIsNetworkAvailable())
        For Each adapter In NetworkInterface.GetAllNetworkInterfaces()
            log.AppendLine(adapter.Name & " (" & adapter.Description & "): " & adapter.OperationalStatus.ToString())
            For Each address In adapter.GetIPProperties().UnicastAddresses
                log.AppendLine("    " & address.Address.ToString())
            Next
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(logPath))
        File.WriteAllText(logPath, log.ToString())
        Return logPath
    End Function

End Module
