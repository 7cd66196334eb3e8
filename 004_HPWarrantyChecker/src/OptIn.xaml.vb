Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports HPWarrantyChecker.Application
Imports System.Management

Partial Public Class OptIn
    Inherits System.Windows.Window

    Public userClosing As Boolean = False
    Private baseWidth As Double
    Dim app As HPWarrantyChecker.Application

    Private Sub Move_Main(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            ' DragMove throws if the left button is no longer down, which is ignored.
            Me.DragMove()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        ' In simulated mode OK does nothing: no tracking, and the window stays open.
        If app.isSimulatedUI Then
            Exit Sub
        Else
            If Not app.isSimulatedUI Then
                If optSendData.IsChecked.GetValueOrDefault Then
                    'customer chose to opt in.
                    app.metricsObj.AddTracking(41)

                    'customer chose to always opt in.
                    If chkAlwaysUse.IsChecked.GetValueOrDefault Then app.metricsObj.AddTracking(42)
                Else
                    'customer chose not to opt in
                    app.metricsObj.AddTracking(43)
                End If
                app.metricsObj.AddTracking(47)
            End If
        End If
        ' Set before Close so it is already True while the window closes.
        Me.userClosing = True
        Me.Close()
    End Sub

    Private Sub OptIn_Loaded(ByVal sender As System.Object, _
                             ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The width at load is the baseline the resize logic returns to.
        baseWidth = Me.Width
        For Each objFrameworkElement As FrameworkElement In {grdTitle, grdPrompt, rectOrange, rectGreenHead, rectWhite, _
                rectWhiteHP, rectWhiteBody, PsdLayer, rectShadow, txtSelectOption}
            ' With WindowStyle None there is no title bar, so these elements act as drag handles.
            AddHandler objFrameworkElement.MouseLeftButtonDown, AddressOf Me.Move_Main
        Next
    End Sub

    Private Sub optSendData_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optSendData.Checked
        Try
            chkAlwaysUse.IsEnabled = True
        Catch ex As Exception

        End Try
    End Sub

    Private Sub optDontSendData_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles optDontSendData.Checked
        Try
            chkAlwaysUse.IsEnabled = False
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtUpdateCountryCode_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not app.isSimulatedUI Then
            app.metricsObj.AddTracking(44)
        End If
        Try
            Dim countrySettingsStartInfo As New System.Diagnostics.ProcessStartInfo("control.exe")
            countrySettingsStartInfo.Arguments = ("intl.cpl,,1")
            System.Diagnostics.Process.Start(countrySettingsStartInfo)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub txtPrivacyLink_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not app.isSimulatedUI Then
            app.metricsObj.AddTracking(45)
        End If
        app.launchPrivacy()
    End Sub

    Private Sub txtPDRN_MouseLeftButtonUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        If Not app.isSimulatedUI Then
            app.metricsObj.AddTracking(46)
        End If
        Try
            System.Diagnostics.Process.Start("http://welcome.vendor.example/country/privacy/privacynotice/index.html")
        Catch ex As Exception

        End Try
    End Sub

    Private Sub OptIn_SizeChanged(ByVal sender As System.Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged, txtOptinTitle_black.SizeChanged

        'this gets the screen's DPI settings and will position the window in the correct position despite what the DPI is set to.
        Dim source As System.Windows.PresentationSource = System.Windows.PresentationSource.FromVisual(Me)
        ' PresentationSource is Nothing until the window is connected to a display, so placement
        ' waits for a later size change.
        If source IsNot Nothing Then
            ' Anchors the window's bottom-right corner to the primary screen's working area.
            ' WorkingArea is in device pixels and TransformFromDevice converts to WPF units, e.g.
            ' 1920 px at 144 DPI times 0.667 gives 1280.
            Me.Left = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width * source.CompositionTarget.TransformFromDevice.M11 - Me.ActualWidth
            Me.Top = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height * source.CompositionTarget.TransformFromDevice.M11 - Me.ActualHeight
        End If

        ' Keeps the gap between the window and the title grid between 40 and 60. Otherwise it
        ' restarts from the loaded width and widens in steps of 20, e.g. width 400 with title 370
        ' (gap 30) becomes 420 (gap 50).
        If Me.ActualWidth - grdTitle.ActualWidth <= 40 Or Me.ActualWidth - grdTitle.ActualWidth >= 60 Then
            Me.Width = baseWidth
            Do While Me.ActualWidth > 0 And (Me.ActualWidth - grdTitle.ActualWidth) <= 40
                Me.Width = Me.Width + 20
            Loop
        End If
    End Sub

    Public Sub New(ByVal currentApp As HPWarrantyChecker.Application)
        InitializeComponent()
        app = currentApp
    End Sub

End Class
