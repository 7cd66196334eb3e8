''' <summary>
''' Collects this run's usage metrics (tracking ids, diagnostic values, error texts) and hands them to
''' the suite's usage report when the run ends.
''' </summary>
Public Class UsageMetrics
    Private reportData As New IXVEVO.SupportFramework.GARRIRAReporting.ApplicationData
    Private trackingCount As Integer = 0

    Private Sub addProperty(ByVal type As String, ByVal index As Integer, ByVal value As String)
        Dim item As New IXVEVO.SupportFramework.GARRIRAReporting._Property
        item.Type = type
        item.Index = index
        item.Value = value
        reportData.addProperty(item)
    End Sub

    ' Tracking ids are numbered in the order they are added.
    Public Sub AddTracking(ByVal trackingId As Integer)
        addProperty("b", trackingCount, trackingId.ToString)
        trackingCount += 1
    End Sub

    Public Sub AddDiagnosticInfo(ByVal index As Integer, ByVal value As Integer)
        addProperty("d", index, value.ToString)
    End Sub

    Public Sub AddErrorInfo(ByVal index As Integer, ByVal value As String)
        addProperty("e", index, value)
    End Sub

    Public Sub SendData(ByVal appName As String)
        addProperty("a", 0, appName)
        addProperty("a", 1, System.Windows.Forms.Application.ProductVersion)
        Dim report As New IXVEVO.SupportFramework.GARRIRAReporting.Reporting
        If report.sendReport(reportData, 0) <> 0 Then
            If isDebug Then debugMessage("Usage report not sent: " + report.getSendError(), False)
        End If
    End Sub
End Class
