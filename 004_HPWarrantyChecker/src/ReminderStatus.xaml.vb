''' <summary>
''' The warranty status and reminder window. Its links and buttons call the application's actions,
''' and the way it was closed is left in userClosing and userChoice for Application_Exit.
''' </summary>
Partial Public Class ReminderStatus
    Inherits System.Windows.Window

    Enum reminderUserAction
        RemindMeLater
        NoThanks
        LaunchAndContinue
        AltF4
        CrossButton
    End Enum

    Public userClosing As Boolean = False
    Public userChoice As reminderUserAction
    Dim app As HPWarrantyChecker.Application

    Public Sub New(ByVal currentApp As HPWarrantyChecker.Application)
        InitializeComponent()
        app = currentApp
    End Sub

    Private Sub closeWithChoice(ByVal choice As reminderUserAction)
        Me.userClosing = True
        Me.userChoice = choice
        Me.Close()
    End Sub

    ' A close that none of the window's own actions started is Alt+F4.
    Private Sub ReminderStatus_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If Not Me.userClosing Then
            Me.userClosing = True
            Me.userChoice = reminderUserAction.AltF4
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOK.Click
        app.handleOKButton()
    End Sub

    Private Sub txtRemindLater_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles txtRemindLater.MouseLeftButtonUp
        closeWithChoice(reminderUserAction.RemindMeLater)
    End Sub

    Private Sub txtNoThanks_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles txtNoThanks.MouseLeftButtonUp
        closeWithChoice(reminderUserAction.NoThanks)
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExit.Click
        closeWithChoice(reminderUserAction.CrossButton)
    End Sub

    Private Sub txtClose_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles txtClose.MouseLeftButtonUp
        closeWithChoice(reminderUserAction.CrossButton)
    End Sub

    Private Sub txtCarePackLink_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles txtCarePackLink.MouseLeftButtonUp
        app.launchWarrantyExtensionURL(1)
    End Sub

    Private Sub btnExtend_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnExtend.Click
        app.launchWarrantyExtensionURL(3)
    End Sub

    Private Sub txtLaunchCPActivate_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles txtLaunchCPActivate.MouseLeftButtonUp
        app.launchCPActivationURL()
    End Sub

    Private Sub txtLaunchDORDALIO_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles txtLaunchDORDALIO.MouseLeftButtonUp
        app.launchGetAssist()
    End Sub

    Private Sub txtPrivacyLink_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles txtPrivacyLink.MouseLeftButtonUp
        app.launchPrivacy()
    End Sub

    Private Sub txtUpdate_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles txtUpdate.MouseLeftButtonUp
        app.launchCountrySettings()
    End Sub
End Class
