Imports System.Windows.Input
Imports NorlaFen.NorlaFen.Models

Namespace Views.UserControls
''' <summary>
''' Interaction logic for GraphicalStatus.xaml
''' </summary>
Partial Public Class GraphicalStatus

    Public Sub New()
		' This call is required by the designer.
		InitializeComponent()
	End Sub

    ''' <summary>
    ''' This event is to open logs in notepad
    ''' </summary>
    ''' <param name="sender">The Sender</param>
    ''' <param name="e">The Event</param>
    Private Sub Image_MouseDown(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' A left click with any modifier key held opens the log; a plain left click does nothing.
        If e.ChangedButton = MouseButton.Left And Keyboard.Modifiers <> ModifierKeys.None Then
            ' Start notepad and open log file
            Dim diagLogPath = CommonUtils.LogDiagnosticData()
            ' Notepad is not awaited; the click handler returns at once.
            System.Diagnostics.Process.Start("notepad.exe", diagLogPath)
        End If
    End Sub

End Class
End Namespace
