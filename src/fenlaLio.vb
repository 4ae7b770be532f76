' Runs the main window of a bell and alarm controller: the constructor sets up connection and
' message state, and the Load handler then brings the controller up in a fixed order. Load picks a
' root folder and opens the log. It refuses a second instance, checks the database and system
' data, validates the license and optionally verifies the user. Only after all that does it set
' the relay port, show the device types, configure alarm and drill, load today's timetable and
' start the polling timers. Each failed check ends Load early through Close or
' TerminateBeforeOpen. The license check is a separate function that returns False when its checks
' fail.
Imports AxWMPLib
Imports System.Net.Dns
Imports System.Net
Imports System.Net.Sockets
Imports System.ComponentModel
Imports System.Threading
Imports System.Management
Imports System.IO.Ports
Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Its PortName is taken from the relay port in system data during Load, before
    ''' CheckRelayConnection first uses the port.
    ''' </summary>
    Friend WithEvents spRelaySerialPort As System.IO.Ports.SerialPort
    Friend WithEvents AxWindowsMediaPlayer As AxWMPLib.AxWindowsMediaPlayer
    Friend WithEvents PlayRingToneTimer As System.Windows.Forms.Timer
    Friend WithEvents DatabaseCheckingTimer As System.Windows.Forms.Timer
    Friend WithEvents ResumeTimetableTimer As System.Windows.Forms.Timer
    Friend WithEvents CheckUpdateTimer As System.Windows.Forms.Timer
    Friend WithEvents lblCurrentTime As System.Windows.Forms.Label
    Friend WithEvents txtboxTime As System.Windows.Forms.TextBox
    Friend WithEvents txtboxDate As System.Windows.Forms.TextBox
    Friend WithEvents DigitalTimer As System.Windows.Forms.Timer
    Friend WithEvents pctboxLogo As System.Windows.Forms.PictureBox
    Friend WithEvents pctboxWindowName As System.Windows.Forms.PictureBox
    Friend WithEvents lblLicenseStatement As System.Windows.Forms.Label
    Friend WithEvents grpboxAlarmOptions As System.Windows.Forms.GroupBox
    Friend WithEvents btnStartAlarm As System.Windows.Forms.Button
    Friend WithEvents lstboxAlarmNames As System.Windows.Forms.ListBox
    Friend WithEvents lblSelectOtherAlarm As System.Windows.Forms.Label
    Friend WithEvents DrillSchedulingTimer As System.Windows.Forms.Timer
    Friend WithEvents btnClearAlarm As System.Windows.Forms.Button
    Friend WithEvents btnLockdown As System.Windows.Forms.Button
    Private WithEvents btnFire As System.Windows.Forms.Button
    Friend WithEvents txtboxWarningOnAlarmAndDrill As System.Windows.Forms.TextBox
    Friend WithEvents btnPauseOrResumeDrillSchedule As System.Windows.Forms.Button
    Friend WithEvents ResumeDrillScheduleTimer As System.Windows.Forms.Timer
    Friend WithEvents TcpClientConnectingTimer As System.Windows.Forms.Timer
    Friend WithEvents lblAlarmDevice As System.Windows.Forms.Label
    Friend WithEvents txtboxAlarmDevice As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Set to report progress and support cancellation both in the constructor and again in Load,
    ''' just before ProcessMobileAlarmSetting runs.
    ''' </summary>
    Friend WithEvents bgwWorkerOnServer As System.ComponentModel.BackgroundWorker
    Friend WithEvents txtboxBellDevice As System.Windows.Forms.TextBox
    Friend WithEvents lblBellDevice As System.Windows.Forms.Label
    Friend WithEvents txtboxMobileAlarmNote As System.Windows.Forms.TextBox
    Friend WithEvents lblMobileAlarmControl As System.Windows.Forms.Label
    Friend WithEvents lblSchoolName As System.Windows.Forms.Label
    Friend WithEvents lblAlarmWarning As System.Windows.Forms.Label

    ''' <summary>
    ''' Resets the connection and inbound-message state to empty strings, 0 and -1 before the
    ''' designer builds the controls.
    ''' </summary>
    Public Sub New()
        objLogin = New fclsLoginControllerPlus(False, False)
        ' IPAddress.Parse throws on a string that is not a valid address, so a bad strcstIP fails
        ' construction before the form exists.
        localAddr = System.Net.IPAddress.Parse(strcstIP)
        intConnectionID = 0
        strClientData = ""
        strInData = ""
        intIndataUserID = -1
        strType = ""
        strMessage = ""
        strUsername = ""
        InitializeComponent()
        ' The worker is configured only after InitializeComponent, because the field has no
        ' initializer of its own and is Nothing before that call.
        With bgwWorkerOnServer
            .WorkerReportsProgress = True
            .WorkerSupportsCancellation = True
        End With
    End Sub

    Private Sub fenlaLioPlus_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            str_iBellRoot = ""
            ' Under a debugger, resources come from a fixed development folder and otherwise from
            ' the executable's folder. Every later path follows this choice: images, the log,
            ' system info and the license.
            If Debugger.IsAttached Then
                str_iBellRoot = "C:\iBell Development Resources"
            Else
                str_iBellRoot = Application.StartupPath
            End If
            ' Flags are reset on every load; each is set True only by a later step that succeeds,
            ' as blnDatabaseIsAccessible is once both database checks pass.
            blnControllerIsClosing = False
            blnTerminateBeforeOpen = False
            intUpdateRequestIndicator = 0
            blnIsMobileAllClearRequest = False
            blnIsMobileAlarmUser = False
            blnRelayIsConnected = False
            blnDatabaseIsAccessible = False
            blnAlarmAudioIsAccessible = False
            blnRingtonAudioIsAccessible = False
            blnBellTimetableIsPaused = False
            blnDrillScheduleIsPaused = False
            blnDrillIsRunning = False
            intOperationStatus = -1
            strTrafficLightImageFolderPath = str_iBellRoot & "/Image Files"
            ' The log is created before the instance check so that even the duplicate-instance
            ' message can be written.
            objLog = New clsMessageLog(str_iBellRoot)
            objLog.ManageSystemLogfiles(Today)
            ' A second copy exits at once, after telling the user where the running copy's tray
            ' icon is.
            If AnInstanceAlreadyRunning() Then
                objLog.ModelessDisplayAndLog("An instance of iBell Controller Plus program is already running." & vbCrLf & "Its icon is on the Notificatoin area (at the right bottom on the desktop)" & vbCrLf & "Please you could double click the icon to open it.", "Controller Plus Log")
                blnControllerIsClosing = True
                Close()
                Return
            End If
            objLog.TraceLog("------ Start of iBell Controller Plus ------ ", "Controller Plus Log")
            objSystemInfo = New clsSystemInfo(str_iBellRoot)
            ' The database's presence is checked before its data is read; either failure ends
            ' startup with a closing trace line.
            If Not objSystemInfo.CheckDatabase() Then
                objLog.ModelessDisplayAndLog("Database not found. iBell Controller Plus is exiting.", "Controller Plus Log")
                objLog.TraceLog("------ End of iBell Controller Plus ------ ", "Controller Plus Log")
                blnControllerIsClosing = True
                Close()
                Return
            End If
            If Not objSystemInfo.RetrieveSystemData() Then
                objLog.ModelessDisplayAndLog("System data is invalid. iBell Controller Plus is exiting.", "Controller Plus Log")
                objLog.TraceLog("------ End of iBell Controller Plus ------ ", "Controller Plus Log")
                blnControllerIsClosing = True
                Close()
                Return
            End If
            blnDatabaseIsAccessible = True
            ' The license check runs only once the database is known to be readable, and on
            ' failure Load returns without reaching the device setup.
            If Not ValidateLicenseAndActivation() Then
                TerminateBeforeOpen("ValidateLicenseAndActivation failed.")
                Return
            End If
            ' Login is asked for only when system data turns VerifyingUser on; AndAlso skips
            ' VerifyUser otherwise.
            If objSystemInfo.SystemData.VerifyingUser AndAlso Not VerifyUser() Then
                objLog.ModelessDisplayAndLog("Login failed or cancelled. iBell Controller Plus is exiting.", "Controller Plus Log")
                objLog.TraceLog("------ End of iBell Controller Plus ------ ", "Controller Plus Log")
                blnControllerIsClosing = True
                Close()
                Return
            End If
            ' Assigned here so that CheckRelayConnection further down works with the configured
            ' port.
            spRelaySerialPort.PortName = objSystemInfo.SystemData.RelayPort
            strDbConnectionString = objSystemInfo.DbConnectionString
            objLog.TraceLog("------ iBell Controller Plus starting ------", "Controller Plus Log")
            objBellSettings = New DayBellSettings()
            btnHide.Select()
            dtMidnightOperationDate = Today
            blnTomorrowSettingsIsLoaded = False
            strMidnightAutoLoadingTime = " 11:59:50 PM"
            SetupIntervalForMidnightOperationTimer()
            AxWindowsMediaPlayer.Visible = False
            intBellDeviceType = objSystemInfo.SystemData.BellDeviceType
            ' The bell type is matched against the raw numbers 1 to 3. Any other value, such as 0
            ' from the database, is logged with its number and closes the controller.
            Select Case intBellDeviceType
                Case 1
                    txtboxBellDevice.Text = "Electric Bell"
                Case 2
                    txtboxBellDevice.Text = "Audio Speaker"
                Case 3
                    txtboxBellDevice.Text = "Bell & Speaker"
                Case Else
                    logControllerMessageAndAddToStatusBox("Unknown bell device type " & CStr(intBellDeviceType) & vbCrLf & "Please ask your system administrator to check the database.")
                    blnControllerIsClosing = True
                    Close()
                    Return
            End Select
            intAlarmDeviceType = objSystemInfo.SystemData.AlarmDeviceType
            ' The alarm type is matched against enum members instead, with the same rule for
            ' unknown values.
            Select Case intAlarmDeviceType
                Case eAlarmDeviceType.BellType
                    txtboxAlarmDevice.Text = "Electric Bell"
                Case eAlarmDeviceType.AudioType
                    txtboxAlarmDevice.Text = "Audio Speaker"
                Case eAlarmDeviceType.AudioAndBellType
                    txtboxAlarmDevice.Text = "Bell & Speaker"
                Case Else
                    logControllerMessageAndAddToStatusBox("Unknown alarm device type " & CStr(intAlarmDeviceType) & vbCrLf & "Please ask your system administrator to check the database.")
                    blnControllerIsClosing = True
                    Close()
                    Return
            End Select
            blnIsMobileAlarmSet = objSystemInfo.SystemData.SetMobileAlarm
            ' The relay is checked for every bell type except AudioBellType. A missing relay only
            ' shows a message and startup continues, while RelayCheckingTimer rechecks every 2000
            ' ms.
            If intBellDeviceType <> eBellDeviceType.AudioBellType Then
                If Not CheckRelayConnection() Then
                    objLog.ModelessDisplayAndLog("USB Serial Port (" & spRelaySerialPort.PortName & ") for the USB relay was not found. " & vbCrLf & "Please make sure the USB relay is plugged in.", "Controller Plus Log")
                End If
                RelayCheckingTimer.Interval = 2000
                RelayCheckingTimer.Start()
            End If
            ' From here on, database accessibility is rechecked every 5 seconds.
            DatabaseCheckingTimer.Interval = 5000
            DatabaseCheckingTimer.Start()
            ConfigureAlarmAndDrill()
            ' Today's timetable loads only before 11:59:01 PM. A start at 11:59:30 PM is later
            ' than that cutoff, so Compare returns a positive value and the load is skipped.
            Dim dtLastLoadingTime As DateTime = CDate(CStr(Today) & " 11:59:01 PM")
            If DateTime.Compare(Now, dtLastLoadingTime) < 0 Then
                logControllerMessageAndAddToStatusBox("Loading today's bell timetable.")
                SetupBellTimetableAndTimer(Today)
            End If
            ' Updates are polled every 50,000 ms, or 50 s, while the clock display ticks each
            ' second.
            CheckUpdateTimer.Interval = 50000
            CheckUpdateTimer.Start()
            ' The date is shown in the current culture's long date pattern and is set once at
            ' load.
            txtboxDate.Text = Today.ToString("D")
            DigitalTimer.Interval = 1000
            DigitalTimer.Start()
            Location = New System.Drawing.Point(10, 10)
            ' Both mobile flags are cleared just before ProcessMobileAlarmSetting, which receives
            ' whether the database enables the mobile alarm.
            blnIsMobileAlarmServerStarted = False
            blnIsMobileAlarmControlSet = False
            bgwWorkerOnServer.WorkerSupportsCancellation = True
            bgwWorkerOnServer.WorkerReportsProgress = True
            ProcessMobileAlarmSetting(blnIsMobileAlarmSet)
        Catch ex As Exception
            objLog.TraceLog("BellController_Load() Exception: " & ex.Message, "Controller Plus Log")
            ' A half-set-up controller rings nothing, so it closes like the other failed starts.
            blnControllerIsClosing = True
            Close()
        End Try
    End Sub

    ''' <summary>
    ''' A True result requires three things: the category codes in the library and the database
    ''' agree, no exception occurs, and a non-empty license statement is obtained and shown on the
    ''' form. A category mismatch, an empty statement or an exception returns False.
    ''' </summary>
    Private Function ValidateLicenseAndActivation() As Boolean
        Dim blnResult As Boolean = False
        Try
            Dim objLicenseInfo As New iBell_Plus_Lib.LicenseAndActivationInfo(str_iBellRoot, True)
            objLicenseInfo.GetInitialCode()
            If Not objLicenseInfo.VerifyLicenseCategoryCodeInDllandDb() Then
                TerminateBeforeOpen("The application is closing.")
                Return False
            End If
            Dim strLicenseStatement As String
            ' First runs and later runs take separate paths keyed on the same local category
            ' value. A first run also records trial, lease or purchase data as that value
            ' requires.
            If objLicenseInfo.IsFirstTimeRun() Then
                Dim intLicenseCategoryCode As Integer = 1821985
                Select Case intLicenseCategoryCode
                    Case 2742012
                        If Not objLicenseInfo.AddTrialorDataInRegAndDB() Then
                            TerminateBeforeOpen("The application is closing.")
                        End If
                    Case 1012015
                        If Not objLicenseInfo.ResetLeaseStartDateInDbIfRequired() Then
                            TerminateBeforeOpen("The application is closing.")
                        End If
                        If Not objLicenseInfo.AddLeaseOrPurchaseIndicatorInReg() Then
                            TerminateBeforeOpen("The application is closing.")
                        End If
                    Case 1821985
                        If Not objLicenseInfo.IsTrustedPurchaser() Then
                            MessageBox.Show("Please register and activate the application by iBell Plus Scheduler.")
                            TerminateBeforeOpen("The application is closing.")
                        End If
                    Case Else
                        TerminateBeforeOpen("License Code is invalid. The application is closing.")
                        Return False
                End Select
                blnResult = True
            Else
                Dim intLicenseCategoryCode As Integer = 1821985
                Select Case intLicenseCategoryCode
                    Case 2742012, 1012015
                        If objLicenseInfo.TimeIsUpForTrialOrLeaseExpiryReminder Then
                            Dim intRemainingDays As Integer = objLicenseInfo.TrialOrLeaseRemainingDays()
                            Dim strReminder As String = ""
                            Dim strLicenseType As String = "Trial "
                            ' The reminder is built from the remaining days, so 5 gives "Trial
                            ' period will be expired in 5 days."; a count of zero or less requests
                            ' termination before the text is built.
                            strReminder = "Trial period will be expired in "
                            If intRemainingDays <= 0 Then
                                TerminateBeforeOpen(strLicenseType & " has expired. The application is closing.")
                            End If
                            Dim strRemainingDays As String = CStr(intRemainingDays)
                            strReminder = strReminder & strRemainingDays & " days."
                            MessageBox.Show(strReminder)
                        End If
                    Case 1821985
                        ' Because of AndAlso, the activation key is validated only for a user who
                        ' is not a trusted purchaser.
                        If Not objLicenseInfo.IsTrustedPurchaser() AndAlso Not objLicenseInfo.ValidateActivationKey("", False) Then
                            TerminateBeforeOpen("Activating failed. The application is closing.")
                        End If
                End Select
                blnResult = True
            End If
            ' Both branches reach here; the statement is read last and shown on the form only when
            ' it is non-empty.
            strLicenseStatement = objLicenseInfo.GetLicenseStatement()
            If String.IsNullOrEmpty(strLicenseStatement) Then
                TerminateBeforeOpen("License Statement is invalid. The application is closing.")
                Return False
            End If
            SetLicenseStatementInForm(strLicenseStatement)
            blnResult = True
        Catch ex As Exception
            ' An exception is reported in the status box and traced to the alarm log, and the
            ' method returns False.
            logControllerMessageAndAddToStatusBox("ValidateLicenseAndActivation() Exception: " & ex.Message)
            objLog.TraceLog("ValidateLicenseAndActivation() Exception: " & ex.Message, "Alarm Log")
            Return False
        End Try
        Return blnResult
    End Function
End Class
