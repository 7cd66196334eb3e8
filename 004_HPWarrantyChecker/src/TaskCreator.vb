''' <summary>
''' Registers and removes this program's tasks in the Windows task scheduler (its scripting object,
''' late bound). A task runs this executable once, after a delay or at a date, and with atLogon also
''' at the first logon after that time.
''' </summary>
Public Class TaskCreator
    Public Shared disableIdleSetting As Boolean = False

    Const TASK_TRIGGER_TIME As Integer = 1
    Const TASK_TRIGGER_LOGON As Integer = 9
    Const TASK_ACTION_EXEC As Integer = 0
    Const TASK_CREATE_OR_UPDATE As Integer = 6
    Const TASK_LOGON_INTERACTIVE_TOKEN As Integer = 3

    Public Shared Function registerTask(ByVal taskName As String, ByVal description As String, ByVal delay As TimeSpan?, ByVal startAt As DateTime?, ByVal atLogon As Boolean) As Boolean
        Try
            Dim startTime As DateTime
            If delay.HasValue Then
                startTime = Now.Add(delay.Value)
            Else
                startTime = startAt.Value
            End If
            Dim service As Object = CreateObject("Schedule.Service")
            service.Connect()
            Dim task As Object = service.NewTask(0)
            task.RegistrationInfo.Description = description
            task.Settings.DisallowStartIfOnBatteries = False
            task.Settings.StopIfGoingOnBatteries = False
            If disableIdleSetting Then
                task.Settings.IdleSettings.StopOnIdleEnd = False
            End If
            task.Triggers.Create(TASK_TRIGGER_TIME).StartBoundary = startTime.ToString("yyyy-MM-ddTHH:mm:ss")
            If atLogon Then
                task.Triggers.Create(TASK_TRIGGER_LOGON).StartBoundary = startTime.ToString("yyyy-MM-ddTHH:mm:ss")
            End If
            task.Actions.Create(TASK_ACTION_EXEC).Path = System.Windows.Forms.Application.ExecutablePath
            service.GetFolder("\").RegisterTaskDefinition(taskName, task, TASK_CREATE_OR_UPDATE, Nothing, Nothing, TASK_LOGON_INTERACTIVE_TOKEN)
            If isDebug Then debugMessage("Task " + taskName + " registered for " + startTime.ToString, False)
            Return True
        Catch ex As Exception
            If isDebug Then debugMessage("Error registering task " + taskName + ": " + ex.Message, False)
        End Try
        Return False
    End Function

    ' A task that is not there is no error.
    Public Shared Sub removeTask(ByVal taskName As String)
        Try
            Dim service As Object = CreateObject("Schedule.Service")
            service.Connect()
            service.GetFolder("\").DeleteTask(taskName, 0)
        Catch ex As Exception
        End Try
    End Sub
End Class
