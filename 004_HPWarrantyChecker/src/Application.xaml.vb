Imports System
Imports System.Threading
Imports System.Reflection
Imports System.Windows
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows.Media
Imports System.Xml
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports System.Windows.Threading
Imports System.Management
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.VisualBasic.ApplicationServices

Partial Public Class Application
    Inherits System.Windows.Application

#Region "Private Declarations"
    ''' <summary>
    ''' Set by setRegKeyPaths to a LocalMachine path that includes Wow6432Node when
    ''' PROCESSOR_ARCHITECTURE contains "64". Startup and simulateUI also hand it to
    ''' debugLog.debugFlagRegkeyPath right after setRegKeyPaths runs.
    ''' </summary>
    Dim warrantyCheckerRegKeyPath As String
    ''' <summary>
    ''' Base path whose "GARRIRA\Warranty\" subkey is passed to every warrantyInfo constructor here.
    ''' setRegKeyPaths also opens it read-only to look up the "Path" value.
    ''' </summary>
    Dim DORDALIORegKeyPath As String
    ''' <summary>
    ''' Starts as an architecture-dependent default folder and is replaced by the "Path" value under
    ''' DORDALIORegKeyPath when that value exists. runESQuery receives it, and launchGetAssist looks
    ''' for GARRIRA.exe inside it.
    ''' </summary>
    Dim DORDALIOPath As String

    ''' <summary>
    ''' Created by mainLogic, or by simulateUI in simulated mode. Most methods below read its
    ''' region, countryCode, dates and carePackFound, so they can only run after it exists.
    ''' OnCountryLocationChanged checks for Nothing because the registry monitor is started before
    ''' mainLogic builds this object.
    ''' </summary>
    Public warrantyInfoObj As warrantyInfo

    ''' <summary>
    ''' Writable handle to the checker's own key, or Nothing when the key is absent. When it is
    ''' Nothing a normal start skips mainLogic, and install mode creates the key. It holds the
    ''' run-to-run state: terminated, scheduledTask, reminderCount, ESCount, recheckCount,
    ''' lastDialog, lastCampaign, isFinalReminder and resurrectionCode.
    ''' </summary>
    Dim wcKey As RegistryKey = Nothing
    ''' <summary>
    ''' Opened read-only in setRegKeyPaths, and only to read the "Path" override for DORDALIOPath.
    ''' </summary>
    Dim DORDALIORegKey As RegistryKey = Nothing

    ''' <summary>
    ''' Exists only while expireOnOptIn shows the dialog, because that method sets it back to
    ''' Nothing after closing it. simulateUI may also create it.
    ''' </summary>
    Private optInDialog As OptIn
    ''' <summary>
    ''' After mainLogic, Startup checks this field: a loaded window becomes MainWindow and keeps the
    ''' process running, while Nothing or an unloaded window leads to Shutdown. Several paths set it
    ''' to Nothing on purpose so that the run ends.
    ''' </summary>
    Public statusWindow As ReminderStatus
    ''' <summary>
    ''' The window that localizeUI fills with text. Every caller sets it before calling localizeUI;
    ''' when it is Nothing, localizeUI stops after computing the language key.
    ''' </summary>
    Private currentWindow As Window
    ''' <summary>
    ''' Set when the entitlement query or parsing fails, or when expireOnESErrors returns any
    ''' reason. It makes queryAndProcessTimingLogic switch currentUIType to ErrorMessage. No shown
    ''' method clears it, so it stays set for the rest of the process.
    ''' </summary>
    Private showErrorStatus As Boolean = False
    Private dispatcherTimerObj As DispatcherTimer

    ''' <summary>
    ''' Set by SessionEndingEventHandler. mainLogic stops its window work when it sees this flag,
    ''' and Application_Exit then skips rescheduling and termination, so a logoff is never recorded
    ''' as a user choice.
    ''' </summary>
    Public windowsEnding As Boolean = False

    ''' <summary>
    ''' Prefix for task descriptions, debug banners, the contextInfo sent to redirect URLs, and the
    ''' metricsObj.SendData call.
    ''' </summary>
    Dim productName As String = "HPWarrantyChecker"

    'Initialize default timings prior to EMEA only 70 days prior to BOD.  This needs to change for ED+30 change
    Dim daysAfterBODFor1stReminder As Integer = 4 'EMEA=70, NonEMEA=4    
    ''' <summary>
    ''' Thresholds in days since warrantyStartDate, used together with daysAfterBODFor1stReminder.
    ''' In ExpireOnTimingLogic, a value below the first means no screen yet, below this one means
    ''' Day4AfterBOD, and below 34 means Day14AfterBOD.
    ''' </summary>
    Dim daysAfterBODFor2ndReminder As Integer = 14 'EMEA=140, NonEMEA=14
    ''' <summary>
    ''' Lower bound for the Day34AfterBOD status. Only the LA and APJ branches of
    ''' ExpireOnTimingLogic assign that status, between day 34 and 60 days before the end date.
    ''' </summary>
    Const daysAfterBODFor3rdReminder As Integer = 34 'EMEA=INVALID, NonEMEA=34
    ''' <summary>
    ''' In the LA branch of ExpireOnTimingLogic, Day34AfterBOD applies only before this day, and
    ''' after it the run schedules a reminder 30 days before the end date. The value also seeds
    ''' lastReminderStartDayAfterExpiry, and setReminderPeriodsForCurrentCountry assigns it again
    ''' for NA.
    ''' </summary>
    Const lastDaysAfterBODFor3rdReminder As Integer = 150 'Only for US    

    '30 days after warranty expiry is considered to be the max grace period considered for postwarranty stuff.
    'In that space, we have reminders at beginning and at end of the 30 days period, spaced equally
    Public gracePeriodDaysAfterExpiry As Integer = 240 'APJ= 30d, EMEA=0(No PostWarranty), NA=240d
    ''' <summary>
    ''' setReminderPeriodsForCurrentCountry overwrites this field and gracePeriodDaysAfterExpiry per
    ''' region: LA 30/60, NA 150/240, APJ except HK 0/30, and every other region 0/0. In
    ''' ExpireOnTimingLogic, days past the end date below this value give AfterExpiry, days up to
    ''' the grace period give AfterLastReminderDay, and anything later terminates. setNextReminder
    ''' also compares against it to decide the logon flag.
    ''' </summary>
    Public lastReminderStartDayAfterExpiry As Integer = lastDaysAfterBODFor3rdReminder 'APJ=, EMEA=, NA=150d

    ''' <summary>
    ''' Used only when overallWarrantyEndDate is unset (Year 1). mainLogic then treats
    ''' warrantyStartDate + 730 + grace days as the cutoff; for EMEA, with 0 grace days, a machine
    ''' 730 days past its start terminates with code 7.
    ''' </summary>
    Const assumedBaseWarrantyPeriod As Integer = 730

    'Class variables for status window and UI
    Public currentUIType As StatusType

    ''' <summary>
    ''' The numeric values 1 to 6 are reported as the campaignStatus metric while the end date is
    ''' still ahead. For example, Day30BeforeED = 5 gives AddDiagnosticInfo(1, 5) and
    ''' AddTracking(15), so renumbering these members changes the reported metrics.
    ''' </summary>
    Enum InWarrantyStatus
        Day4AfterBOD = 1
        Day14AfterBOD = 2
        Day34AfterBOD = 3
        Day60BeforeED = 4
        Day30BeforeED = 5
        Day15BeforeED = 6
    End Enum
    ''' <summary>
    ''' Set by ExpireOnTimingLogic and read by updateStatusWindow, checkGatingConditions and
    ''' handleRemindMeLater. It keeps its previous value when a branch does not assign it.
    ''' </summary>
    Public currentInWarrantyStatus As InWarrantyStatus

    ''' <summary>
    ''' These values become the keys of the DictionaryEntry items in cboChoices, and handleOKButton
    ''' casts a key back to this enum. The value also sets tracking code 30 + value, so RemindMeIn10
    ''' reports 32. LaunchUpgradeAndSwitchToReminder matches member names that start with "Remind",
    ''' so renaming members changes which entry it selects.
    ''' </summary>
    Enum InWarrantyOptions As Integer
        UpgradeOrExtend = 1
        RemindMeIn10 = 2
        RemindMeCloserToED = 3
        RemindMe30BeforeED = 4
        RemindMeOnED = 5
        NoThanksDontRemindMe = 6
    End Enum

    ''' <summary>
    ''' Once the end date has passed, each value is reported as campaignStatus + 6; AfterGracePeriod
    ''' = 3, for example, gives status 9 and tracking 19. The APJ branches of ExpireOnTimingLogic
    ''' assign Day60BeforeED and Day30BeforeED before the end date, and in that range the
    ''' in-warranty number is reported instead.
    ''' </summary>
    Enum PostWarrantyStatus
        AfterExpiry = 1
        AfterLastReminderDay = 2
        AfterGracePeriod = 3
        Day60BeforeED = 4
        Day30BeforeED = 5
    End Enum
    ''' <summary>
    ''' Set only in the APJ and post-expiry branches of ExpireOnTimingLogic; otherwise it keeps its
    ''' earlier value.
    ''' </summary>
    Public currentPostWarrantyStatus As PostWarrantyStatus

    ''' <summary>
    ''' Changed only by setFinalReminder, which also writes it to wcKey. When set,
    ''' launchWarrantyExtensionURL and launchCPActivationURL add "F" after the reminder count in
    ''' contextInfo.
    ''' </summary>
    Private isFinalReminder As Boolean = False
    ''' <summary>
    ''' Set only by simulateUI. When it is set, Startup and Exit return at once, updateStatusWindow
    ''' skips registry writes and the reminder counter, and handleOKButton skips metrics.
    ''' </summary>
    Public isSimulatedUI As Boolean = False

    ''' <summary>
    ''' Filled from the embedded resource the first time localizeUI runs with a current window.
    ''' Until then DocumentElement is Nothing, so every getLocalizedEntry call lands in its Catch
    ''' and returns "".
    ''' </summary>
    Dim LocalizationXmlDoc As New XmlDocument
    ''' <summary>
    ''' Name of the child element under the XML root that holds one locale's strings, built by
    ''' getLangCountryCodeForTranslationXML. localizeUI may replace it with "en-GB" or "en-US" when
    ''' no element matches, and getLocalizedEntry then uses the fallback too.
    ''' </summary>
    Public langCountryForTranslationXml As String

    ''' <summary>
    ''' updateStatusWindow sets this when it shows a new window, or a refreshed one after opt-in,
    ''' with care-pack content. Application_Exit increments reminderCount on a user close only when
    ''' this flag is set.
    ''' </summary>
    Dim reminderTobeIncremented As Boolean = False

    ''' <summary>
    ''' Appended to the care-pack link for EMEA in launchWarrantyExtensionURL. Its value is chosen
    ''' in updateStatusWindow from the in-warranty status and reminderCount, so it reflects the
    ''' screen that was last built.
    ''' </summary>
    Dim emeaVoucherCode As String = "dordalio1"

    ''' <summary>
    ''' Assigned only by updateCountryCodeInUI, which reruns ExpireOnTimingLogic after a location
    ''' change. Application_Exit passes a non-empty value to terminateWarrantyChecker when the user
    ''' closes the window.
    ''' </summary>
    Dim finalTerminationReason As String = ""
    ''' <summary>
    ''' Set by terminateWarrantyChecker from the reason text. postMetrics sends it, together with
    ''' reminderCount and ESCount, only when it is not 0.
    ''' </summary>
    Dim terminationCode As Integer = 0 'initialized to 0, not terminated. 1..20 are the various reasons
    ''' <summary>
    ''' Read from wcKey before mainLogic on a normal start. postMetrics maps it to a numeric reason,
    ''' and the URL builders append it to contextInfo.
    ''' </summary>
    Dim resurrectionCode As String = ""
    ''' <summary>
    ''' Created only in Application_Startup. simulateUI never creates it, which is why
    ''' handleOKButton does its metric calls only outside simulated mode.
    ''' </summary>
    Public metricsObj As UsageMetrics
#End Region

#Region "Main Function for Simulated UI in VS"
    ''' <summary>
    ''' Prepares windows for design-time preview without the startup flow: paths and a warrantyInfo
    ''' built from productLine are set up only on the first call, while currentWindow is still
    ''' Nothing. Later calls reuse existing windows. windowType 0 selects OptIn and any other value
    ''' selects ReminderStatus. Nothing is shown here; showWindow shows the window and closeUI hides
    ''' it.
    ''' </summary>
    Public Sub simulateUI(ByVal productLine As String, ByVal windowType As Integer)
        ' Setting this first makes Application_Startup and Application_Exit return immediately, so
        ' no tasks, registry writes or metrics happen during a simulation.
        Me.isSimulatedUI = True

        'Unless we define dummy warrantyInfo stuff, we cant show the optin dialog. Dont show optin dialog for now
        If Me.currentWindow Is Nothing Then
            setRegKeyPaths()
            ConnectivityCheck.appRef = Me
            debugLog.debugFlagRegkeyPath = warrantyCheckerRegKeyPath
            If isDebug Then
                debugLog.debugMessage("============Begin " + productName + " v" + System.Windows.Forms.Application.ProductVersion + "============", False)
            End If
            ' Passes True as the last argument and the caller's productLine, whereas mainLogic
            ' passes "" and False. Unlike mainLogic, this path does not call
            ' setReminderPeriodsForCurrentCountry.
            Me.warrantyInfoObj = New warrantyInfo(DORDALIORegKeyPath + "GARRIRA\Warranty\", Me.wcKey, productLine, True)
        End If

        If windowType = 0 Then 'OptIn Dialog
            If Me.optInDialog Is Nothing Then
                Me.optInDialog = New OptIn(Me)
            End If
            Me.currentWindow = Me.optInDialog
        Else
            If Me.statusWindow Is Nothing Then
                Me.statusWindow = New ReminderStatus(Me)
            End If
            Me.currentWindow = statusWindow
        End If
    End Sub

    ''' <summary>
    ''' Hides rather than closes, so the same instance can be shown again by showWindow. It requires
    ''' that simulateUI has already created the chosen window.
    ''' </summary>
    Public Sub closeUI(ByVal windowType As Integer)
        If windowType = 0 Then 'OptIn Dialog
            Me.optInDialog.Hide()
        Else
            Me.statusWindow.Hide()
        End If
    End Sub
#End Region

#Region "Start method"
    ''' <summary>
    ''' The order of steps matters. Paths and wcKey must exist before logging, the single-instance
    ''' check and the terminated check; the backup task is registered before any long-running work;
    ''' and the last block decides whether the process stays alive by looking at statusWindow.
    ''' </summary>
    Private Sub Application_Startup(ByVal sender As System.Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup
        If Me.isSimulatedUI Then
            Exit Sub
        End If
        ' Registered before any blocking wait, so a logoff during the opt-in dialog or the
        ' internet wait still sets windowsEnding. Application_Exit removes the handler again.
        AddHandler SystemEvents.SessionEnding, AddressOf SessionEndingEventHandler

        ' Opens wcKey and sets the three path fields. Everything below that touches the registry
        ' or runs queries depends on this call.
        setRegKeyPaths()
        ConnectivityCheck.appRef = Me
        debugLog.debugFlagRegkeyPath = warrantyCheckerRegKeyPath
        If isDebug Then
            debugLog.debugMessage("============Begin " + productName + " v" + System.Windows.Forms.Application.ProductVersion + "============", False)
        End If
        ' Created before the instance and terminated checks because Shutdown raises the Exit
        ' event, and Application_Exit calls postMetrics even on those early exits.
        metricsObj = New UsageMetrics

        ' GetProcessesByName includes this process, so a count above 1 means another copy is
        ' already running, and this copy quits.
        If preInstanceCheck() Then 'exit if running instance found
            If isDebug Then
                debugLog.debugMessage("Running instance detected, quitting", False)
            End If
            Shutdown()
            Exit Sub
        End If
        Dim installFlag As Boolean = False
        Dim preInstallFlag As Boolean = False

        ' The arguments are matched case-insensitively by substring, so an argument such as
        ' "/PreInstall" sets both installFlag and preInstallFlag because it also contains
        ' "install".
        For Each argItem As String In e.Args
            If argItem.ToLower.Contains("install") Then
                If isDebug Then
                    debugLog.debugMessage("Warranty checker called with install switch", False)
                End If
                installFlag = True
            End If

            If argItem.ToLower.Contains("preinstall") Then
                If isDebug Then
                    debugLog.debugMessage("Warranty checker called with preinstall switch", False)
                End If
                preInstallFlag = True
            End If
        Next

        'Now remove the Warranty Checker scheduled task in case its there
        TaskCreator.removeTask("WarrantyChecker")
        ' The main task was removed just above, so the marker is cleared to match. Each path that
        ' wants another run registers "WarrantyChecker" again and writes a new marker.
        If Not Me.wcKey Is Nothing Then
            Me.wcKey.SetValue("scheduledTask", "")
            ' The flag is stored as the string "True" by terminateWarrantyChecker and converted
            ' with CBool, with "False" as the default. A terminated install quits here, before the
            ' backup task is registered.
            If CBool(Me.wcKey.GetValue("terminated", "False")) Then
                If isDebug Then
                    debugLog.debugMessage("Warranty checker has been terminated. Quitting", False)
                End If
                Shutdown()
                Exit Sub
            End If
        End If

        'Now setup backup task
        Dim result As Boolean
        ' A 30-minute fallback run. It is removed at the end of Startup when no window stays
        ' loaded, and in Application_Exit after a user close; in every other case it stays
        ' registered and starts the checker again.
        result = TaskCreator.registerTask("WarrantyChecker_backup", productName + ": Backup task", New TimeSpan(0, 30, 0), Nothing, False)
        If result Then
            If Not Me.wcKey Is Nothing Then
                Me.wcKey.SetValue("scheduledTask", "BackupTask")
            End If
        End If

        ' Watches the user's Geo location key under CurrentUser; a change calls
        ' OnCountryLocationChanged. The monitor exists only as a local variable started here.
        Dim worldGEORegMonitor As New RegistryMonitor(RegistryHive.CurrentUser, "Control Panel\International\Geo")
        AddHandler worldGEORegMonitor.RegChanged, AddressOf OnCountryLocationChanged
        worldGEORegMonitor.Start()

        ' Install mode only prepares the key and the initial task, and mainLogic does not run. The
        ' next run, started by that task without the switch, goes through mainLogic.
        If installFlag Then
            If isDebug Then
                debugLog.debugMessage("install mode - initializing " + productName, False)
            End If

            ' Becomes False only in preinstall mode, when the country check fails or the product
            ' line is neither 6J nor KV. It then blocks both key creation and task registration.
            Dim isValidPreinstWC As Boolean = True

            'if the hpwc instance is being started in preinstall mode,
            'check whether we are in preinstall activation window - either KVs/6Js only, and only in one of the preinstall countries
            If preInstallFlag Then
                Dim productLine As String = warrantyInfo.GetProductLine()
                If isDebug Then
                    debugLog.debugMessage("product line=" + productLine, False)
                End If

                ' Called without a country code, so the region comes from LangCountry.GetRegion
                ' with an empty string.
                If Not isValidCountryForOffers() Or (productLine <> "6J" And productLine <> "KV") Then
                    If isDebug Then
                        debugLog.debugMessage("Invalid product line or country for pre-install activation", False)
                    End If
                    isValidPreinstWC = False
                End If
            End If

            'Create regkey if required
            If Me.wcKey Is Nothing And isValidPreinstWC Then
                ' A failure here is only logged, which leaves wcKey as Nothing and skips the task
                ' registration below.
                Try
                    If isDebug Then
                        debugLog.debugMessage("creating " + productName + " registry key", False)
                    End If
                    Me.wcKey = Registry.LocalMachine.CreateSubKey(Me.warrantyCheckerRegKeyPath)
                Catch ex As Exception
                    If isDebug Then
                        debugLog.debugMessage("Error creating main registry key at " + Me.warrantyCheckerRegKeyPath + ": " + ex.Message, False)
                    End If
                End Try
            End If

            ' The initial values are written only when the 30-minute task registers successfully.
            ' They reset the counters that mainLogic, expireOnESErrors and updateStatusWindow read
            ' on later runs.
            If (Not Me.wcKey Is Nothing) And isValidPreinstWC Then
                result = TaskCreator.registerTask("WarrantyChecker", productName + ": Initial task", New TimeSpan(0, 30, 0), Nothing, False)
                If result Then
                    'set 'install' registry value to true
                    Me.wcKey.SetValue("install", "True")
                    ' Records the running version next to the install flag; reminderCount,
                    ' lastCampaign, lastDialog and ESCount start as the string "0".
                    Me.wcKey.SetValue("version", System.Windows.Forms.Application.ProductVersion)
                    Me.wcKey.SetValue("scheduledTask", "InitialTask")
                    Me.wcKey.SetValue("reminderCount", "0")
                    Me.wcKey.SetValue("lastCampaign", "0")
                    Me.wcKey.SetValue("lastDialog", "0")
                    Me.wcKey.SetValue("ESCount", "0")
                    Me.wcKey.SetValue("isFinalReminder", Me.isFinalReminder.ToString)
                End If
            End If
        Else
            If Not Me.wcKey Is Nothing Then
                ' Read before mainLogic so that launchWarrantyExtensionURL and postMetrics can use
                ' it later in the same run.
                Me.resurrectionCode = Me.wcKey.GetValue("resurrectionCode", "")
                ' mainLogic runs only when the key exists, so a machine where the install step
                ' never ran does nothing and shuts down.
                mainLogic()
            End If
        End If
        ' With no loaded status window this run has nothing left to do, so the backup task goes
        ' and the application shuts down. A loaded window becomes the main window, so closing it
        ' ends the process (ShutdownMode OnMainWindowClose) and runs Application_Exit.
        If Me.statusWindow Is Nothing OrElse Not Me.statusWindow.IsLoaded Then
            TaskCreator.removeTask("WarrantyChecker_backup")
            Shutdown()
        Else
            MainWindow = Me.statusWindow
        End If
    End Sub
#End Region

#Region "Exit function"
    ''' <summary>
    ''' Runs on every shutdown, including the early Shutdown calls in Startup. Outside simulation it
    ''' always posts metrics, and it applies the status window's user choice only when the session
    ''' is not ending.
    ''' </summary>
    Private Sub Application_Exit(ByVal sender As System.Object, ByVal e As System.Windows.ExitEventArgs) Handles Me.Exit
        'Dont clean up for simulated UI. This is done manually using the stop process on the IDE
        If Me.isSimulatedUI Then
            ' Simulated sessions are ended from the IDE, so there is nothing to apply, post or
            ' unregister.
            Exit Sub
        End If

        ' A logoff sets windowsEnding, and then no choice is applied and the backup task is left
        ' in place.
        If Not Me.windowsEnding Then 'Dont clean up after oneself if you are ending because windows is ending
            If Not statusWindow Is Nothing Then
                ' Only a close made through the window's own actions (userClosing) reschedules,
                ' terminates or counts the reminder. Any other close falls through to posting
                ' metrics.
                If Me.statusWindow.userClosing Then
                    ' userChoice is set by the window's own handlers; handleOKButton sets it to
                    ' NoThanks or LaunchAndContinue.
                    If isDebug Then
                        debugLog.debugMessage("App exit: statusWindow.userChoice= " + Me.statusWindow.userChoice.ToString, False)
                    End If
                    'If you are exiting because user clicked remind later in reminder or said close ed reminder, reschedule the instance
                    Select Case Me.statusWindow.userChoice
                        ' handleRemindMeLater registers the next task according to region and the
                        ' current status.
                        Case ReminderStatus.reminderUserAction.RemindMeLater 'PostWarranty Remind me later
                            handleRemindMeLater()
                        Case ReminderStatus.reminderUserAction.NoThanks 'No thanks
                            terminateWarrantyChecker("User chose no thanks")
                        Case ReminderStatus.reminderUserAction.LaunchAndContinue 'Launch and continue button
                            'Nothing, user will set new task if required
                        Case ReminderStatus.reminderUserAction.AltF4 'User hit the Alt+F4 close button
                            ' hideAllControls leaves btnExit Hidden, and only the StatusOnly and
                            ' ErrorMessage screens make it Visible. So Alt+F4 on an offer screen
                            ' counts as a refusal (tracking 57, termination code 11), while Alt+F4
                            ' on a status-only or error screen changes nothing.
                            If Not Me.statusWindow.btnExit.Visibility = Visibility.Visible Then
                                metricsObj.AddTracking(57)
                                terminateWarrantyChecker("User hit Alt+F4")
                            End If
                        Case ReminderStatus.reminderUserAction.CrossButton 'Close( X) button on title bar
                            'Nothing to do
                    End Select

                    ' finalTerminationReason is set only when a location change reran the timing
                    ' logic. It is applied after the choice, so its reason is the one written last
                    ' to the registry.
                    If Not Me.finalTerminationReason = "" Then
                        If isDebug Then
                            debugLog.debugMessage(Me.finalTerminationReason + ", terminating checker", False)
                        End If
                        terminateWarrantyChecker(Me.finalTerminationReason)
                    End If

                    ' The count grows only when updateStatusWindow marked the displayed screen as
                    ' a counted reminder.
                    If Me.reminderTobeIncremented Then
                        incrementReminder()
                    End If

                    'remove task since user interacted
                    TaskCreator.removeTask("WarrantyChecker_backup")
                End If
            End If
        End If
        ' Runs in all non-simulated cases, including a session ending and the early exits from
        ' Startup.
        Me.postMetrics()
        RemoveHandler SystemEvents.SessionEnding, AddressOf SessionEndingEventHandler
        If isDebug Then
            debugLog.debugMessage("============End session============" + vbCrLf, False)
        End If
    End Sub

    ''' <summary>
    ''' Does not cancel the session end; it only records it so that mainLogic and Application_Exit
    ''' can skip user-choice handling.
    ''' </summary>
    Private Sub SessionEndingEventHandler(ByVal sender As System.Object, ByVal e As Microsoft.Win32.SessionEndingEventArgs)
        If isDebug Then
            debugLog.debugMessage("windows logoff/shutdown" + vbCrLf, False)
        End If
        Me.windowsEnding = True

        If isDebug Then
            debugLog.debugMessage("============End session============" + vbCrLf, False)
        End If
    End Sub
#End Region

#Region "Main Processing Logic"
    ''' <summary>
    ''' The normal run on an installed machine. It loads warranty data, rejects machines with
    ''' unusable data, and then takes one of two routes. An opted-in machine queries entitlement
    ''' directly; otherwise, after the first reminder threshold, it shows the opt-in dialog, waits
    ''' for internet and queries. The resulting reason is then applied: "" keeps any window,
    ''' "postpone" just leaves, and anything else terminates.
    ''' </summary>
    Private Sub mainLogic()
        If isDebug Then
            debugLog.debugMessage("Entered mainLogic", False)
        End If
        'get DORDALIO settings from HPDF WMI
        Me.warrantyInfoObj = New warrantyInfo(DORDALIORegKeyPath + "GARRIRA\Warranty\", Me.wcKey, "", False)
        ' Region-specific grace and last-reminder periods must be in place before the grace check
        ' below and before ExpireOnTimingLogic.
        setReminderPeriodsForCurrentCountry()

        ' The checks run in sequence and each later one overwrites the reason. For example, with
        ' an empty serial number and an unsupported country, the stored reason is "Country: xx"
        ' and the termination code is 5, not 2.
        Dim terminationReason As String = ""
        If Me.warrantyInfoObj.carePackFound Then
            terminationReason = "Care pack detected"
        End If
        If Me.warrantyInfoObj.serialNumber = "" Then
            terminationReason = "invalid serial#"
        End If
        If Me.warrantyInfoObj.productNumber = "" Then
            terminationReason = "invalid product#"
        End If
        ' Year 1 is the default DateTime, which means the start date was never filled in.
        If Me.warrantyInfoObj.warrantyStartDate.Year = 1 Then
            terminationReason = "invalid WSD/BOD"
        End If
        If Not isValidCountryForOffers(Me.warrantyInfoObj.countryCode) Then
            terminationReason = "Country: " + Me.warrantyInfoObj.countryCode
        End If

        If Not terminationReason = "" Then
            If isDebug Then
                debugLog.debugMessage(terminationReason + ", terminating checker", False)
            End If
            terminateWarrantyChecker(terminationReason)
            Exit Sub
        End If

        ' An exception anywhere in the block below is logged, and control moves on to the reason
        ' handling at the end with whatever reason was assigned last.
        Try
            If terminationReason = "" Then
                ' An opted-in machine never sees the opt-in dialog or the wait screen. It queries
                ' with followingOptin False, so a window appears only when the timing and gating
                ' rules ask for one.
                If Me.warrantyInfoObj.optedIn Then
                    If isDebug Then
                        debugLog.debugMessage("Already opted in", False)
                    End If
                    If ConnectivityCheck.isInternetConnected(Nothing) Then
                        If isDebug Then
                            debugLog.debugMessage("internet connected", False)
                        End If
                        terminationReason = queryAndProcessTimingLogic(False)
                    Else
                        If isDebug Then
                            debugLog.debugMessage("no internet", False)
                        End If
                        If isDebug Then
                            debugLog.debugMessage("setting checker to trigger after 1 hour", False)
                        End If
                        ' Without internet the run does not terminate; it registers a one-hour
                        ' retry and leaves statusWindow as Nothing, so Startup shuts down.
                        If TaskCreator.registerTask("WarrantyChecker", productName + ": Internet unavailable task", New TimeSpan(1, 0, 0), Nothing, False) Then
                            Me.wcKey.SetValue("scheduledTask", "InternetUnavailableTask")
                        End If
                        Exit Sub
                    End If
                Else
                    'Case 1: Not previously opted in
                    If isDebug Then
                        debugLog.debugMessage("Not opted in so far", False)
                    End If

                    ' In this branch the machine has not opted in. Machines past the grace period
                    ' are terminated before any dialog is shown, so a machine found too late is
                    ' never asked to opt in.
                    Dim pastGracePeriod As Boolean = False
                    'X=diff between current date and BOD/WSD, Y=diff between current date and end date (end date of consolidated warranty if warranty extension was bought while in original warranty, else old ED)

                    Dim daysAfterBOD As Long

                    ' A missing end date means only the base period applies. Example for NA with a
                    ' grace period of 240: an end date 250 days ago gives DateDiff = 250 ≥ 240, so
                    ' pastGracePeriod is set and the reason becomes "US: Past grace period".
                    If Me.warrantyInfoObj.overallWarrantyEndDate.Year = 1 Then 'Region=EMEA, only base warranty pertains
                        If DateDiff(DateInterval.Day, Me.warrantyInfoObj.warrantyStartDate, Now) >= (assumedBaseWarrantyPeriod + Me.gracePeriodDaysAfterExpiry) Then
                            If isDebug Then
                                debugLog.debugMessage(assumedBaseWarrantyPeriod.ToString + "days from BOD + grace period of " + Me.gracePeriodDaysAfterExpiry.ToString + "days", False)
                            End If
                            pastGracePeriod = True
                        End If
                    Else 'Region NA/APJ/LA
                        If DateDiff(DateInterval.Day, Me.warrantyInfoObj.overallWarrantyEndDate, Now) >= Me.gracePeriodDaysAfterExpiry Then
                            If isDebug Then
                                debugLog.debugMessage("Past expiry + grace period of " + Me.gracePeriodDaysAfterExpiry.ToString + "days", False)
                            End If
                            pastGracePeriod = True
                        End If
                    End If

                    If pastGracePeriod Then
                        ' The two reason formats match the Case strings for codes 6 and 7 in
                        ' terminateWarrantyChecker.
                        If Me.warrantyInfoObj.overallWarrantyEndDate.Year > 1 Then 'NA/APJ/LA - past grace period
                            terminationReason = Me.warrantyInfoObj.countryCode + ": Past grace period"
                        Else 'EMEA - past BOD + grace period
                            terminationReason = Me.warrantyInfoObj.countryCode + ": Past " + assumedBaseWarrantyPeriod.ToString + "days + grace period"
                        End If
                    Else
                        daysAfterBOD = DateDiff(DateInterval.Day, Me.warrantyInfoObj.warrantyStartDate, Now)
                        If isDebug Then
                            debugLog.debugMessage("warrantyInfoObj.warrantyStartDate = " + warrantyInfoObj.warrantyStartDate + "; daysAfterBOD=" + daysAfterBOD.ToString(), False)
                        End If

                        ' The window is created before expireOnOptIn so that method can set it to
                        ' Nothing when it postpones. Below the first threshold the only action is
                        ' an opt-in task at start date + 4 days.
                        If daysAfterBOD >= Me.daysAfterBODFor1stReminder Then
                            'Case 1.a: If logic not terminated, then go to DORDALIO and query for ES errors, prepare status window with the desired buttons and launch that window
                            '70/4 days from BOD(EMEA/NA/APJ) have been crossed
                            statusWindow = New ReminderStatus(Me)

                            'Override the termination reason above if an ES error occurs
                            terminationReason = expireOnOptIn()

                            ' Checked after the modal opt-in dialog returns, because a logoff can
                            ' arrive while it is open. Setting statusWindow to Nothing makes
                            ' Startup shut down.
                            If Me.windowsEnding Then
                                statusWindow = Nothing
                                Exit Sub
                            End If

                            If terminationReason = "" Then
                                Dim dummyWindow As New dummy

                                'Show the wait screen
                                updateStatusWindow(StatusType.WaitLoading)
                                ' The wait screen is shown before the blocking connectivity check
                                ' and query, and DoEvents lets it paint first.
                                statusWindow.Show()
                                System.Windows.Forms.Application.DoEvents()

                                ' This check and waitForInternetAvailability both pass wcKey,
                                ' while the opted-in path above passes Nothing.
                                If ConnectivityCheck.isInternetConnected(Me.wcKey) Then
                                    If isDebug Then
                                        debugLog.debugMessage("internet connected", False)
                                    End If
                                    terminationReason = queryAndProcessTimingLogic(True)
                                ElseIf waitForInternetAvailability() Then
                                    If isDebug Then
                                        debugLog.debugMessage("internet connected", False)
                                    End If
                                    terminationReason = queryAndProcessTimingLogic(True)
                                Else 'No internet
                                    ' If the user closed the waiting window, or the session is
                                    ' ending, the run exits without terminating, so a later run
                                    ' starts over.
                                    If Me.windowsEnding Then
                                        Exit Sub
                                    End If
                                    If Not Me.statusWindow Is Nothing Then
                                        If Not Me.statusWindow.IsLoaded Then
                                            Exit Sub
                                        End If
                                    End If
                                    ' Unlike the opted-in path, a failed wait ends in an error
                                    ' screen and termination code 8 once the tail below applies
                                    ' the reason.
                                    terminationReason = "No internet connectivity for 5 mins"
                                    updateStatusWindow(StatusType.ErrorMessage)
                                    If isDebug Then
                                        debugLog.debugMessage("no internet", False)
                                    End If
                                End If
                                dummyWindow = Nothing
                            End If
                        Else 'Less than 4 days from BOD
                            ' The task is named "OptInTask" because the opt-in dialog is the first
                            ' thing the next run will show.
                            setReminderAfterBOD(Me.daysAfterBODFor1stReminder, "OptInTask")
                            Exit Sub
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            If isDebug Then
                debugLog.debugMessage("Exception in main loop: " + ex.Message, False)
            End If
        End Try

        ' Checked again because the entitlement query can set carePackFound after the earlier
        ' check.
        If terminationReason = "" Then
            If Me.warrantyInfoObj.carePackFound Then
                terminationReason = "Care pack detected"
                terminateWarrantyChecker(terminationReason)
                Exit Sub
            End If
        Else
            ' A window that was created but never shown is dropped, so Startup shuts down instead
            ' of keeping an invisible main window.
            If Not Me.statusWindow Is Nothing Then
                If Not Me.statusWindow.IsLoaded Then
                    Me.statusWindow = Nothing
                End If
            End If
            'If the user chooses to postpone, exit the application
            If terminationReason = "postpone" Then
                ' Whoever returned "postpone" has already registered a retry task, so no registry
                ' state changes here.
                If isDebug Then
                    debugLog.debugMessage("Check has been postponed, exiting", False)
                End If
                Me.statusWindow = Nothing
            Else
                If isDebug Then
                    debugLog.debugMessage(terminationReason + ", terminating checker", False)
                End If
                terminateWarrantyChecker(terminationReason)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Polls connectivity every 500 ms and gives up after 60 minutes, or as soon as yieldedDelay
    ''' reports that the application is terminating. The status window shows the internet-wait
    ''' screen during the loop and the loading screen again afterwards, whatever the result.
    ''' </summary>
    Private Function waitForInternetAvailability() As Boolean
        Dim isInternetAvailable As Boolean = True
        If isDebug Then
            debugLog.debugMessage("In waitForInternetAvailability", False)
        End If
        Dim sw As New Stopwatch
        sw.Start()
        updateStatusWindow(StatusType.WaitInternet)
        While Not ConnectivityCheck.isInternetConnected(Me.wcKey)
            'Give up if delay failed due to app termination
            If Not ConnectivityCheck.yieldedDelay(500) Then
                ' A failed delay means the app is closing, so the loop stops without waiting for
                ' the timeout.
                isInternetAvailable = False
                Exit While
            End If

            ' With 500 ms delays, the 60-minute cap allows about 7,200 checks.
            If sw.Elapsed.TotalMinutes >= 60 Then
                If isDebug Then
                    debugLog.debugMessage("Timed out after " + sw.Elapsed.TotalSeconds.ToString + " seconds", False)
                End If
                isInternetAvailable = False
                Exit While
            End If
        End While
        updateStatusWindow(StatusType.WaitLoading)
        sw.Stop()
        sw = Nothing

        If isDebug Then
            debugLog.debugMessage("Returning flag isInternetAvailable=" + isInternetAvailable.ToString, False)
        End If
        Return isInternetAvailable
    End Function

    ''' <summary>
    ''' Returns "postpone" after registering a retry task: 30 minutes when an GARRIRA process is
    ''' running, 60 minutes when the foreground application is full screen. Returns "" to let the
    ''' window show.
    ''' </summary>
    Private Function checkGatingConditions(Optional ByVal checkForFinalOfferPeriod = False) As String
        'Check whether DORDALIO is running or the user is in full screen mode
        If Process.GetProcessesByName("GARRIRA").Length >= 1 Then 'DORDALIO running
            ' showStatusWin starts as True, so a running GARRIRA process postpones the screen
            ' unless one of the final-offer exceptions below applies.
            Dim showStatusWin As Boolean = True
            ' With checkForFinalOfferPeriod, two last reminders are shown even while GARRIRA runs:
            ' the in-warranty ED-30 screen for EMEA, HK and NA, and the post-warranty
            ' AfterLastReminderDay screen. In that case the full-screen check is skipped too.
            If checkForFinalOfferPeriod Then
                If Me.currentUIType = StatusType.InWarranty Then 'Inwarranty case
                    ' Example: an EMEA machine at Day30BeforeED on an opted-in run gives
                    ' showStatusWin = False, so "" is returned and its last in-warranty screen
                    ' still appears while GARRIRA runs.
                    If IsInwarrantyOnlyCountry() Or Me.warrantyInfoObj.region = "NA" Then
                        If Me.currentInWarrantyStatus = InWarrantyStatus.Day30BeforeED Then
                            showStatusWin = False
                        End If
                    End If
                ElseIf Me.currentUIType = StatusType.PostWarranty Then
                    If Me.currentPostWarrantyStatus = PostWarrantyStatus.AfterLastReminderDay Then
                        showStatusWin = False
                    End If
                End If
            End If
            If showStatusWin Then
                setupDORDALIORunningTask()
            Else
                Return ""
            End If
        ElseIf FullScreenMode.CheckFullScreen() Then
            ' The full-screen check only happens when no GARRIRA process is running; a full-screen
            ' foreground application means a one-hour retry.
            setupUserInFullScreenModeTask()
        Else
            Return ""
        End If
        Return "postpone"
    End Function

    'Shows the opt-in dialog if gating conditions allow it
    Private Function expireOnOptIn() As String
        If isDebug Then
            debugLog.debugMessage("In expireOnOptIn", False)
        End If

        ' Gating comes before the connectivity check, so a machine that is postponed never sees
        ' the dialog and its state stays unchanged.
        Dim terminationReason As String = checkGatingConditions()
        If terminationReason = "" Then
            ' The opt-in dialog needs internet. Without it, the run registers a one-hour retry,
            ' returns "postpone" and sets statusWindow to Nothing, so Startup shuts down.
            If ConnectivityCheck.isInternetConnected(Nothing) Then
                If isDebug Then
                    debugLog.debugMessage("internet connected", False)
                    debugLog.debugMessage("Showing optin dialog now", False)
                End If
                Me.optInDialog = New OptIn(Me)

                ' The fields are filled before localizeUI, and currentWindow is set to the dialog
                ' so that the XML strings go to the dialog's controls.
                Me.optInDialog.txtCountryCode.Text = LangCountry.GetLocalizedCountryName(warrantyInfoObj.countryCode, warrantyInfoObj.languageCode)
                Me.optInDialog.txtProductNumber.Text = warrantyInfoObj.productNumber
                Me.optInDialog.txtSerialNumber.Text = warrantyInfoObj.serialNumber
                ' Records the opt-in dialog as the last one shown; updateStatusWindow writes "10",
                ' "0" or "3" for its own screens.
                Me.wcKey.SetValue("lastDialog", "1")

                'setup current window property
                Me.currentWindow = Me.optInDialog

                localizeUI()
                ' Tracking 1 is recorded before the modal dialog, so it counts dialogs shown,
                ' whatever the user then does.
                metricsObj.AddTracking(1)
                ' ShowDialog blocks until the dialog closes, and the checks below read the state
                ' of its controls after closing.
                Me.optInDialog.ShowDialog()
                ' The userClosing test below runs after the opt-out test. When both hold, "User
                ' closed optIn window" replaces "User opted out".
                If Me.optInDialog.optDontSendData.IsChecked Then
                    terminationReason = "User opted out"
                ElseIf Me.optInDialog.chkAlwaysUse.IsChecked AndAlso Me.optInDialog.userClosing Then
                    Me.warrantyInfoObj.optedIn = True
                End If

                If Not Me.optInDialog.userClosing Then
                    terminationReason = "User closed optIn window"
                    metricsObj.AddTracking(48)
                End If
                ' The dialog is closed and released here, and mainLogic goes on to use the
                ' statusWindow it created earlier.
                Me.optInDialog.Close()
                Me.optInDialog = Nothing
            Else
                If isDebug Then
                    debugLog.debugMessage("no internet", False)
                    debugLog.debugMessage("setting checker to trigger after 1 hour", False)
                End If
                'set task for 1 hour from now...
                Dim result As Boolean
                result = TaskCreator.registerTask("WarrantyChecker", productName + ": Internet unavailable task", New TimeSpan(1, 0, 0), Nothing, False)
                If result Then
                    Me.wcKey.SetValue("scheduledTask", "InternetUnavailableTask")
                End If
                terminationReason = "postpone"
                Me.statusWindow = Nothing
            End If
        End If
        If isDebug Then
            debugLog.debugMessage("returning " + terminationReason + " from expireOnOptIn", False)
        End If

        Return terminationReason
    End Function

    ''' <summary>
    ''' Used in simulated mode. windowType 0 shows the opt-in dialog and any other value the status
    ''' window; both must already exist from simulateUI.
    ''' </summary>
    Public Sub showWindow(ByVal windowType As Integer)
        If windowType = 0 Then
            Me.optInDialog.Show()
        Else
            Me.statusWindow.Show()
        End If
    End Sub

    ''' <summary>
    ''' followingOptin is True when mainLogic calls this right after the opt-in dialog with the wait
    ''' screen visible; the resulting screen is then shown. With False, for an opted-in run, error,
    ''' care-pack and timing-only cases stay hidden, and gating can still postpone the screen.
    ''' Either way the returned reason decides termination in mainLogic, and a care pack found
    ''' during the query forces "Care pack detected".
    ''' </summary>
    Private Function queryAndProcessTimingLogic(ByVal followingOptin As Boolean) As String
        Dim terminationReason As String = ""

        'If ES query failed, then quit the window
        Me.wcKey.SetValue("ESCount", CType(Me.wcKey.GetValue("ESCount", "0"), Integer) + 1)
        ' The counter is raised before the query, so failed queries count too. The first increment
        ' replaces the string "0" written at install with an integer value, and CType reads either
        ' form.
        If Me.warrantyInfoObj.runESQuery(Me.DORDALIOPath) Then
            If isDebug Then
                debugLog.debugMessage("ES query success", False)
            End If
            If Me.warrantyInfoObj.parseEntitlement("") Then
                If isDebug Then
                    debugLog.debugMessage("xml parsed successfully", False)
                End If
                If isDebug Then
                    debugLog.debugMessage("warrantyInfo:" + vbCrLf + Me.warrantyInfoObj.ToString, False)
                End If

                ' "postpone" from a scheduled recheck is also non-empty and sets showErrorStatus,
                ' so a run following opt-in shows the error screen and mainLogic then only
                ' postpones.
                terminationReason = expireOnESErrors()

                If Not terminationReason = "" Then
                    Me.showErrorStatus = True
                End If
            Else
                terminationReason = "BRIVAZA failure"
                Me.showErrorStatus = True
            End If
        Else
            terminationReason = "BRIVAZA failure"
            Me.showErrorStatus = True
        End If

        ' Passed ByRef into ExpireOnTimingLogic, which clears it in branches that schedule a task
        ' or terminate without a screen.
        Dim showStatusNow As Boolean = True

        If terminationReason = "" Then
            terminationReason = ExpireOnTimingLogic(followingOptin, showStatusNow)
        End If

        If isDebug Then
            debugLog.debugMessage("currentUIType=" + currentUIType.ToString + "; currentInWarrantyStatus=" + currentInWarrantyStatus.ToString + "; currentPostWarrantyStatus=" + currentPostWarrantyStatus.ToString(), False)
        End If

        'Do not show status if care pack was detected and it is due to this run - show only at 10d in that case
        If Not followingOptin Then
            ' A care pack found on an opted-in run produces no screen. mainLogic's tail still
            ' terminates with code 1 because the reason is forced at the end.
            If Me.warrantyInfoObj.carePackFound Then
                showStatusNow = False
            End If
        End If

        'Override possibly if ES errors happened
        If showErrorStatus Then
            ' An error overrides whatever screen the timing logic chose. On an opted-in run that
            ' error screen is not shown at all.
            currentUIType = StatusType.ErrorMessage
            If Not followingOptin Then
                showStatusNow = False
            End If
        End If

        If showStatusNow Then
            If Not followingOptin Then
                ' Only opted-in runs are gated here, with the final-offer exceptions allowed. The
                ' gating result replaces terminationReason, so a postponement turns into
                ' "postpone".
                terminationReason = checkGatingConditions(True)
                If Not terminationReason = "" Then
                    showStatusNow = False
                End If
            End If

            If showStatusNow Then
                'currentUIType is set in expireOnES Error for error status or to the other window status enums based on timing. Local variable 'showstatus also set above
                showStatusNow = updateStatusWindow(Me.currentUIType, followingOptin)

                ' updateStatusWindow returns False only when the window was closed and an error
                ' screen is requested, or when no new show was flagged.
                If showStatusNow Then
                    statusWindow.Show()
                    Try
                        'After setting the userUIType, post the metrics

                        Dim campaignID As Integer = 0
                        Dim campaignStatus As Integer = 0
                        ' Example: at day −20, Day30BeforeED gives campaignStatus 5; at day +200,
                        ' AfterLastReminderDay gives 2 + 6 = 8. Statuses before and after the end
                        ' date therefore never share a number.
                        Dim daysFromExpiryDate As Integer = getDaysFromExpiryDate()
                        If daysFromExpiryDate < 0 Then
                            campaignStatus = CInt(Me.currentInWarrantyStatus)
                        Else
                            campaignStatus = CInt(Me.currentPostWarrantyStatus) + 6
                        End If

                        ' campaignID goes into diagnostic slot 0 and becomes tracking code 2 to 6.
                        ' campaignStatus goes into slot 1 and becomes tracking code 11 to 21, so
                        ' an in-warranty screen at Day60BeforeED adds tracking 2 and 14.
                        Select Case currentUIType
                            Case StatusType.InWarranty
                                campaignID = 1
                            Case StatusType.PostWarranty
                                campaignID = 2
                            Case StatusType.StatusOnly
                                If daysFromExpiryDate < 0 Then
                                    campaignID = 3
                                Else
                                    campaignID = 4
                                End If
                            Case StatusType.ErrorMessage
                                campaignID = 5
                        End Select
                        If campaignID > 0 Then
                            metricsObj.AddDiagnosticInfo(0, campaignID)
                            metricsObj.AddTracking(campaignID + 1)
                        End If
                        metricsObj.AddDiagnosticInfo(1, campaignStatus)
                        metricsObj.AddTracking(10 + campaignStatus)
                    Catch ex As Exception
                        If isDebug Then
                            debugLog.debugMessage("Exception in queryAndProcessTimingLogic posting metrics : " + ex.Message, False)
                        End If
                    End Try
                End If
            End If
        End If

        ' This forces the care-pack reason whatever came before, and mainLogic then terminates
        ' with code 1.
        If Me.warrantyInfoObj.carePackFound Then
            terminationReason = "Care pack detected"
        End If

        Return terminationReason
    End Function

    ''' <summary>
    ''' Sorts the machine by daysAfterBOD and by days from the end date. The ElseIf checks run in
    ''' order and the first match wins, so the earliest checks are the thresholds since the start
    ''' date. It sets currentUIType, currentInWarrantyStatus and currentPostWarrantyStatus, may
    ''' register the next task, may clear showStatusNow, and returns a termination reason or "".
    ''' Example for NA at day 200 and 45 days before the end date: no threshold since the start date
    ''' matches and −45 is not &lt; −60 but is &lt; −30, so the result is Day60BeforeED with an
    ''' InWarranty screen.
    ''' </summary>
    Private Function ExpireOnTimingLogic(ByVal followingOptin As Boolean, ByRef showStatusNow As Boolean) As String
        Dim terminationReason As String = ""

        'ES query was successful
        'now do timing logic and update and show status window if required
        Dim daysAfterBOD As Long
        daysAfterBOD = DateDiff(DateInterval.Day, Me.warrantyInfoObj.warrantyStartDate, Now)
        If isDebug Then
            debugLog.debugMessage("daysAfterBOD=" + daysAfterBOD.ToString, False)
        End If
        Dim daysFromExpiryDate As Integer
        ' Negative values mean the end date is still ahead. getDaysFromExpiryDate reports the end
        ' date itself as −1 until its time of day has passed.
        daysFromExpiryDate = getDaysFromExpiryDate()
        If isDebug Then
            debugLog.debugMessage("daysPastEndDate=" + daysFromExpiryDate.ToString, False)
        End If

        'Case 1.b: If you are within 4 days of BOD, then set reminder task and quit(for EMEA/NA/APJ)
        If daysAfterBOD < Me.daysAfterBODFor1stReminder Then 'Default value initialized for 4 days from BOD
            ' Following opt-in, the window still shows; otherwise the run only registers a task at
            ' start date + 4 days and no screen appears.
            If Not followingOptin Then
                showStatusNow = False
                setReminderAfterBOD(Me.daysAfterBODFor1stReminder)
            End If
        Else 'past 4/70 days from BOD -Inwarranty
            ' Every branch from here on starts as an in-warranty screen, and the branches below
            ' may switch it to PostWarranty, StatusOnly or ErrorMessage.
            Me.currentUIType = StatusType.InWarranty

            If daysAfterBOD < Me.daysAfterBODFor2ndReminder Then 'Default value initialized for 14 days from BOD
                'Case 2.a: If you are 4/70 days past BOD and 10 days prior to next reminder date ((D+14)-10=D+4/(D-10)=D+60) and in India, 
                'launch status window with 2 additional buttons and set reminder task and quit
                'On reminder day: Launch warranty check again, repeat link up to case 2.a
                If isDebug Then
                    debugLog.debugMessage("days from BOD is between " + Me.daysAfterBODFor1stReminder.ToString + " and " + Me.daysAfterBODFor2ndReminder.ToString, False)
                End If

                ' Example: day 10 gives Day4AfterBOD, so the choice list offers "remind me in 10
                ' days".
                currentInWarrantyStatus = InWarrantyStatus.Day4AfterBOD 'Default value initialized for 4 days from BOD
            ElseIf daysAfterBOD < daysAfterBODFor3rdReminder Then  'Between 14 and 33 days(HardCoded) from 4/70 days from BOD
                'Case 2.b: If you are between 4/70 days past BOD and 29/30 days prior to next reminder date (D+29(34-5)), launch status window with 2 additional buttons and set reminder task and quit
                'On reminder day: Launch warranty check again, repeat link up to case2.b
                If isDebug Then
                    debugLog.debugMessage("Between " + Me.daysAfterBODFor2ndReminder.ToString + " and " + lastDaysAfterBODFor3rdReminder.ToString, False)
                End If

                currentInWarrantyStatus = InWarrantyStatus.Day14AfterBOD 'Default value initialized for 14 days from BOD
            ElseIf daysFromExpiryDate < -60 Then
                'Case 2.c: before ED-60 days, launch status page with reminder nextweek button and remind me later button
                'On reminder day: Launch warranty check again, repeat link up to case 2.b. 
                'For LA, we have one instance of activation for 34d and the 2nd one handled post ED itself. For EMEA, no further reminder, 5 more days to buy
                If isDebug Then
                    debugLog.debugMessage("Between " + daysAfterBODFor3rdReminder.ToString() + " and " + daysFromExpiryDate.ToString() + " days from ED", False)
                End If

                ' LA keeps Day34AfterBOD until day 150. After that it schedules a reminder 30 days
                ' before the end date and builds a status-only screen, which stays hidden on
                ' opted-in runs.
                If Me.warrantyInfoObj.region = "LA" Then
                    If daysAfterBOD < lastDaysAfterBODFor3rdReminder Then 'hardcoded value
                        If isDebug Then
                            debugLog.debugMessage("Between " + daysAfterBODFor3rdReminder.ToString + " and " + lastDaysAfterBODFor3rdReminder.ToString, False)
                        End If
                        Me.currentInWarrantyStatus = InWarrantyStatus.Day34AfterBOD '(BrazilOnly) - BOD+34
                    Else
                        If isDebug Then
                            debugLog.debugMessage("After " + lastDaysAfterBODFor3rdReminder.ToString + " days after BOD", False)
                        End If
                        setReminderBeforeExpiry(30)
                        If Not followingOptin Then
                            showStatusNow = False
                        End If
                        'For Brazil post expiry, upsell of extended warranty option is not available as its a migration project right now.
                        Me.currentUIType = StatusType.StatusOnly

                    End If
                Else
                    ' APJ gets Day34AfterBOD in this range, while NA, EMEA and every other region
                    ' stay at Day14AfterBOD until 60 days before the end date.
                    If Me.warrantyInfoObj.region.StartsWith("APJ") Then
                        If isDebug Then
                            debugLog.debugMessage("Between " + daysAfterBODFor3rdReminder.ToString + " and " + lastDaysAfterBODFor3rdReminder.ToString, False)
                        End If
                        currentInWarrantyStatus = InWarrantyStatus.Day34AfterBOD 'BOD+34
                    Else
                        If isDebug Then
                            debugLog.debugMessage("Between " + daysAfterBODFor2ndReminder.ToString + " and " + "ED-60", False)
                        End If
                        currentInWarrantyStatus = InWarrantyStatus.Day14AfterBOD 'BOD+14
                    End If
                End If

            ElseIf daysFromExpiryDate < -30 Then 'Between ED-60 and ED-30
                'Case 3.a: on Day60BeforeED
                'Launch status window with one reminder - next week button - CA is we need to add a rebate details link
                'On reminder day: Launch warranty check again, repeat link up to case 3.b
                If isDebug Then
                    debugLog.debugMessage("Between ED-60 and ED-30", False)
                End If
                currentInWarrantyStatus = InWarrantyStatus.Day60BeforeED
                ' LA between 60 and 30 days before the end date only schedules the reminder at end
                ' date − 30, with a status-only screen.
                If Me.warrantyInfoObj.region = "LA" Then '(Brazil)
                    setReminderBeforeExpiry(30)
                    If Not followingOptin Then
                        showStatusNow = False
                    End If
                    'For Brazil post expiry, upsell of extended warranty option is not available as its a migration project right now.
                    Me.currentUIType = StatusType.StatusOnly
                ElseIf Me.warrantyInfoObj.region.StartsWith("APJ") Then
                    ' APJ switches to a post-warranty offer screen before the end date. HK, which
                    ' IsAPJCountryForPostWarranty excludes, terminates with code 20 and a
                    ' status-only screen.
                    Me.currentUIType = StatusType.PostWarranty
                    currentPostWarrantyStatus = PostWarrantyStatus.Day60BeforeED
                    If Not IsAPJCountryForPostWarranty() Then '"No offer within 60d from expiry"
                        terminationReason = Me.warrantyInfoObj.countryCode + ": No offer within 60d from expiry"
                        If Not followingOptin Then
                            showStatusNow = False
                        End If
                        Me.currentUIType = StatusType.StatusOnly
                    End If
                End If
            ElseIf daysFromExpiryDate < -15 Then 'Between ED-30 and ED-15
                'Case 3.b: on Day30BeforeED
                'Launch status window with only remind me later button(CA - reminder with rebate details link) with reminder task set to ED
                'On reminder day: Launch warranty check again, repeat link up to "time until ED"
                If isDebug Then
                    debugLog.debugMessage("Between ED-30 and ED-15", False)
                End If
                currentInWarrantyStatus = InWarrantyStatus.Day30BeforeED
                ' The same APJ rule applies between 30 and 15 days before the end date, with
                ' PostWarrantyStatus.Day30BeforeED.
                If Me.warrantyInfoObj.region.StartsWith("APJ") Then
                    Me.currentUIType = StatusType.PostWarranty
                    currentPostWarrantyStatus = PostWarrantyStatus.Day30BeforeED
                    If Not IsAPJCountryForPostWarranty() Then '"No offer within 60d from expiry"
                        terminationReason = Me.warrantyInfoObj.countryCode + ": No offer within 60d from expiry"
                        If Not followingOptin Then
                            showStatusNow = False
                        End If
                        Me.currentUIType = StatusType.StatusOnly
                    End If
                End If
            ElseIf daysFromExpiryDate < 0 Then 'Between ED-15 and ED
                'Case 3.c: Between ED-15 and ED
                'EMEA/NA: Launch the status window with minimal information and don't create a task or set terminate flag. No query for ES is called and dialog is shown regardless of 4 day rule
                'LA: Handle at DORDALIO level, Terminate this dialog and reminder task.
                If isDebug Then
                    debugLog.debugMessage("Between ED-15 and ED", False)
                End If
                ' APJ reuses PostWarrantyStatus.Day30BeforeED for the last 15 days before the end
                ' date.
                currentInWarrantyStatus = InWarrantyStatus.Day15BeforeED
                If Me.warrantyInfoObj.region.StartsWith("APJ") Then
                    Me.currentUIType = StatusType.PostWarranty
                    currentPostWarrantyStatus = PostWarrantyStatus.Day30BeforeED
                    If Not IsAPJCountryForPostWarranty() Then '"No offer within 60d from expiry"
                        terminationReason = Me.warrantyInfoObj.countryCode + ": No offer within 60d from expiry"
                        If Not followingOptin Then
                            showStatusNow = False
                        End If
                        Me.currentUIType = StatusType.StatusOnly
                    End If
                ElseIf Me.warrantyInfoObj.region = "NA" Then 'Can launch from ED
                    If Not followingOptin Then
                        showStatusNow = False
                        setReminderOnExpiry()
                    End If
                ElseIf IsInwarrantyOnlyCountry() Then 'Terminate - other EMEA countries
                    terminationReason = Me.warrantyInfoObj.countryCode + ": Too close to expiry"
                    If Not followingOptin Then
                        showStatusNow = False
                    End If
                End If
            ElseIf IsInwarrantyOnlyCountry() Then
                'Case 3.d: At ED, rest of EMEA = Reminder for less than 10 days policy, Terminate if EMEA this wc instance
                If isDebug Then
                    debugLog.debugMessage(Me.warrantyInfoObj.countryCode + " - " + Me.gracePeriodDaysAfterExpiry.ToString + " days past expiry date", False)
                End If
                ' EMEA and HK machines past the end date terminate with code 18 and a status-only
                ' screen.
                terminationReason = Me.warrantyInfoObj.countryCode + ": past expiry"
                If Not followingOptin Then
                    showStatusNow = False
                End If
                Me.currentUIType = StatusType.StatusOnly
            Else
                ' From here on only regions with post-warranty offers remain. Example for NA
                ' (150/240): day +100 gives AfterExpiry, day +200 gives AfterLastReminderDay, and
                ' day +241 terminates as past the grace period. For APJ (0/30), day 0 already
                ' gives AfterLastReminderDay, so APJ never reaches AfterExpiry.
                Me.currentUIType = StatusType.PostWarranty
                If daysFromExpiryDate < lastReminderStartDayAfterExpiry Then
                    'Case 4.a: Between ED and ED+(30/150) days (stretch goal), India launch upgrade/rebate status screen
                    'For Brazil, terminate flow, as there is no action to be taken after ED and before ED+5
                    If isDebug Then
                        debugLog.debugMessage("Between ED and ED+" + lastReminderStartDayAfterExpiry.ToString, False)
                    End If
                    currentPostWarrantyStatus = PostWarrantyStatus.AfterExpiry

                ElseIf daysFromExpiryDate <= gracePeriodDaysAfterExpiry Then
                    'Case 4.b: Launch upgrade/rebate status (for US, this is at ED+ (30/150)+10 = ED + 160-180) and then every 20 days after that, till ED+170 (ED+240)
                    'For APJ, on ED+ (30-40), set reminder after 10 days.
                    'For Brazil, terminate flow
                    If isDebug Then
                        debugLog.debugMessage("Between ED+" + lastReminderStartDayAfterExpiry.ToString + " and ED+" + gracePeriodDaysAfterExpiry.ToString, False)
                    End If
                    currentPostWarrantyStatus = PostWarrantyStatus.AfterLastReminderDay

                Else
                    'Case 4.c: Past grace period, terminating instance for any region except unknown US category
                    If isDebug Then
                        debugLog.debugMessage(Me.warrantyInfoObj.countryCode + " - " + Me.gracePeriodDaysAfterExpiry.ToString + " days past expiry date", False)
                    End If
                    terminationReason = Me.warrantyInfoObj.countryCode + ": Past grace period"
                    currentPostWarrantyStatus = PostWarrantyStatus.AfterGracePeriod
                    If Not followingOptin Then
                        showStatusNow = False
                    End If
                    Me.currentUIType = StatusType.StatusOnly
                End If
                ' A US offer screen with an "Unknown" category becomes an error screen and
                ' terminates with code 12.
                If Me.warrantyInfoObj.countryCode = "US" And Me.currentUIType = StatusType.PostWarranty And Me.warrantyInfoObj.category = "Unknown" Then
                    terminationReason = "Unknown category"
                    If Not followingOptin Then
                        showStatusNow = False
                    End If
                    Me.currentUIType = StatusType.ErrorMessage
                End If
            End If
        End If

        If terminationReason = "" Then
            ' A last country check that runs only when no other reason has been set; it leaves a
            ' status-only screen and termination code 5.
            If Not isValidCountryForOffers(Me.warrantyInfoObj.countryCode) Then
                terminationReason = "Country: " + Me.warrantyInfoObj.countryCode
                Me.currentUIType = StatusType.StatusOnly
            End If
        End If

        Return terminationReason
    End Function

    ''' <summary>
    ''' The reminder falls on warrantyStartDate + daysFromBOD, at the current run's time of day.
    ''' Example: a start date at midnight and this run at 14:30 give a task at 14:30 four days after
    ''' the start. Without taskName the description becomes "Reminder4AfterBODTask".
    ''' </summary>
    Private Sub setReminderAfterBOD(ByVal daysFromBOD As Integer, Optional ByVal taskName As String = "")
        Dim reminderDate As DateTime = DateAdd(DateInterval.Day, daysFromBOD, Me.warrantyInfoObj.warrantyStartDate)
        reminderDate = reminderDate.Add(Now.TimeOfDay)
        If isDebug Then
            debugLog.debugMessage("Setting up reminder task " + Me.daysAfterBODFor1stReminder.ToString + " days from WSD to trigger on " + CType(reminderDate, String), False)
        End If
        If taskName = "" Then
            taskName = "Reminder" + daysFromBOD.ToString + "AfterBODTask"
        End If

        If TaskCreator.registerTask("WarrantyChecker", productName + ": " + taskName, Nothing, reminderDate, False) Then
            Me.wcKey.SetValue("scheduledTask", taskName)
        End If
    End Sub

    ''' <summary>
    ''' Registers a run daysFromToday days from now. For a post-warranty screen, the logon flag is
    ''' set when the new date already lies at or past lastReminderStartDayAfterExpiry. Example for
    ''' NA: today at end date + 130, plus 30 days gives +160 ≥ 150, so the flag is set.
    ''' </summary>
    Private Sub setNextReminder(ByVal daysFromToday As Integer)
        If isDebug Then
            debugLog.debugMessage(warrantyInfoObj.countryCode + " - scheduling checker for today+" + daysFromToday.ToString(), False)
        End If
        Dim reminderDate As DateTime = DateAdd(DateInterval.Day, daysFromToday, Now)
        Dim setAtLogonActive As Boolean = False
        If currentUIType = StatusType.PostWarranty Then
            Dim reminderDaysFromED As Integer = Me.getDaysFromExpiryDate(reminderDate)
            If reminderDaysFromED >= lastReminderStartDayAfterExpiry Then
                setAtLogonActive = True
            End If
        End If

        If TaskCreator.registerTask("WarrantyChecker", productName + ": Reminder task", Nothing, reminderDate, setAtLogonActive) Then
            Me.wcKey.SetValue("scheduledTask", "Reminder" + daysFromToday.ToString + "Task")
        End If
    End Sub

    ''' <summary>
    ''' The reminder falls daysBeforeExpiry days before overallWarrantyEndDate, at the current time
    ''' of day. Only the 30-day reminder for EMEA, HK or NA passes True as the last registerTask
    ''' argument.
    ''' </summary>
    Private Sub setReminderBeforeExpiry(ByVal daysBeforeExpiry As Integer)
        If isDebug Then
            debugLog.debugMessage(warrantyInfoObj.countryCode + " - scheduling checker for ED-" + daysBeforeExpiry.ToString(), False)
        End If
        Dim reminderDate As DateTime = DateAdd(DateInterval.Day, -daysBeforeExpiry, Me.warrantyInfoObj.overallWarrantyEndDate)
        reminderDate = reminderDate.Add(Now.TimeOfDay)

        Dim setAtLogonActive As Boolean = False
        If daysBeforeExpiry = 30 Then
            If IsInwarrantyOnlyCountry() Or Me.warrantyInfoObj.region = "NA" Then
                setAtLogonActive = True
            End If
        End If

        If TaskCreator.registerTask("WarrantyChecker", productName + ": Reminder task", Nothing, reminderDate, setAtLogonActive) Then 'Set checker to go before ED
            Me.wcKey.SetValue("scheduledTask", "Reminder" + daysBeforeExpiry.ToString + "BeforeEDTask")
        End If
    End Sub

    ''' <summary>
    ''' Registers a run on the end date itself, at the current time of day. The end date's own time
    ''' component is added as well, so an end date at midnight gives exactly this clock time.
    ''' </summary>
    Private Sub setReminderOnExpiry()
        If isDebug Then
            debugLog.debugMessage(warrantyInfoObj.countryCode + " - scheduling checker for ED", False)
        End If
        If TaskCreator.registerTask("WarrantyChecker", productName + ": 1st Reminder task upon expiry", Nothing, warrantyInfoObj.overallWarrantyEndDate.Add(Now.TimeOfDay), False) Then 'Set checker to go at ED
            Me.wcKey.SetValue("scheduledTask", "ReminderOnExpiryTask")
        End If
    End Sub

    ''' <summary>
    ''' reminderCount is stored as a string, for example "2" becomes "3". updateStatusWindow and the
    ''' URL builders read it back, and EMEA compares it with "0".
    ''' </summary>
    Private Sub incrementReminder()
        Dim reminderCount As Integer = CType(wcKey.GetValue("reminderCount", "0"), Integer)
        reminderCount = reminderCount + 1
        If isDebug Then
            debugLog.debugMessage("Setting reminder count to " + reminderCount.ToString, False)
        End If
        wcKey.SetValue("reminderCount", reminderCount.ToString)
    End Sub

    ''' <summary>
    ''' Adjusts an already built status window and records the decision. The final form hides the
    ''' remind-later link and bar, shows the final-reminder text and sets the top margin to 4. The
    ''' non-final form restores the link and uses a top margin of 14 when no rebate text is visible.
    ''' statusWindow must exist, and the flag is written to wcKey on every call.
    ''' </summary>
    Public Sub setFinalReminder(Optional ByVal isFinal As Boolean = True)
        With statusWindow
            .stpExpiryMsg.Margin = New Thickness(.stpExpiryMsg.Margin.Left, 4, .stpExpiryMsg.Margin.Right, .stpExpiryMsg.Margin.Bottom)
            If isFinal Then
                .txtRemindLater.Visibility = Visibility.Collapsed
                .txtVerticalBar.Visibility = Visibility.Collapsed
                .txtFinalReminder.Text = getLocalizedEntry("txtFinalReminder")
                .txtFinalReminder.Visibility = Visibility.Visible
                Me.isFinalReminder = True
            Else
                .txtRemindLater.Visibility = Visibility.Visible
                .txtVerticalBar.Visibility = Visibility.Visible
                .txtFinalReminder.Visibility = Visibility.Collapsed
                'If rebate is not visibility, move up expiry msg by 10 (14-10=4)
                If .txtRebateText.Visibility = Visibility.Collapsed Then
                    .stpExpiryMsg.Margin = New Thickness(.stpExpiryMsg.Margin.Left, 14, .stpExpiryMsg.Margin.Right, .stpExpiryMsg.Margin.Bottom)
                End If
                Me.isFinalReminder = False
            End If
            wcKey.SetValue("isFinalReminder", Me.isFinalReminder.ToString)
        End With
    End Sub

    ''' <summary>
    ''' NA and APJ except HK always get a 30-day reminder. LA picks a delay from the in-warranty
    ''' status. Other regions register nothing in this method.
    ''' </summary>
    Private Sub handleRemindMeLater()
        If isDebug Then
            debugLog.debugMessage(Me.warrantyInfoObj.countryCode + " - in handleRemindMeLater", False)
        End If
        If Me.warrantyInfoObj.region = "NA" Or IsAPJCountryForPostWarranty() Then
            setNextReminder(30)
        ElseIf Me.warrantyInfoObj.region = "LA" Then
            If Me.currentUIType = StatusType.InWarranty Then
                ' For example, LA at Day4AfterBOD waits 10 days and at Day34AfterBOD waits until
                ' 30 days before the end date; any later status waits for the end date.
                Select Case Me.currentInWarrantyStatus
                    Case InWarrantyStatus.Day4AfterBOD
                        setNextReminder(10)
                    Case InWarrantyStatus.Day14AfterBOD
                        setNextReminder(30)
                    Case InWarrantyStatus.Day34AfterBOD
                        setReminderBeforeExpiry(30)
                    Case Else 'LA - ED
                        setReminderOnExpiry()
                End Select
            Else
                setNextReminder(30)
            End If
        End If
    End Sub
#End Region

#Region "Helper Functions"
    ''' <summary>
    ''' Retried 30 minutes later so the reminder does not appear while GARRIRA is running.
    ''' </summary>
    Private Sub setupDORDALIORunningTask()
        If isDebug Then
            debugLog.debugMessage("GARRIRA is running, setting checker to trigger after 30 mins", False)
        End If
        Dim result As Boolean
        result = TaskCreator.registerTask("WarrantyChecker", productName + ": DORDALIO running check task", New TimeSpan(0, 30, 0), Nothing, False)
        ' As in the other task helpers here, the scheduledTask marker is written only when
        ' registerTask returns True, so a failed registration keeps the previous marker.
        If result Then
            Me.wcKey.SetValue("scheduledTask", "DORDALIORunningTask")
        End If
    End Sub

    ''' <summary>
    ''' A one-hour retry used by checkGatingConditions when the foreground application is full
    ''' screen and no GARRIRA process runs.
    ''' </summary>
    Private Sub setupUserInFullScreenModeTask()
        If isDebug Then
            debugLog.debugMessage("User is in full screen mode on currently active application, setting checker to trigger after 60 mins", False)
        End If
        Dim result As Boolean
        result = TaskCreator.registerTask("WarrantyChecker", productName + ": Fullscreen check task", New TimeSpan(1, 0, 0), Nothing, False)
        If result Then
            Me.wcKey.SetValue("scheduledTask", "FullscreenCheckTask")
        End If
    End Sub

#End Region

#Region "UI-Related Functions"
    ''' <summary>
    ''' Delegates with followingOptin set to True. Screens updated through this overload, such as
    ''' the wait and error screens or the refresh after a location change, therefore count as a new
    ''' show for reminderTobeIncremented.
    ''' </summary>
    Public Function updateStatusWindow(ByVal type As StatusType) As Boolean
        updateStatusWindow(type, True)
    End Function

    ''' <summary>
    ''' Rebuilds the status window for a screen type from a clean state: hideAllControls first, then
    ''' localizeUI, then only the controls the case needs. The screen type can be downgraded to
    ''' StatusOnly along the way (care pack, invalid country, HK or Day15BeforeED cases,
    ''' post-warranty outside the offer regions), and currentUIType ends up as that final type. The
    ''' return value tells the caller whether the window should be shown as new, which also decides
    ''' whether the reminder counts.
    ''' </summary>
    Public Function updateStatusWindow(ByVal type As StatusType, ByVal followingOptin As Boolean) As Boolean
        Me.currentUIType = type
        Dim showWindowsFlag As Boolean = False

        ' A missing window is created and flagged for showing, which is how mainLogic's first wait
        ' screen gets its window.
        If Me.statusWindow Is Nothing Then
            Me.statusWindow = New ReminderStatus(Me)
            showWindowsFlag = True
        ElseIf Not Me.statusWindow.IsLoaded Then
            'If the status window is being reset and window is closed, dont show a new window
            If Not type = StatusType.ErrorMessage Then
                ' A window the user already closed is replaced for normal screens. For error
                ' screens outside simulation the method returns False, so a closed window is never
                ' reopened just to show an error.
                Me.statusWindow = New ReminderStatus(Me)
                showWindowsFlag = True
            ElseIf Not Me.isSimulatedUI Then
                Return False
            End If
        End If

        ' Following opt-in the window is already on screen, and the refreshed content counts as a
        ' show.
        If followingOptin Then
            showWindowsFlag = True
        End If

        'setup current window property

        Me.currentWindow = Me.statusWindow

        ' Each screen starts from the same baseline, so the branches below only need to make
        ' visible what they use.
        hideAllControls()

        'Set the local language XML parameter here as warrantyInfo data is updated
        localizeUI()

        With Me.statusWindow
            .Topmost = True
            .ShowInTaskbar = False

            .txtLaunchDORDALIO.Visibility = Visibility.Visible
            ' Both wait screens show the wait panel. The internet wait also leaves topmost mode
            ' and appears in the taskbar so the user can work during the up to 60-minute wait, and
            ' only that case replaces the text that hideAllControls set.
            If type = StatusType.WaitLoading Or type = StatusType.WaitInternet Then
                If type = StatusType.WaitInternet Then
                    .Topmost = False
                    .ShowInTaskbar = True
                End If
                .grdPrivacyTotalCare.Visibility = Visibility.Visible
                .stpWait.Visibility = Visibility.Visible
                If type = StatusType.WaitInternet Then
                    .txtWait.Text = getLocalizedEntry("txtWaitMsgForInternet")
                End If
            ElseIf type = StatusType.ErrorMessage Then
                .txtLaunchDORDALIO.Visibility = Visibility.Collapsed
                .txtErrorMsg.Visibility = Visibility.Visible
                .btnExit.Visibility = Visibility.Visible
                .grdPrivacyTotalCare.Visibility = Visibility.Visible
                ' lastDialog becomes "10" for error screens, except during simulation or when
                ' wcKey is missing.
                If Not isSimulatedUI Then
                    If Not wcKey Is Nothing Then
                        wcKey.SetValue("lastDialog", "10")
                    End If
                End If
            Else 'InWarranty, Postwarranty, statusOnly
                If isDebug Then
                    debugLog.debugMessage("updating status window with ES info", False)
                End If
                ' The branch for in-warranty, post-warranty and status-only screens always shows
                ' the dates, expiry status and country before deciding on offers.
                .txtStdWarrantyMsg.Visibility = Visibility.Visible
                .txtWSD.Visibility = Visibility.Visible
                .txtWED.Visibility = Visibility.Visible
                .stpExpiryStatus.Visibility = Visibility.Visible
                .stpCountry.Visibility = Visibility.Visible

                .txtWSD.Text = warrantyInfoObj.warrantyStartDate.ToShortDateString
                .txtWED.Text = warrantyInfoObj.warrantyEndDate.ToShortDateString

                .txtExpireDate.Text = warrantyInfoObj.overallWarrantyEndDate.ToShortDateString

                .txtCountryCode.Text = LangCountry.GetLocalizedCountryName(warrantyInfoObj.countryCode, warrantyInfoObj.languageCode)
                .txtCarePackMsg.Text = getLocalizedEntry("txtCarePackMsg")

                ' A care pack shows its dates and forces a status-only screen, so none of the
                ' offer logic below runs.
                If (warrantyInfoObj.carePackFound) Then
                    .txtCarePackMsg.Visibility = Visibility.Visible
                    .txtCSD.Visibility = Visibility.Visible
                    .txtCED.Visibility = Visibility.Visible
                    .txtCSD.Text = warrantyInfoObj.warrantyStartDate.ToShortDateString
                    .txtCED.Text = warrantyInfoObj.overallWarrantyEndDate.ToShortDateString

                    type = StatusType.StatusOnly
                Else

                    ' The care-pack activation link is offered in NA and APJ, including HK,
                    ' whatever the screen type.
                    If warrantyInfoObj.region = "NA" Or warrantyInfoObj.region.StartsWith("APJ") Then
                        .txtLaunchCPActivate.Visibility = Visibility.Visible
                    End If

                    If type = StatusType.InWarranty Then
                        'Check whether current country is valid. We know currently that APJ and NA have goodies. This can be changed in the future
                        If Not isValidCountryForOffers(warrantyInfoObj.countryCode) Then
                            ' An in-warranty screen for a country without offers becomes
                            ' status-only.
                            type = StatusType.StatusOnly
                        Else
                            ' LA gets no choice list; its in-warranty offer uses the layout set
                            ' further below for non-status-only screens.
                            If warrantyInfoObj.region = "LA" Then
                                'No extension info if warranty is extended - Brazil/Chile only (LA). InWarranty case
                            Else
                                If warrantyInfoObj.region = "NA" Or warrantyInfoObj.region.StartsWith("APJ") Then
                                    .txtCarePackLink.Text = getLocalizedEntry("txtUpgradeYour")
                                End If
                                ' Items are DictionaryEntry pairs whose Key is an
                                ' InWarrantyOptions value and whose Value is the localized label.
                                ' DisplayMemberPath "Value" shows the label, and handleOKButton
                                ' reads the Key.
                                .cboChoices.Items.Clear()
                                .cboChoices.DisplayMemberPath = "Value"

                                If currentInWarrantyStatus = InWarrantyStatus.Day15BeforeED Then
                                    'Only for NA and APJ
                                    If warrantyInfoObj.region = "NA" Or IsAPJCountryForPostWarranty() Then
                                        ' In the last 15 days, only NA and APJ except HK get an
                                        ' option; it reminds on the end date and replaces the
                                        ' upgrade option.
                                        .cboChoices.Items.Add(New System.Collections.DictionaryEntry(InWarrantyOptions.RemindMeOnED, getLocalizedEntry("txtRemindAtED")))
                                    End If
                                Else
                                    .cboChoices.Items.Add(New System.Collections.DictionaryEntry(InWarrantyOptions.UpgradeOrExtend, getLocalizedEntry("txtUpgradeMy")))
                                End If

                                'First popup 4 days after BOD (and APJ at 14 days) shows remind me in 10 days
                                If Me.currentInWarrantyStatus = InWarrantyStatus.Day4AfterBOD Or _
                                    (warrantyInfoObj.region.StartsWith("APJ") And Me.currentInWarrantyStatus = InWarrantyStatus.Day14AfterBOD) Then
                                    ' Example for NA at Day4AfterBOD, where the list ends up as
                                    ' UpgradeOrExtend, RemindMeIn10, RemindMeOnED and
                                    ' NoThanksDontRemindMe.
                                    .cboChoices.Items.Add(New System.Collections.DictionaryEntry(InWarrantyOptions.RemindMeIn10, getLocalizedEntry("txtRemind10")))
                                End If

                                ' Only at 60 days before the end date is a reminder 30 days before
                                ' the end date offered.
                                If currentInWarrantyStatus = InWarrantyStatus.Day60BeforeED Then
                                    .cboChoices.Items.Add(New System.Collections.DictionaryEntry(InWarrantyOptions.RemindMe30BeforeED, getLocalizedEntry("txtRemind30BeforeExpiry")))
                                End If

                                ' NA is left out at Day4AfterBOD. Example for EMEA at
                                ' Day4AfterBOD: UpgradeOrExtend, RemindMeIn10, RemindMeCloserToED,
                                ' NoThanksDontRemindMe.
                                If (warrantyInfoObj.region <> "NA" And Me.currentInWarrantyStatus = InWarrantyStatus.Day4AfterBOD) Or _
                                    (Me.currentInWarrantyStatus = InWarrantyStatus.Day14AfterBOD) Or _
                                    (warrantyInfoObj.region.StartsWith("APJ") And Me.currentInWarrantyStatus = InWarrantyStatus.Day34AfterBOD) Then

                                    ' HK gets no "closer to end date" option here.
                                    If warrantyInfoObj.countryCode <> "HK" Then 'if not in HK in inwarranty, add the next reminder time option. else ED-30 is the final reminder date 
                                        .cboChoices.Items.Add(New System.Collections.DictionaryEntry(InWarrantyOptions.RemindMeCloserToED, getLocalizedEntry("txtRemindCloserToED")))
                                    End If
                                End If

                                ' NA gets "remind after the end date" at every status except
                                ' Day34AfterBOD and Day15BeforeED; the Day15 case was added above.
                                If warrantyInfoObj.region = "NA" Then
                                    If Me.currentInWarrantyStatus = InWarrantyStatus.Day4AfterBOD Or _
                                        Me.currentInWarrantyStatus = InWarrantyStatus.Day14AfterBOD Or _
                                        currentInWarrantyStatus = InWarrantyStatus.Day60BeforeED Or _
                                        currentInWarrantyStatus = InWarrantyStatus.Day30BeforeED Then
                                        .cboChoices.Items.Add(New System.Collections.DictionaryEntry(InWarrantyOptions.RemindMeOnED, getLocalizedEntry("txtRemindAfterED")))
                                    End If
                                End If

                                ' Every list built here ends with the option that leads to
                                ' termination code 19.
                                .cboChoices.Items.Add(New System.Collections.DictionaryEntry(InWarrantyOptions.NoThanksDontRemindMe, getLocalizedEntry("txtNoThanksDontRemind")))

                                'The choices drop down is not visible normally
                                Dim showChoices As Boolean = False
                                ' In the last 15 days, regions other than NA and APJ except HK get
                                ' no choices and a status-only screen.
                                If currentInWarrantyStatus = InWarrantyStatus.Day15BeforeED Then 'if ED-15d
                                    If warrantyInfoObj.region = "NA" Or IsAPJCountryForPostWarranty() Then
                                        showChoices = True
                                    Else
                                        type = StatusType.StatusOnly
                                    End If
                                Else ' (< ED-15d or ED). NA - <ED-15d, APJ-<ED-30d, EMEA-Anytime till ED
                                    showChoices = True
                                End If


                                'If last stage of instance(< ED-15d), dont show choices for HK as its post expiry and we can only show the 1 year link
                                If warrantyInfoObj.countryCode = "HK" Then
                                    ' HK at 60 or 30 days before the end date is downgraded to
                                    ' status-only even though its choice list was built.
                                    If currentInWarrantyStatus = InWarrantyStatus.Day30BeforeED Or currentInWarrantyStatus = InWarrantyStatus.Day60BeforeED Then
                                        type = StatusType.StatusOnly
                                    End If
                                End If

                                ' The first item is preselected, so the OK button always has a
                                ' selection to read.
                                If showChoices Then
                                    .cboChoices.SelectedIndex = 0
                                    .grdChoices.Visibility = Visibility.Visible
                                End If

                                'Rebate text display
                                If warrantyInfoObj.region.StartsWith("EMEA") Then
                                    ' EMEA voucher: dordalio3 at ED-60, dordalio4 at ED-30, dordalio2
                                    ' otherwise. On the first reminder (reminderCount "0"), dordalio1
                                    ' and the first rebate text replace these, except at ED-15.
                                    If currentInWarrantyStatus = InWarrantyStatus.Day60BeforeED Then
                                        emeaVoucherCode = "dordalio3"
                                    Else
                                        emeaVoucherCode = "dordalio2"
                                    End If
                                    ' At 30 days before the end date EMEA also shows the second
                                    ' rebate text.
                                    If currentInWarrantyStatus = InWarrantyStatus.Day30BeforeED Then
                                        .txtRebateText.Text = getLocalizedEntry("txtRebateText2")
                                        .txtRebateText.Visibility = Visibility.Visible
                                        emeaVoucherCode = "dordalio4"
                                    End If

                                    If currentInWarrantyStatus <> InWarrantyStatus.Day15BeforeED Then
                                        ' reminderCount is compared as the string "0", so the
                                        ' first EMEA reminder shows the first rebate text and
                                        ' voucher. Example: at Day60BeforeED with count "0",
                                        ' dordalio1 replaces dordalio3; once incrementReminder
                                        ' writes "1", dordalio3 applies.
                                        If wcKey.GetValue("reminderCount", "") = "0" Then
                                            .txtRebateText.Text = getLocalizedEntry("txtRebateText1")
                                            .txtRebateText.Visibility = Visibility.Visible
                                            emeaVoucherCode = "dordalio1"
                                        End If
                                    End If
                                Else
                                    ' US and CA show their rebate text except in the last 15 days.
                                    If warrantyInfoObj.countryCode = "US" Then
                                        If currentInWarrantyStatus <> InWarrantyStatus.Day15BeforeED Then
                                            .txtRebateText.Text = getLocalizedEntry("txtRebate_IW_US")
                                            .txtRebateText.Visibility = Visibility.Visible
                                        End If
                                    ElseIf warrantyInfoObj.countryCode = "CA" Then
                                        If currentInWarrantyStatus <> InWarrantyStatus.Day15BeforeED Then
                                            .txtRebateText.Text = getLocalizedEntry("txtRebate_CA")
                                            .txtRebateText.Visibility = Visibility.Visible
                                        End If
                                    ElseIf warrantyInfoObj.region.StartsWith("APJ") Then 'rest of APJ
                                        If currentInWarrantyStatus <> InWarrantyStatus.Day15BeforeED Then
                                            ' APJ shows its rebate text except in the last 15
                                            ' days. HK is also left out at 60 and 30 days before
                                            ' the end date, because the empty ElseIf branch keeps
                                            ' showRebateText False.
                                            Dim showRebateText As Boolean = False
                                            If IsAPJCountryForPostWarranty() Then 'Currently APJ post expiry
                                                showRebateText = True
                                            ElseIf currentInWarrantyStatus = InWarrantyStatus.Day30BeforeED Or currentInWarrantyStatus = InWarrantyStatus.Day60BeforeED Then
                                            Else
                                                showRebateText = True
                                            End If
                                            If showRebateText Then
                                                .txtRebateText.Text = getLocalizedEntry("txtRebate_APJ")
                                                .txtRebateText.Visibility = Visibility.Visible
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' setFinalReminder runs only for screens that are still offers. Example:
                        ' HK at Day34AfterBOD is final; EMEA at Day30BeforeED is final; NA, LA and
                        ' APJ except HK at Day30BeforeED are not final.
                        If type <> StatusType.StatusOnly Then 'still inwarranty - < ED-15d or ED for NA
                            If warrantyInfoObj.countryCode = "HK" Then
                                If Me.currentInWarrantyStatus = InWarrantyStatus.Day34AfterBOD Then
                                    setFinalReminder(True)
                                Else
                                    setFinalReminder(False)
                                End If
                            Else
                                If currentInWarrantyStatus = InWarrantyStatus.Day30BeforeED Then
                                    If warrantyInfoObj.region = "NA" Or warrantyInfoObj.region = "LA" Or IsAPJCountryForPostWarranty() Then
                                        setFinalReminder(False)
                                    Else 'US last reminder at ED-15, all EMEA and all APJ at ED-30
                                        If isDebug Then
                                            debugLog.debugMessage("Setting final reminder for " + warrantyInfoObj.countryCode, False)
                                        End If
                                        setFinalReminder(True)
                                    End If
                                Else 'ED-60 and ED-15 for NA are cases below
                                    setFinalReminder(False)
                                End If
                            End If
                        End If
                    End If

                    If type = StatusType.PostWarranty Then
                        ' NA, LA and APJ except HK get post-warranty offers. Any other region past
                        ' this point is reduced to status-only.
                        If warrantyInfoObj.region = "NA" Or warrantyInfoObj.region = "LA" Or IsAPJCountryForPostWarranty() Then 'NA PostWarranty - APJ
                            ' Past the grace period only the status remains; the timing logic has
                            ' already terminated this case.
                            If currentPostWarrantyStatus = PostWarrantyStatus.AfterGracePeriod Then 'PostGracePeriod
                                type = StatusType.StatusOnly
                            Else
                                .stpRemindNoThanks.Visibility = Visibility.Visible
                                If warrantyInfoObj.region = "LA" Then
                                    'Brazil extension window doesnt open in CPC for postwarranty - its for 1 year warranty sold now
                                Else
                                    ' Apart from LA, the post-warranty screen uses the extension
                                    ' layout with the one-year link and a 30-day remind-later
                                    ' text.
                                    .grdExtend.Visibility = Visibility.Visible
                                    .txtCarePackMsg.Text = getLocalizedEntry("txtPostWarrantyMsg")
                                    .txtCarePackLink.Text = getLocalizedEntry("txtCarePackOneYearLink")
                                    .txtRemindLater.Text = getLocalizedEntry("txtRemind30")
                                End If
                            End If

                            ' Post-warranty rebate text applies only to CA and APJ; US gets none
                            ' here.
                            If warrantyInfoObj.countryCode = "CA" Then
                                .txtRebateText.Visibility = Visibility.Visible
                                .txtRebateText.Text = getLocalizedEntry("txtRebate_CA")
                            ElseIf warrantyInfoObj.region.StartsWith("APJ") Then
                                .txtRebateText.Text = getLocalizedEntry("txtRebate_APJ")
                                .txtRebateText.Visibility = Visibility.Visible
                            End If

                            ' AfterLastReminderDay is the last post-warranty screen, so it becomes
                            ' the final reminder.
                            If currentPostWarrantyStatus = PostWarrantyStatus.AfterLastReminderDay Then
                                If isDebug Then
                                    debugLog.debugMessage("Setting final reminder for US", False)
                                End If
                                setFinalReminder(True)
                            Else
                                setFinalReminder(False)
                            End If


                        Else
                            'If postwarranty, and not NA, on ED thru ED+30, show the DORDALIO button only and also remove the upgrade/offer link if it exists
                            type = StatusType.StatusOnly
                        End If
                    End If
                End If

                ' A status-only screen shows the exit button, which changes how Alt+F4 is handled
                ' in Application_Exit, and writes "0" to lastDialog.
                If type = StatusType.StatusOnly Then 'No reminder tasks being set - Shows launch DORDALIO button
                    .grdPrivacyTotalCare.Visibility = Visibility.Visible
                    .btnExit.Visibility = Visibility.Visible
                    If Not isSimulatedUI Then
                        If Not wcKey Is Nothing Then
                            wcKey.SetValue("lastDialog", "0")
                        End If
                    End If
                Else
                    ' Offer screens write "3" to lastDialog.
                    If Not isSimulatedUI Then
                        If Not wcKey Is Nothing Then
                            wcKey.SetValue("lastDialog", "3")
                        End If
                    End If

                    If warrantyInfoObj.region = "LA" Then
                        'upgrade text
                        .txtCarePackLink.Foreground = Brushes.Red
                        ' LA shows the upgrade text as plain red text with no underline or hand
                        ' cursor, and replaces the launch link with its own panel and remind-later
                        ' text.
                        .txtCarePackLink.TextDecorations = Nothing
                        .txtCarePackLink.Cursor = Nothing


                        .stpRemindNoThanks.Visibility = Visibility.Visible
                        .txtLaunchDORDALIO.Visibility = Visibility.Collapsed
                        .grdLAStuff.Visibility = Visibility.Visible
                        .txtRemindLater.Text = getLocalizedEntry("txtRemindLater")
                        .rectOrangeLine2.Visibility = Visibility.Visible
                    End If

                    ' An in-warranty screen in the last 15 days outside LA shows no care-pack
                    ' message or link, and it neither counts as a reminder nor sets lastCampaign.
                    If Not (type = StatusType.InWarranty And Me.currentInWarrantyStatus = InWarrantyStatus.Day15BeforeED And warrantyInfoObj.region <> "LA") Then 'Exclude ineligible(ED-15, <NonBrazil), LA- ED-15 cases
                        .txtCarePackMsg.Visibility = Visibility.Visible
                        If Not warrantyInfoObj.carePackFound Then
                            .txtCarePackLink.Visibility = Visibility.Visible
                        End If

                        If Not isSimulatedUI Then
                            ' Only a screen shown as new, or refreshed after opt-in, marks the
                            ' reminder for counting; Application_Exit adds it after a user close.
                            If showWindowsFlag Then
                                reminderTobeIncremented = True
                            End If
                            If Not wcKey Is Nothing Then
                                ' lastCampaign is "1" for in-warranty and "2" for post-warranty;
                                ' status-only and LA-specific cases leave it as it was.
                                If type = StatusType.InWarranty Then
                                    wcKey.SetValue("lastCampaign", "1")
                                ElseIf type = StatusType.PostWarranty Then
                                    wcKey.SetValue("lastCampaign", "2")
                                End If
                            End If
                        End If
                    End If
                End If

                Dim daysPastEndDate As Integer
                daysPastEndDate = getDaysFromExpiryDate()
                If isDebug Then
                    debugLog.debugMessage("daysFromEndDate = " + daysPastEndDate.ToString, False)
                End If

                ' From the end date onward, measured by getDaysFromExpiryDate, the text switches
                ' to the expired message and the date turns red; hideAllControls restores blue on
                ' the next rebuild.
                If daysPastEndDate >= 0 Then
                    If isDebug Then
                        debugLog.debugMessage("Changing expired status to red", False)
                    End If
                    .txtExpireMsg.Text = getLocalizedEntry("txtExpiredMsg")
                    .txtExpireDate.Foreground = New SolidColorBrush(Colors.Red)
                End If
            End If

        End With
        ' Stores the possibly downgraded type, so the metrics, the URL context and later rebuilds
        ' use the screen that is actually shown.
        Me.currentUIType = type

        Return showWindowsFlag
    End Function

    ''' <summary>
    ''' Counts calendar days from overallWarrantyEndDate to fromDate (today by default); positive
    ''' values are after the end date. On the end date itself, a time of day before the end date's
    ''' time gives −1, so the machine still counts as in warranty. Example: an end date at 18:00
    ''' checked at 10:00 that day gives DateDiff = 0 days and −480 minutes, so the result is −1.
    ''' </summary>
    Public Function getDaysFromExpiryDate(Optional ByVal fromDate As DateTime = Nothing) As Integer
        ' The omitted optional argument is the default DateTime, whose year is 1.
        If fromDate.Year = 1 Then 'If date is not passed, use todays date
            fromDate = Now()
        End If

        Dim daysPastEndDate As Integer = CType(DateDiff(DateInterval.Day, Me.warrantyInfoObj.overallWarrantyEndDate, fromDate), Integer)
        'If on ED day, find the minute diff as DateDiff only calculates date not time.
        If daysPastEndDate = 0 Then
            If DateDiff(DateInterval.Minute, Me.warrantyInfoObj.overallWarrantyEndDate, fromDate) < 0 Then
                daysPastEndDate = -1
            End If
        End If
        Return daysPastEndDate
    End Function

    Private Sub hideAllControls()
        With statusWindow
            .txtFinalReminder.Visibility = Visibility.Collapsed
            .txtRebateText.Visibility = Visibility.Collapsed
            ' The top margin of 14 is the baseline that setFinalReminder moves to 4 for final
            ' reminders.
            .stpExpiryMsg.Margin = New Thickness(.stpExpiryMsg.Margin.Left, 14, .stpExpiryMsg.Margin.Right, .stpExpiryMsg.Margin.Bottom)
            .stpWait.Visibility = Visibility.Collapsed
            .txtWait.Text = getLocalizedEntry("txtWaitMsg")

            .txtErrorMsg.Visibility = Visibility.Collapsed

            .txtCarePackLink.Visibility = Visibility.Collapsed
            .txtCarePackLink.Cursor = Cursors.Hand
            .txtCarePackMsg.Visibility = Visibility.Collapsed
            .txtCarePackLink.Text = getLocalizedEntry("txtCarePackLink")
            .txtCarePackLink.Foreground = Brushes.Blue
            .txtCarePackLink.TextDecorations = TextDecorations.Underline

            .txtCSD.Visibility = Visibility.Collapsed
            .txtCED.Visibility = Visibility.Collapsed

            .stpCountry.Visibility = Visibility.Collapsed
            .txtLaunchDORDALIO.Visibility = Visibility.Collapsed
            .txtLaunchCPActivate.Visibility = Visibility.Collapsed

            .stpExpiryStatus.Visibility = Visibility.Collapsed
            .txtExpireMsg.Text = getLocalizedEntry("txtExpireMsg")
            .txtExpireDate.Foreground = New SolidColorBrush(Colors.Blue)

            .txtStdWarrantyMsg.Visibility = Visibility.Collapsed

            .txtWSD.Visibility = Visibility.Collapsed
            .txtWED.Visibility = Visibility.Collapsed


            .grdPrivacyTotalCare.Visibility = Visibility.Collapsed
            ' Hidden rather than Collapsed; Application_Exit treats an exit button that is not
            ' Visible as an offer screen when handling Alt+F4.
            .btnExit.Visibility = Visibility.Hidden

            .grdExtend.Visibility = Visibility.Collapsed

            .grdChoices.Visibility = Visibility.Collapsed
            .stpRemindNoThanks.Visibility = Visibility.Collapsed
            .rectOrangeLine2.Visibility = Visibility.Collapsed
            .txtDiscountText.Visibility = Visibility.Collapsed

            .grdLAStuff.Visibility = Visibility.Collapsed
        End With
    End Sub

    ''' <summary>
    ''' Looks up the element named id under the current locale element. If the document is not
    ''' loaded, the element is missing or anything else throws, the error is logged and "" is
    ''' returned, so callers never need to check for missing text.
    ''' </summary>
    Private Function getLocalizedEntry(ByVal id As String) As String
        Try
            ' Example: with langCountryForTranslationXml "en-US" and id "txtWaitMsg", the path is
            ' "en-US/txtWaitMsg" below the document root.
            Return Me.LocalizationXmlDoc.DocumentElement.SelectSingleNode(Me.langCountryForTranslationXml + "/" + id).InnerText
        Catch ex As Exception
            If isDebug Then
                debugLog.debugMessage("Exception in getLocalizedEntry for id=" + id + ": " + ex.Message, False)
            End If
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Copies the locale's strings onto controls of currentWindow that have the same name, then
    ''' applies window-specific titles, disclaimer, phone visibility and the GB/IE partner link. The
    ''' language key is recomputed on every call from the current country and language, so a
    ''' location change switches languages. Exceptions are logged and end the update where they
    ''' happened.
    ''' </summary>
    Private Sub localizeUI()
        'Localization of all text misc stuff
        langCountryForTranslationXml = CType(getLangCountryCodeForTranslationXML(warrantyInfoObj.countryCode, warrantyInfoObj.languageCode), String)


        ' Before any window exists, only the language key is updated; getLocalizedEntry still
        ' depends on the XML having been loaded earlier.
        If Me.currentWindow Is Nothing Then 'During optin, dont go beyond this line
            Exit Sub
        End If

        'each xml node will have the format txtWhatever_XX, where XX=countrycode. Assign all XX=X entries to the window
        'copy locale strings to statuswindow controls
        Try
            ' The resource is loaded only the first time, so later calls reuse the parsed
            ' document.
            If LocalizationXmlDoc.DocumentElement Is Nothing Then 'Load xml once only
                If isDebug Then
                    debugLog.debugMessage("loading localizations from xml", False)
                End If
                Dim asm As System.Reflection.Assembly
                asm = System.Reflection.Assembly.GetExecutingAssembly
                Dim [nameSpace] As String = asm.GetName.Name.ToString
                ' The resource name is the assembly name followed by ".HPWarrantyCheck_Trans.xml";
                ' renaming either one breaks all localized text.
                LocalizationXmlDoc.Load(asm.GetManifestResourceStream([nameSpace] + ".HPWarrantyCheck_Trans.xml"))
            End If


            'assign all strings to the dialog
            'loop thru each entry, check whether corresponding text member exists in the statuswindow/optin. If so, save value there
            Dim countrySuffix As String = "_" + warrantyInfoObj.countryCode.ToUpper
            ' Locales without their own element fall back to English: en-GB for EMEA and en-US for
            ' the rest. The fallback also becomes the key getLocalizedEntry uses.
            Dim nodes As XmlNode = LocalizationXmlDoc.DocumentElement.SelectSingleNode(langCountryForTranslationXml)

            If nodes Is Nothing Then 'Default to US or UK English 
                If warrantyInfoObj.region.StartsWith("EMEA") Then
                    langCountryForTranslationXml = "en-GB"
                Else
                    langCountryForTranslationXml = "en-US"
                End If
                nodes = LocalizationXmlDoc.DocumentElement.SelectSingleNode(langCountryForTranslationXml)
            End If

            If Not nodes Is Nothing Then
                For Each child As XmlNode In nodes.ChildNodes
                    Dim uiTextElement As Object = Nothing
                    ' Entries whose name ends with the current country suffix override the general
                    ' entry. Example: "txtWaitMsg_US" with suffix "_US" drops its last three
                    ' characters and fills "txtWaitMsg". This assumes two-letter country codes.
                    If child.Name.EndsWith(countrySuffix) Then
                        uiTextElement = currentWindow.FindName(child.Name.Substring(0, child.Name.Length - 3))
                    Else
                        uiTextElement = currentWindow.FindName(child.Name)
                    End If

                    ' The Text property is set through late binding, so only named controls that
                    ' have Text receive the string.
                    If Not uiTextElement Is Nothing Then 'only if control is found on statuswindow
                        uiTextElement.Text = child.InnerText
                    End If
                Next

                ' Decides by the window's type name whether to apply the ReminderStatus titles or
                ' the OptIn titles.
                If Me.currentWindow.GetType.Name.Contains(GetType(ReminderStatus).Name) Then
                    Dim sw As ReminderStatus = Me.statusWindow

                    sw.Title = nodes.SelectSingleNode("txtReminderTitle").InnerText
                    sw.txtReminderTitle_black.Text = sw.Title
                    sw.txtReminderTitle_white.Text = sw.Title

                    'Disclaimer is only for time cases which are version specific(diff for normal versus simulated) alone, hence updated in localizeUI
                    Dim disclaimer As TextBlock = sw.txtDisclaimer
                    Dim disclaimerNode As XmlNode

                    ' The disclaimer is built from two optional entries, and the second one is
                    ' appended to the first.
                    disclaimerNode = nodes.SelectSingleNode("txtDisclaimer1")
                    If Not disclaimerNode Is Nothing Then
                        disclaimer.Text = disclaimerNode.InnerText
                    End If

                    disclaimerNode = nodes.SelectSingleNode("txtDisclaimer2")
                    If Not disclaimerNode Is Nothing Then
                        disclaimer.Text = disclaimer.Text + disclaimerNode.InnerText
                    End If

                    ' Each phone element is visible only when the locale defines a
                    ' country-specific entry for it.
                    If nodes.SelectSingleNode("txtPhoneNumber2" + countrySuffix) Is Nothing Then
                        sw.stpPhoneNumber2.Visibility = Visibility.Collapsed
                    Else
                        sw.stpPhoneNumber2.Visibility = Visibility.Visible
                    End If

                    If nodes.SelectSingleNode("txtPhoneText1" + countrySuffix) Is Nothing Then
                        sw.txtPhoneText1.Visibility = Visibility.Collapsed
                    Else
                        sw.txtPhoneText1.Visibility = Visibility.Visible
                    End If

                    'Only for UK/IE alternate phone upsell carepack case, we launch a URL and do not open alternate CP page
                    If warrantyInfoObj.countryCode = "GB" Or warrantyInfoObj.countryCode = "IE" Then
                        ' For GB and IE the care-pack link text is replaced by the
                        ' partner-purchase entry when the locale has one.
                        Dim purchaseFromPartnerNode As XmlNode = nodes.SelectSingleNode("txtPurchaseFromPartner")
                        If Not purchaseFromPartnerNode Is Nothing Then
                            sw.txtCarePackLink.Text = purchaseFromPartnerNode.InnerText
                        End If
                    End If
                Else
                    With optInDialog
                        ' A colon is appended after the loop above has set the location label.
                        .txtCurrentLocation.Text += ":"
                        .Title = nodes.SelectSingleNode("txtOptinTitle").InnerText
                        .txtOptinTitle_black.Text = .Title
                        .txtOptinTitle_white.Text = .Title
                        ' The EMEA-only text is shown on the opt-in dialog.
                        If warrantyInfoObj.region.StartsWith("EMEA") Then
                            .txtPDRN.Visibility = Visibility.Visible
                        Else
                            .txtPDRN.Visibility = Visibility.Collapsed
                        End If
                    End With
                End If
            End If
        Catch ex As Exception
            If isDebug Then
                debugLog.debugMessage("Exception in localizeUI: " + ex.Message(), False)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Maps a country and language pair to the name of an XML locale element in the form
    ''' "language-country", merging countries that share strings and forcing supported languages.
    ''' Examples: CA with "fr" gives "fr-FR", CL gives "es-MX", BE with "de" gives "de-DE", BE with
    ''' any other language gives "nl-NL", and an unlisted JP gives "en-US".
    ''' </summary>
    Public Shared Function getLangCountryCodeForTranslationXML(ByVal countryCode As String, ByVal languageCode As String)

        Select Case countryCode
            Case "US"
                languageCode = "en"
            Case "CA"
                ' Canada keeps English or French; French text comes from the French locale.
                If languageCode <> "en" And languageCode <> "fr" Then languageCode = "en"
                If languageCode = "fr" Then countryCode = "FR"
            ' Spanish-speaking Latin American countries other than AR share the MX strings.
            Case "AR", "CL", "CO", "EC", "MX", "PE", "VE"
                If languageCode <> "es" Then languageCode = "es"
                If countryCode = "AR" Then
                    'nothing required
                Else
                    countryCode = "MX"
                End If

            Case "BR"
                If languageCode <> "pt" Then languageCode = "pt"

            'EMEA Regions
            Case "AT", "DE"
                countryCode = "DE"
                languageCode = "de"
            Case "BE"
                If languageCode = "fr" Or languageCode = "de" Or languageCode = "nl" Then
                    countryCode = languageCode.ToUpper
                Else
                    languageCode = "nl"
                    countryCode = languageCode.ToUpper
                End If
            Case "DK"
                languageCode = "da"
            Case "ES"
                languageCode = "es"
            Case "FI"
                languageCode = "fi"
            Case "FR"
                languageCode = "fr"
            Case "IT"
                languageCode = "it"
            Case "NL"
                languageCode = "nl"
            Case "PL"
                languageCode = "pl"
            Case "PT"
                languageCode = "pt"
            Case "SE"
                languageCode = "sv"
            Case "TR"
                languageCode = "tr"
            Case "IE", "GB"
                countryCode = "GB"
                languageCode = "en"
            ' Every unlisted country falls back to US English.
            Case Else
                countryCode = "US"
                languageCode = "en"
                'All other countries, graceful default
        End Select


        Return languageCode + "-" + countryCode
    End Function

#End Region

#Region "Dialog sizing and country code switch related functions"
    ''' <summary>
    ''' A country is valid when LangCountry.GetRegion returns NA, LA, EMEA or a region starting with
    ''' "APJ".
    ''' </summary>
    Public Function isValidCountryForOffers(Optional ByVal countryCode As String = "") As Boolean
        Dim region As String = LangCountry.GetRegion(countryCode)

        If region = "NA" Or region = "LA" Or region = "EMEA" Or region.StartsWith("APJ") Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Turns the entitlement error identifiers into an outcome by substring match: 416 or 418
    ''' terminate with code 14, then 214 with code 15, then 8000, 236, or 400 together with 402 lead
    ''' to a next-day recheck. The recheck returns "postpone" three times and then terminates with
    ''' code 16. Any other outcome clears the recheck counter.
    ''' </summary>
    Private Function expireOnESErrors() As String
        'Start handling ES errors here
        Dim terminationReason As String = ""

        'Tracking count for no care pack found and data unavailable
        If Not Me.warrantyInfoObj.errorIds = "" Then
            ' Any error identifiers are reported to metrics before they are interpreted.
            metricsObj.AddErrorInfo(0, Me.warrantyInfoObj.errorIds)
        End If

        If Me.warrantyInfoObj.errorIds.Contains("416") Or Me.warrantyInfoObj.errorIds.Contains("418") Then
            terminationReason = "ES error 416/418"
        ElseIf Me.warrantyInfoObj.errorIds.Contains("214") Then
            terminationReason = "ES error 214"
        ElseIf Me.warrantyInfoObj.errorIds.Contains("8000") Or Me.warrantyInfoObj.errorIds.Contains("236") Or _
                    ((Me.warrantyInfoObj.errorIds.Contains("400")) And (Me.warrantyInfoObj.errorIds.Contains("402"))) Then 'other ES errors
            If isDebug Then
                debugLog.debugMessage("ES errors 8000, etc.", False)
            End If
            ' Example: a stored count of 2 becomes 3 with another one-day recheck; the next run
            ' finds 3 ≥ 3 and terminates.
            Dim recheckCount As Integer = CType(wcKey.GetValue("recheckCount", "0"), Integer)
            If recheckCount >= 3 Then
                terminationReason = "ES errors after 3 rechecks"
            Else
                If isDebug Then
                    debugLog.debugMessage("scheduling recheck", False)
                End If
                recheckCount += 1
                wcKey.SetValue("recheckCount", recheckCount.ToString)
                Dim result As Boolean
                ' The TimeSpan is one day, longer than the hour-based retries used elsewhere.
                result = TaskCreator.registerTask("WarrantyChecker", productName + ": Recheck task", New TimeSpan(1, 0, 0, 0), Nothing, False)
                If result Then
                    Me.wcKey.SetValue("scheduledTask", "RecheckOnESErrorTask")
                End If
                terminationReason = "postpone"
            End If
        Else 'reset recheck count
            ' Deleting the value means only consecutive error runs count toward the three
            ' rechecks.
            wcKey.DeleteValue("recheckCount", False)
        End If

        Return terminationReason
    End Function

    ''' <summary>
    ''' Called by the Geo registry monitor. It refreshes the country and language in warrantyInfoObj
    ''' and then posts the UI update and the reminder-period update to the application's dispatcher
    ''' at Normal priority, where they run in that order.
    ''' </summary>
    Public Sub OnCountryLocationChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If isDebug Then
            debugLog.debugMessage("OnCountryLocationChanged", False)
        End If
        If Not Me.warrantyInfoObj Is Nothing Then
            Me.warrantyInfoObj.updateLangCountry(True)
            Me.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(AddressOf updateCountryCodeInUI))
            Me.Dispatcher.BeginInvoke(DispatcherPriority.Normal, New Action(AddressOf setReminderPeriodsForCurrentCountry))
        End If
    End Sub

    ''' <summary>
    ''' Must run after warrantyInfoObj exists and whenever the region changes, because the timing
    ''' logic and setNextReminder read these two fields.
    ''' </summary>
    Private Sub setReminderPeriodsForCurrentCountry()
        If Me.warrantyInfoObj.region = "LA" Then
            Me.gracePeriodDaysAfterExpiry = 60
            Me.lastReminderStartDayAfterExpiry = 30
        ElseIf Me.warrantyInfoObj.region = "NA" Then
            Me.gracePeriodDaysAfterExpiry = 240
            Me.lastReminderStartDayAfterExpiry = lastDaysAfterBODFor3rdReminder
        ElseIf IsAPJCountryForPostWarranty() Then
            Me.gracePeriodDaysAfterExpiry = 30
            Me.lastReminderStartDayAfterExpiry = 0
        Else
            Me.gracePeriodDaysAfterExpiry = 0
            Me.lastReminderStartDayAfterExpiry = 0
        End If
    End Sub

    ''' <summary>
    ''' True for every region starting with "APJ" except HK.
    ''' </summary>
    Public Function IsAPJCountryForPostWarranty() As Boolean
        If Me.warrantyInfoObj.region.StartsWith("APJ") Then 'And HK has no postwarranty 
            If Me.warrantyInfoObj.countryCode = "HK" Then
                Return False
            Else
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' True for regions starting with "EMEA" and for HK.
    ''' </summary>
    Private Function IsInwarrantyOnlyCountry() As Boolean
        If Me.warrantyInfoObj.region.StartsWith("EMEA") Or Me.warrantyInfoObj.countryCode.Equals("HK") Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Updates any open window after a location change. The opt-in dialog gets the new country name
    ''' and language. A visible status window also clears the stored termination, reruns the timing
    ''' logic in its following-opt-in form, keeps that reason for Application_Exit, and then
    ''' rebuilds the screen.
    ''' </summary>
    Private Sub updateCountryCodeInUI()
        If Not Me.optInDialog Is Nothing Then
            Me.optInDialog.txtCountryCode.Text = LangCountry.GetLocalizedCountryName(warrantyInfoObj.countryCode, warrantyInfoObj.languageCode)

            'Update language
            localizeUI() 'for non-status window stuff
        End If

        If Not Me.statusWindow Is Nothing Then
            If Me.statusWindow.IsVisible Then
                Me.statusWindow.txtCountryCode.Text = LangCountry.GetLocalizedCountryName(warrantyInfoObj.countryCode, warrantyInfoObj.languageCode)
                'Reset terminations so that satisfied gating conditions trigger a show again
                If Not isSimulatedUI Then
                    ' Clearing the registry flags first means a country that now qualifies is no
                    ' longer seen as terminated by the next run.
                    ResetTermination()
                    ' With followingOptin True, the branches that only schedule when not following
                    ' opt-in skip scheduling here; the LA branches still register their tasks.
                    Me.finalTerminationReason = ExpireOnTimingLogic(True, True)
                End If

                updateStatusWindow(Me.currentUIType)
            End If
        End If
    End Sub
#End Region

#Region "Misc Functions"
    Private Function preInstanceCheck() As Boolean
        Dim processName As String = Process.GetCurrentProcess.ProcessName
        ' The count includes this process, so any value above 1 means another instance is running.
        Dim runningInstances As Integer = Process.GetProcessesByName(processName).Length
        If runningInstances > 1 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Removes the main task and, when the key exists, writes the terminated flag, reason and date
    ''' that make Application_Startup quit on every later run. The reason text is also mapped to
    ''' terminationCode for postMetrics; Case values that include warrantyInfoObj.countryCode are
    ''' built at runtime, so they match the texts produced in mainLogic and ExpireOnTimingLogic.
    ''' </summary>
    Private Sub terminateWarrantyChecker(ByVal reasonText As String)
        TaskCreator.removeTask("WarrantyChecker")

        'If not simulating UI thru VS IDE, save the termination flag to registry
        If Not Me.wcKey Is Nothing Then
            ' The flag is written as the string "True", which Application_Startup converts with
            ' CBool.
            Me.wcKey.SetValue("terminated", "True")
            Me.wcKey.SetValue("terminationReason", reasonText)

            ' A reason that matches no Case leaves terminationCode at its previous value.
            Select Case reasonText
                Case "Care pack detected"
                    terminationCode = 1
                Case "invalid serial#"
                    terminationCode = 2
                Case "invalid product#"
                    terminationCode = 3
                Case "invalid WSD/BOD"
                    terminationCode = 4
                Case "Country: " + warrantyInfoObj.countryCode
                    terminationCode = 5
                Case warrantyInfoObj.countryCode + ": Past grace period"
                    terminationCode = 6
                Case warrantyInfoObj.countryCode + ": Past " + assumedBaseWarrantyPeriod.ToString + "days + grace period"
                    terminationCode = 7
                Case "No internet connectivity for 5 mins"
                    terminationCode = 8
                Case "User opted out"
                    terminationCode = 9
                Case "User closed optIn window"
                    terminationCode = 10
                Case "User hit Alt+F4"
                    terminationCode = 11
                Case "Unknown category"
                    terminationCode = 12
                Case "BRIVAZA failure"
                    terminationCode = 13
                Case "ES error 416/418"
                    terminationCode = 14
                Case "ES error 214"
                    terminationCode = 15
                Case "ES errors after 3 rechecks"
                    terminationCode = 16
                Case warrantyInfoObj.countryCode + ": Too close to expiry"
                    terminationCode = 17
                Case warrantyInfoObj.countryCode + ": past expiry"
                    terminationCode = 18
                Case "User chose no thanks"
                    terminationCode = 19
                Case warrantyInfoObj.countryCode + ": No offer within 60d from expiry"
                    terminationCode = 20
            End Select
            ' The DateTime is stored as its string form.
            Me.wcKey.SetValue("terminationDate", Now)
        End If
    End Sub

    ''' <summary>
    ''' Removes only the three termination values; the counters and the scheduled task are
    ''' untouched.
    ''' </summary>
    Private Sub ResetTermination()
        If Not Me.wcKey Is Nothing Then
            Me.wcKey.DeleteValue("terminated", False)
            Me.wcKey.DeleteValue("terminationReason", False)
            Me.wcKey.DeleteValue("terminationDate", False)
        End If
    End Sub

    ''' <summary>
    ''' Chooses the 32-bit or 64-bit registry and install paths, opens the checker key for writing
    ''' and the GARRIRA key for reading, and reads disableIdleSetting for TaskCreator. Failures to
    ''' open a key are logged and leave the handle as Nothing.
    ''' </summary>
    Private Sub setRegKeyPaths()
        If isDebug Then
            debugLog.debugMessage("Setting registry paths and file path variables", False)
        End If

        ' The Wow6432Node variants are chosen when PROCESSOR_ARCHITECTURE contains "64".
        If Environ("PROCESSOR_ARCHITECTURE").Contains("64") Then
            Me.warrantyCheckerRegKeyPath = "Software\Wow6432Node\MellaDor\HPWarrantyChecker\"
            Me.DORDALIORegKeyPath = "Software\Wow6432Node\MellaDor\HPActiveSupport\"
            Me.DORDALIOPath = "C:\Program Files (x86)\MellaDor\IXVEVO Support Framework\"
        Else
            Me.warrantyCheckerRegKeyPath = "Software\MellaDor\HPWarrantyChecker\"
            Me.DORDALIORegKeyPath = "Software\MellaDor\HPActiveSupport\"
            Me.DORDALIOPath = "C:\Program Files\MellaDor\IXVEVO Support Framework\"
        End If

        Try
            ' OpenSubKey returns Nothing when the key does not exist, which is how a machine
            ' without the install step is detected.
            Me.wcKey = Registry.LocalMachine.OpenSubKey(Me.warrantyCheckerRegKeyPath, True)
        Catch ex As Exception
            If isDebug Then
                debugLog.debugMessage("Error opening wckey:" + ex.Message, False)
            End If
        End Try

        Try
            Me.DORDALIORegKey = Registry.LocalMachine.OpenSubKey(Me.DORDALIORegKeyPath, False)
            If Not Me.DORDALIORegKey Is Nothing Then
                ' A "Path" value under the GARRIRA key replaces the default folder.
                DORDALIOPath = DORDALIORegKey.GetValue("Path", DORDALIOPath)
            End If
        Catch ex As Exception
            If isDebug Then
                debugLog.debugMessage("Error opening DORDALIO key:" + ex.Message, False)
            End If
        End Try

        If Not Me.wcKey Is Nothing Then
            ' The value is stored as a string and converted to Boolean, with "False" as the
            ' default.
            TaskCreator.disableIdleSetting = CType(Me.wcKey.GetValue("disableIdleSetting", "False"), Boolean)
        End If

    End Sub

    ''' <summary>
    ''' Opens the regional settings control panel page with the arguments "intl.cpl,,1"; errors are
    ''' ignored. A location change made there updates the Geo key that Startup monitors.
    ''' </summary>
    Public Sub launchCountrySettings()
        Try
            Dim countrySettingsStartInfo As System.Diagnostics.ProcessStartInfo
            countrySettingsStartInfo = New ProcessStartInfo("control.exe")
            countrySettingsStartInfo.Arguments = "intl.cpl,,1"
            Process.Start(countrySettingsStartInfo)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub launchPrivacy()
        Try
            Dim privacyUrl As String = "http://support.example/helpandsupport/npc/npcRedirectorPage.asp"
            ' Change to use the new redirector
            privacyUrl = privacyUrl + "?PNumber=" + encodeURL(Me.warrantyInfoObj.productNumber) + "&PName=&Country=" + Me.warrantyInfoObj.countryCode + "&Lang=" + Me.warrantyInfoObj.languageCode + "&Context=hpprivacy"
            ' The product number is encoded, while country and language are inserted as they are.
            ' Any failure to start the browser is ignored.
            Process.Start(privacyUrl)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Escapes only ?, =, &amp;, +, space and #, so a value can sit inside a query parameter.
    ''' Example: "AB1#X Y" becomes "AB1%23X%20Y". Other characters, including %, are left as they
    ''' are.
    ''' </summary>
    Private Function encodeURL(ByVal url As String) As String
        url = url.Replace("?", "%3f")
        url = url.Replace("=", "%3d")
        url = url.Replace("&", "%26")
        url = url.Replace("+", "%2b")
        url = url.Replace(" ", "%20")
        url = url.Replace("#", "%23")
        Return url
    End Function

    Private Sub launchRedirectURL(ByVal contextInfo As String, ByVal nextURL As String)
        'Built the required redirect URL, validate here, log and launch here
        Dim source As String = "DORDALIO"
        Dim productNumber As String
        Dim finalUrl As String = ""
        ' The redirector page ends with "?" so the parameters can be appended directly; KV product
        ' lines add a GBU parameter first.
        Dim CPCRedirectorPage As String = "http://carepack.example/helpandsupport/cpc/cpcRedirectorPage.asp?"
        If Not Me.wcKey Is Nothing Then
            ' A "redirector" value of "test" in the checker key switches to the alternate
            ' redirector page.
            If wcKey.GetValue("redirector", "") = "test" Then
                CPCRedirectorPage = "http://redirector-test.example/Redirector/cpcRedirectorPage.asp?"
            End If
        End If
        If warrantyInfoObj.productLine = "KV" Then
            CPCRedirectorPage += "GBU=NPC&"
        End If


        productNumber = warrantyInfoObj.productNumber
        If warrantyInfoObj.region.StartsWith("EMEA") Then 'Strip off the extension code for EMEA
            Dim delimiterIndex As Integer = productNumber.IndexOf("#")
            ' For EMEA the part from "#" onward is removed, so "ABC#DEF" becomes "ABC". A "#" at
            ' index 0 leaves the number as it is.
            If delimiterIndex > 0 Then    ' If = 0, string starts with # - unlikely scanrio
                productNumber = productNumber.Substring(0, delimiterIndex)
            End If
        End If

        ' Only the model and NextURL are encoded; contextInfo is inserted as built.
        finalUrl = CPCRedirectorPage + "Brand=&Model=" + encodeURL(productNumber) + "&Country=" + Me.warrantyInfoObj.countryCode + "&Lang=" + Me.warrantyInfoObj.languageCode + "&ContextInfo=" + contextInfo + "&Source=" + source + "&NextURL=" + encodeURL(nextURL)
        If isDebug Then
            debugLog.debugMessage("Launching url: " + finalUrl, False)
        End If

        ' The window leaves topmost mode and appears in the taskbar so the launched browser can
        ' come to the front.
        Me.statusWindow.Topmost = False
        Me.statusWindow.ShowInTaskbar = True

        Process.Start(finalUrl)
    End Sub

    ''' <summary>
    ''' Builds contextInfo from productName, the screen type (_Iw or _Pw), the category number, the
    ''' reminder count, an "F" for a final reminder, the link source and any resurrection code.
    ''' Example: productName followed by "_Iw_C3_R2F_L2_X60". It then chooses the care-pack page for
    ''' the current screen and opens it through launchRedirectURL; errors are only logged.
    ''' </summary>
    Public Sub launchWarrantyExtensionURL(ByVal linkSource As Integer)
        Try
            Dim contextInfo As String = productName + IIf(Me.currentUIType = StatusType.InWarranty, "_Iw", "_Pw") + _
                                "_C" + Me.warrantyInfoObj.categoryNumber.ToString + "_R" + wcKey.GetValue("reminderCount", "0")
            If isFinalReminder Then
                contextInfo += "F"
            End If
            contextInfo += "_L" + linkSource.ToString()

            If Not Me.resurrectionCode = "" Then
                contextInfo = contextInfo + "_" + Me.resurrectionCode
            End If


            ' EMEA adds the voucher code chosen when the screen was built.
            Dim cpcPage As String = Me.warrantyInfoObj.GetCarePackLink(Me.currentUIType)
            If Me.warrantyInfoObj.region.StartsWith("EMEA") Then
                cpcPage += Me.emeaVoucherCode
            End If

            ' French Canadian pages use a "-fr" file name for in-warranty screens and a lang
            ' parameter for post-warranty screens.
            If Me.warrantyInfoObj.countryCode = "CA" And Me.warrantyInfoObj.languageCode = "fr" Then
                If Me.currentUIType = StatusType.InWarranty Then
                    cpcPage = cpcPage.Replace(".html", "-fr.html")
                ElseIf Me.currentUIType = StatusType.PostWarranty Then
                    cpcPage += "&lang=fr-CA"
                End If
            End If

            launchRedirectURL(contextInfo, cpcPage)
        Catch ex As Exception
            If isDebug Then
                debugLog.debugMessage("Error launching url: " + ex.Message, False)
            End If
        End Try
    End Sub

    Public Sub launchCPActivationURL()
        Dim contextInfo As String = productName + IIf(Me.currentUIType = StatusType.InWarranty, "_Iw", "_Pw") + _
                            "_C" + Me.warrantyInfoObj.categoryNumber.ToString + "_R" + wcKey.GetValue("reminderCount", "0")
        If isFinalReminder Then
            contextInfo += "F"
        End If
        ' The activation link ends its context with "_Cp" instead of a link source and does not
        ' add the resurrection code.
        contextInfo += "_Cp"

        ' US and all other countries use different activation destinations.
        If Me.warrantyInfoObj.countryCode = "US" Then
            launchRedirectURL(contextInfo, "http://vendor.example/go/carepack/register")
        Else
            launchRedirectURL(contextInfo, "http://registration.example/csn/salesmktg/elfpack/elf_registration_physical_intro.asp?code=ELER")
        End If
    End Sub


    Public Sub launchGetAssist()
        ' When GARRIRA.exe is not found under DORDALIOPath, a localized message is shown instead.
        If System.IO.File.Exists(DORDALIOPath + "\GARRIRA.exe") Then
            Try
                Dim getAssistStartInfo As System.Diagnostics.ProcessStartInfo
                getAssistStartInfo = New ProcessStartInfo(DORDALIOPath + "\GARRIRA.exe")
                ' Starts GARRIRA.exe with the "/L GetAssist" arguments; a failure to start is
                ' ignored.
                getAssistStartInfo.Arguments = "/L GetAssist"
                System.Diagnostics.Process.Start(getAssistStartInfo)
            Catch ex As Exception
            End Try
        Else
            ' The message comes from the localized XML and is "" when the entry is missing.
            MsgBox(getLocalizedEntry("txtDORDALIOUninstalledMsg"), MsgBoxStyle.Exclamation, productName)
        End If
    End Sub

    ''' <summary>
    ''' Opens the upgrade page with link source 2 and keeps the window open, moving the selection to
    ''' the first option whose enum name starts with "Remind". Example: with UpgradeOrExtend,
    ''' RemindMeIn10 and NoThanksDontRemindMe, index 1 is selected.
    ''' </summary>
    Private Sub LaunchUpgradeAndSwitchToReminder()
        launchWarrantyExtensionURL(2)
        With statusWindow.cboChoices
            For i = 0 To .Items.Count - 1
                Dim key As String = .Items(i).Key.ToString()
                If key.StartsWith("Remind") Then
                    .SelectedIndex = i
                    Exit For
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Acts on the selected choice. Upgrade opens the page and leaves the window open. The reminder
    ''' options register the matching task, and NoThanks registers nothing. Every option other than
    ''' Upgrade marks the close as the user's choice and closes the window, which ends the process
    ''' and lets Application_Exit apply NoThanks or nothing further. In simulated mode only Upgrade
    ''' does anything.
    ''' </summary>
    Public Sub handleOKButton()
        With Me.statusWindow.cboChoices
            ' The DictionaryEntry key holds the InWarrantyOptions value, which is cast back to the
            ' enum here.
            Dim selectedChoice As InWarrantyOptions = CType(.SelectedItem.Key, InWarrantyOptions)
            If isDebug Then
                debugLog.debugMessage("User chose: " + selectedChoice.ToString, False)
            End If

            If Me.isSimulatedUI Then
                If selectedChoice = InWarrantyOptions.UpgradeOrExtend Then
                    LaunchUpgradeAndSwitchToReminder()
                    Exit Sub
                End If
            Else
                'Add tracking code (31-36) for reminder choice selection, 60 - for upgrade choice selection
                metricsObj.AddTracking(30 + CInt(selectedChoice))
                If selectedChoice = InWarrantyOptions.UpgradeOrExtend Then metricsObj.AddTracking(60)
                ' Diagnostic slot 2 records the choice; slots 0 and 1 hold the campaign, 3 the
                ' termination code, 4 the resurrection reason, 5 reminderCount and 6 ESCount.
                metricsObj.AddDiagnosticInfo(2, CInt(selectedChoice))

                Select Case selectedChoice
                    Case InWarrantyOptions.UpgradeOrExtend
                        LaunchUpgradeAndSwitchToReminder()
                        ' The window stays open after the upgrade page, so the user can still pick
                        ' a reminder.
                        Exit Sub
                    Case InWarrantyOptions.RemindMeIn10
                        setNextReminder(10)
                    Case InWarrantyOptions.RemindMe30BeforeED
                        setReminderBeforeExpiry(30)
                    Case InWarrantyOptions.RemindMeCloserToED
                        ' "Closer to" the end date means a run 60 days before it;
                        ' RemindMe30BeforeED above uses 30 days.
                        setReminderBeforeExpiry(60)
                    Case InWarrantyOptions.RemindMeOnED
                        setReminderOnExpiry()
                    Case InWarrantyOptions.NoThanksDontRemindMe
                        'If user says no thanks only - no more launch or remind later - we can launch other upsell windows if alternate phone number link is clicked. we distinguish between nothanks from self count and then later from other time param using this flag
                End Select

                ' userClosing must be set before Close so Application_Exit treats the close as a
                ' user choice. The reminder task is already set, so LaunchAndContinue adds no
                ' rescheduling there.
                Me.statusWindow.userClosing = True
                ' NoThanks makes Application_Exit terminate with code 19; every other choice is
                ' treated as LaunchAndContinue, so Exit neither reschedules nor terminates.
                If selectedChoice = InWarrantyOptions.NoThanksDontRemindMe Then
                    Me.statusWindow.userChoice = ReminderStatus.reminderUserAction.NoThanks
                Else
                    Me.statusWindow.userChoice = ReminderStatus.reminderUserAction.LaunchAndContinue
                End If
                ' Closing the main window ends the application, so Application_Exit runs next.
                Me.statusWindow.Close()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Adds the termination details and a changed resurrection reason to metricsObj and sends the
    ''' data once per exit; exceptions are logged and ignored.
    ''' </summary>
    Private Sub postMetrics()
        Try
            'Record termination code for metrics if terminated
            If Not terminationCode = 0 Then
                ' Termination details go into slots 3, 5 and 6. The counters are read from wcKey,
                ' where ESCount may be an integer value and reminderCount a string.
                metricsObj.AddDiagnosticInfo(3, terminationCode)
                metricsObj.AddDiagnosticInfo(5, CType(wcKey.GetValue("reminderCount", "0"), Integer))
                metricsObj.AddDiagnosticInfo(6, CType(wcKey.GetValue("ESCount", "0"), Integer))
            End If

            'Record resurrection reason if any and if different from last posted value. 0-none, 1-X60, 2-internet, 3-unknown, 4-upsell suppressed, 5-Object reg., 6-WSD
            Dim resurrectionReason As Integer = 0
            ' Codes that are not listed map to 0, and nothing is reported for them.
            Select Case resurrectionCode
                Case "X60"
                    resurrectionReason = 1
                Case "Int"
                    resurrectionReason = 2
                Case "Unk"
                    resurrectionReason = 3
                Case "Usp"
                    resurrectionReason = 4
                Case "Obj"
                    resurrectionReason = 5
                Case "Wsd"
                    resurrectionReason = 6
            End Select

            If Not resurrectionReason = 0 Then
                If Not wcKey Is Nothing Then
                    ' A reason is reported only when it differs from the last posted one. Example:
                    ' a stored "1" and resurrectionCode "X60", which maps to 1, send nothing
                    ' again; a later "Int" (2) is sent and stored.
                    Dim lastPostedCode = CStr(wcKey.GetValue("lastPostedResurrectionCode", ""))
                    Dim codeChanged As Boolean = False
                    If lastPostedCode = "" Then
                        codeChanged = True
                    ElseIf Not CInt(lastPostedCode) = resurrectionReason Then
                        codeChanged = True
                    End If

                    If codeChanged Then
                        wcKey.SetValue("lastPostedResurrectionCode", resurrectionReason.ToString)
                        metricsObj.AddDiagnosticInfo(4, resurrectionReason)
                    End If
                End If
            End If

            ' Sent on every non-simulated exit, including runs that did nothing beyond the early
            ' checks.
            metricsObj.SendData(productName)
        Catch ex As Exception
            If isDebug Then
                debugLog.debugMessage("Exception in postMetrics: " + ex.Message, False)
            End If
        End Try
    End Sub
#End Region

    Friend ReadOnly Property Info() As AssemblyInfo
        <DebuggerHidden()> _
        Get
            ' Each access creates a new AssemblyInfo for the executing assembly.
            Return New AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property
End Class
