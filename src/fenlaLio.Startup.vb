Imports System.IO
Imports System.Data.OleDb
Imports System.Threading
Imports AxWMPLib

Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form

#Region "Declarations"
    ' Variables 
    Private blnIsMobileAlarmServerStarted As Boolean
    ''' <summary>
    ''' Audio lookups append "\Audio Files\..." directly to this root folder.
    ''' </summary>
    Private str_iBellRoot As String
    Private objLog As clsMessageLog 'log object
    Private objLogin As fclsLoginControllerPlus 'form object for logining
    Private fntLicenseStatement As Drawing.Font
    Private intAlarmDeviceType As Integer
    Private blnRelayIsConnected As Boolean
    Private blnDatabaseIsAccessible As Boolean
    Private blnAlarmAudioIsAccessible As Boolean
    Private blnRingtonAudioIsAccessible As Boolean
    Private blnBellTimetableIsPaused As Boolean
    Private blnControllerIsClosing As Boolean
    Private blnTerminateBeforeOpen As Boolean
    Private objDayDrillSettings As DayDrillSettings

    ' boolean flags of timers for scheduling alarms/drills are running or not.
    Private blnAlarmIsRunning As Boolean
    Private blnDrillIsRunning As Boolean
    Private blnAllClearIsRunning As Boolean
    Private blnIsMobileAlarmSet As Boolean
#End Region

    Private strMessage As String ' string of message for iBellserver
#Region "Constructors and Events for Controller Plus"

#Region "Startup and Initialisation Routines"

    ' procedure of setting the license statement in the form
    Private Sub SetLicenseStatementInForm(ByVal strStatement As String)
        ' An empty or null statement shuts the application down before it opens, and no label is
        ' changed.
        If String.IsNullOrEmpty(strStatement) Then
            TerminateBeforeOpen("License Statement is invalid. The application is closing.")
            Return
        End If
        ' store the default font of label
        fntLicenseStatement = lblLicenseStatement.Font
        'Change the font of label to Bold
        lblLicenseStatement.Font = _
        New Drawing.Font(fntLicenseStatement.Name, 10, _
                         Drawing.FontStyle.Bold)

        lblLicenseStatement.Text = "Licensed to: "
        ' append the license statement if it is short enough
        If (strStatement.Length < 25) Then
            lblLicenseStatement.Text += strStatement
            lblSchoolName.Visible = False
        Else
            ' change the location of status lable to (404, 15)
            lblLicenseStatement.Location = New Drawing.Point(404, 15)
            lblSchoolName.Visible = True
            lblSchoolName.Font = _
           New Drawing.Font(fntLicenseStatement.Name, 10, _
                            Drawing.FontStyle.Bold)
            lblSchoolName.Text = strStatement
        End If
    End Sub

    ' show the login form and check whether login success or not
    Private Function VerifyUser() As Boolean
        Dim blnVerifyUserStatus As Boolean
        blnVerifyUserStatus = False ' Initialise the status to fail

        ' Only DialogResult.OK counts as a successful login. Cancelling or closing the dialog
        ' returns False.
        If objLogin.ShowDialog() = Windows.Forms.DialogResult.OK Then ' Shows the login form
            blnVerifyUserStatus = True ' Login successful will set the status to true
        End If

        Return blnVerifyUserStatus ' returns login status
    End Function

    Private Sub ProcessMobileAlarmSetting(ByVal blnIsMobileAlarmSet As Boolean)
        Try
            ' The parameter decides this, not the field with the same name.
            If blnIsMobileAlarmSet Then
                txtboxMobileAlarmNote.Text = "Yes"
                ' This flag prevents RunWorkerAsync from being called again while the worker is
                ' already started.
                If blnIsMobileAlarmServerStarted = False Then
                    Me.logControllerMessageAndAddToStatusBox(">> Mobile Alarm Control was set and the server is starting.")
                    objLog.TraceLog(">> Mobile Alarm Control was set and the server is starting.", "Alarm Log")
                    bgwWorkerOnServer.RunWorkerAsync()
                    blnIsMobileAlarmServerStarted = True
                End If
            Else
                txtboxMobileAlarmNote.Text = "No"
                If blnIsMobileAlarmServerStarted = True Then
                    ' Client sockets are closed first, because CancelAsync only requests
                    ' cancellation and the worker may still be running after it returns.
                    CloseClientSocketsAndClearAllDictionaries()
                    bgwWorkerOnServer.CancelAsync()
                    blnIsMobileAlarmServerStarted = False
                    Me.logControllerMessageAndAddToStatusBox(">> Mobile Alarm Control was unset and the server is stopped.")
                    objLog.TraceLog(">> Mobile Alarm Control was unset and the server is stopped.", "Alarm Log")
                    ' The server waits in AcceptTcpClient: this last connection lets it see the
                    ' setting and exit.
                    Using objLastConnection As New System.Net.Sockets.TcpClient
                        objLastConnection.Connect(localAddr, intcstPort)
                    End Using
                End If
            End If
        Catch ex As Exception
            Me.logControllerMessageAndAddToStatusBox("ProcessMobileAlarmSetting() Exception: " & ex.Message)
            objLog.TraceLog("ProcessMobileAlarmSetting() Exception: " & ex.Message, "Alarm Log")
        End Try
    End Sub

    Private Sub ConfigureAlarmAndDrill()
        Try
            ' initialise the alarm option settings and load today's drill schedule
            InitialiseAlarmOptions()
            ' Alarm options are initialised first, before today's drill schedule is loaded. A
            ' False result means no drill timer was set for the rest of today.
            If LoadDayDrillScheduleAndSetupTimer(Today, False) = False Then
                Me.logControllerMessageAndAddToStatusBox("No more alarm drills today.")
            End If

        Catch ex As Exception
            objLog.TraceLog("ConfigureAlarmAndDrill() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    Private Function CheckRingtonAudioFile() As Boolean
        ' The Static value starts False, so a ringtone found on the first call is logged as a
        ' change, but one missing at start-up is not.
        Static blnRingtonReadyStatue As Boolean = False
        Dim strRingtonAudio As String
        ' Checking ringtone audio settings 
        Try
            ' check if an mp3 or wav file is available
            strRingtonAudio = str_iBellRoot & "/Audio Files/BellRingtone"

            ' The mp3 file takes priority when both an mp3 and a wav ringtone exist.
            ' PlayBellRington uses the same order.
            If File.Exists(strRingtonAudio & ".mp3") Then
                blnRingtonAudioIsAccessible = True
            ElseIf File.Exists(strRingtonAudio & ".wav") Then
                blnRingtonAudioIsAccessible = True
            Else
                blnRingtonAudioIsAccessible = False
            End If
        Catch ex As Exception
            objLog.TraceLog("RingtonReady() Exception: " & ex.Message, "Controller Plus Log")
            ' When checking throws, the previous accessibility value is returned and no status
            ' change is logged.
            Return blnRingtonAudioIsAccessible
        End Try
        If blnRingtonReadyStatue <> blnRingtonAudioIsAccessible Then
            ' ringing tone status changed: record it to the log file
            blnRingtonReadyStatue = blnRingtonAudioIsAccessible
            DisplayAndLogStatus()
        End If
        Return blnRingtonAudioIsAccessible
    End Function

    Private Function CheckSystemSettingsAndSetControllerStatus() As Integer

    End Function

    Private Function CheckAlarmAudioFile() As Integer
        Dim i As Integer = gintAudioReady
        ' The flag stays False on every path except i = 0, including when an exception is thrown.
        blnAlarmAudioIsAccessible = False
        Try
            Dim strFolder As String = str_iBellRoot & "/Audio Files"

            If Not Directory.Exists(strFolder) Then
                i = gintNoAudioFolder
            Else
                ' check if mp3 file is available for primary alarm
                Dim strFireAlarm As String = strFolder & "/Fire-Alarm"
                If Not (File.Exists(strFireAlarm & ".mp3") OrElse _
                        File.Exists(strFireAlarm & ".wav")) Then

                    blnAlarmAudioIsAccessible = False
                    i = gintNoFireAlarmAudio
                End If

                Dim strLockdownAlarm As String = strFolder & "/Lockdown-Alarm"
                If Not (File.Exists(strLockdownAlarm & ".mp3") OrElse _
                        File.Exists(strLockdownAlarm & ".wav")) Then
                    ' Reaching here with i <> 0 means the fire alarm was already found missing (i
                    ' = 2), so 4 means both files are missing and 3 means only the lockdown file
                    ' is. The results are 0 all present, 1 folder missing, 2 fire alarm only
                    ' missing, 3 lockdown only missing, 4 both missing.
                    If i <> gintAudioReady Then
                        i = gintNoFireAndLockdownAudio
                    Else
                        i = gintNoLockdownAudio
                    End If
                End If
            End If
        Catch ex As Exception
            objLog.TraceLog("CheckAlarmAudioFile() Exception: " & ex.Message, "Controller Plus Log")
            Return i
        End Try
        If i = gintAudioReady Then
            blnAlarmAudioIsAccessible = True
        End If
        Return i
    End Function

    Private Function PlayBellRington() As Boolean
        Dim blnBellRingtonIsPlaying As Boolean
        blnBellRingtonIsPlaying = False
        Dim strRingtonFile As String
        Try
            strRingtonFile = str_iBellRoot & "/Audio Files/BellRingtone"

            If File.Exists(strRingtonFile & ".mp3") Then
                strRingtonFile = strRingtonFile & ".mp3"
            ElseIf File.Exists(strRingtonFile & ".wav") Then
                strRingtonFile = strRingtonFile & ".wav"
            Else
                Dim strMessage1 As String = _
                    "* Error: The rington file BellRingtone is not found in the folder: " & str_iBellRoot & "/Audio Files"
                Dim strMessage2 As String = "* Warning: The bell rington is not operational."

                logControllerMessageAndAddToStatusBox(strMessage1)
                logControllerMessageAndAddToStatusBox(strMessage2)

                objLog.TraceLog(strMessage1 & vbNewLine & strMessage2, "Controller Plus Log")
                Return blnBellRingtonIsPlaying
            End If

            ' Bell ringtone is playing - Repeat looping
            AxWindowsMediaPlayer.URL = strRingtonFile
            ' Loop mode keeps the ringtone repeating until the player is stopped or closed.
            AxWindowsMediaPlayer.settings.setMode("loop", True)
            blnBellRingtonIsPlaying = True

        Catch ex As Exception
            objLog.TraceLog("PlayBellRington() Exception: " & ex.Message, "Controller Plus Log")
            objLog.TraceLog("PlayBellRington() Exception: " & ex.Message, "Alarm Log")
            Return blnBellRingtonIsPlaying
        End Try

        Return blnBellRingtonIsPlaying
    End Function

    ' Start playing the alarm audio
    Private Function StartAudioAlarm(ByVal objAlarmAudio As AlarmAudioSettings) As Boolean
        ' set up variables
        Dim blnAudioIsPlaying As Boolean
        blnAudioIsPlaying = False
        Dim strAudioFileName, strAlarmFileName, strMessage1, strMessage2 As String

        ' Checking alarm audio files and settings 
        Try
            strAudioFileName = objAlarmAudio.AudioFileName

            If String.IsNullOrEmpty(strAudioFileName) Then
                logControllerMessageAndAddToStatusBox("* Error: the alarm audio name is empty. The alarm is not operational.")
                objLog.TraceLog("* Error: the alarm audio name is empty.", "Alarm Log")
                Return blnAudioIsPlaying
            End If

            ' AudioFileName must include its extension, because it is checked as given with no
            ' mp3/wav fallback.
            strAlarmFileName = str_iBellRoot & "/Audio Files/" & strAudioFileName
            If Not File.Exists(strAlarmFileName) Then
                ' alrm audio file does not exist
                strMessage1 = "* Error: The alarm audio file " & strAudioFileName & " is not found in the folder: " & _
                    str_iBellRoot & "/Audio Files"
                strMessage2 = "* Warning: The alarm " & objAlarmAudio.Name & " is not operational."

                logControllerMessageAndAddToStatusBox(strMessage1)
                logControllerMessageAndAddToStatusBox(strMessage2)

                objLog.TraceLog(strMessage1 & vbNewLine & strMessage2, "Alarm Log")
                Return blnAudioIsPlaying
            End If

            AxWindowsMediaPlayer.URL = strAlarmFileName
            ' While an alarm is running the audio loops until it is stopped. Otherwise it plays
            ' LoopNum times.
            If (blnAlarmIsRunning) Then
                AxWindowsMediaPlayer.settings.setMode("loop", True)
            Else
                AxWindowsMediaPlayer.settings.setMode("loop", False)
                AxWindowsMediaPlayer.settings.playCount = objAlarmAudio.LoopNum
            End If
            blnAudioIsPlaying = True
        Catch ex As Exception
            objLog.TraceLog("StartAudioAlarm() Exception: " & ex.Message, "Controller Plus Log")
            objLog.TraceLog("StartAudioAlarm() Exception: " & ex.Message, "Alarm Log")
            Return blnAudioIsPlaying
        End Try
        Return blnAudioIsPlaying
    End Function

    Private Sub StopAudioAlarm()
        ' Stop halts playback, and close then releases the media so the file is no longer held
        ' open.
        AxWindowsMediaPlayer.Ctlcontrols.stop()
        AxWindowsMediaPlayer.close()

    End Sub

    ' validating trial settings
    Private Function ValidateTrialSettings() As Boolean
        Return False
    End Function

    Private Function AnInstanceAlreadyRunning() As Boolean
        Dim blnAnInstanceAlreadyRunning As Boolean
        blnAnInstanceAlreadyRunning = False
        Dim strProcessName As String
        strProcessName = System.Diagnostics.Process.GetCurrentProcess.ProcessName

        Try
            ' programmatically discover another instance returns the number of processes running (returns an array of process objects)
            If System.Diagnostics.Process.GetProcessesByName(strProcessName).Length < 2 Then
                Return False
            End If
            Return True
        Catch ex As Exception
            objLog.TraceLog("AnInstanceAlreadyRunning() Exception: " & ex.Message, "Controller Plus Log")
        End Try

        Return blnAnInstanceAlreadyRunning
    End Function

    ' Showing the error message and terminate the threads of application
    Private Sub TerminateBeforeOpen(ByVal strMessage As String)
        ' The flag must be set before Close is queued, or the Closing handler would cancel this
        ' close.
        blnTerminateBeforeOpen = True
        objLog.ModelessDisplayAndLog(strMessage, "Controller Plus Log")
        ' cancel the true background worker thread for tcp/ip
        bgwWorkerOnServer.CancelAsync()
        bgwWorkerOnServer.Dispose()
        ' BeginInvoke defers Close until the message loop runs, so this can be called during
        ' start-up before the form is shown.
        Me.BeginInvoke(New MethodInvoker(AddressOf Me.Close))
        Return
    End Sub

    ' Clean up codes when the main form of this application is closing
    Private Sub fenlaLio_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Try
            ' The close is cancelled unless the exit button set blnControllerIsClosing or
            ' TerminateBeforeOpen ran. Any other close request just restores the window and the
            ' tray icon.
            If blnControllerIsClosing = False And blnTerminateBeforeOpen = False Then
                ' prevent user from exiting via the process ("End Task" using Windows Task Manager) or other means
                MessageBox.Show("Please select the exit Controller button if you are going to exit the program.")
                e.Cancel = True
                Me.Show()
                WindowState = FormWindowState.Normal
                iBellControllerIcon.Visible = True
            Else
                bgwWorkerOnServer.CancelAsync()
                bgwWorkerOnServer.Dispose()
                iBellControllerIcon.Dispose()
                objLog.TraceLog("------ End of iBell Scheduler Plus Session ------", "Controller Plus Log")
            End If
        Catch ex As Exception
            objLog.TraceLog("BellController_Closing() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

#End Region

    ' A procedure for shutting down the program: Closing the audio player and stop all timers 
    Private Sub StopAllTimersAndAudioPlayersForCloseController()
        Try
            ' All stops share one Try, so an exception ends the sequence at that point and is only
            ' logged.
            MidnightOperationTimer.Stop()
            CheckUpdateTimer.Stop()
            DatabaseCheckingTimer.Stop()
            ResumeTimetableTimer.Stop()
            BellSchedulingTimer.Stop()
            DrillSchedulingTimer.Stop()
            RelayCheckingTimer.Stop()
            BellRingDurationTimer.Stop()
            PlayRingToneTimer.Stop()

            AxWindowsMediaPlayer.Ctlcontrols.stop()
            AxWindowsMediaPlayer.close()
        Catch ex As Exception
            objLog.TraceLog("StopAllTimersAndAudioPlayersForCloseController() Exception: " & ex.Message, _
                            "Controller Plus Log")
        End Try
    End Sub

    ' Events
    Public Sub AxWindowsMediaPlayer_PlayStateChange(ByVal sender As Object, ByVal e As AxWMPLib._WMPOCXEvents_PlayStateChangeEvent) Handles AxWindowsMediaPlayer.PlayStateChange

        ' When a sound is stopped
        Try
            If Not blnDrillIsRunning Then
                Return
            End If
            Dim strAlarmName As String
            strAlarmName = objDayDrillSettings.CurrentDrill.Name
            ' A newState of 1 is the Windows Media Player stopped state. Other state changes are
            ' ignored.
            If e.newState = 1 Then
                ' Only drills with a non-negative CurrentIndex on alarm device type 2 are
                ' reported. Both All Clear names add a time line, and every such stop adds a
                ' separator.
                If objDayDrillSettings.CurrentIndex >= 0 AndAlso _
                    (blnDrillIsRunning And intAlarmDeviceType = eAlarmDeviceType.AudioType) Then
                    ' an alarm is completed: report its time
                    If strAlarmName = "All Clear (no signal)" Then
                        ' The alarm is All Clear
                        lstboxStatus.Items.Add("The drill end time: " & objDayDrillSettings.CurrentDrill.Time)
                    ElseIf strAlarmName = "All Clear" Then
                        ' The alarm is All Clear
                        lstboxStatus.Items.Add(strAlarmName & " start time: " & _
                                                objDayDrillSettings.CurrentDrill.Time)
                    End If
                    lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                    CheckAndReduceStatusListboxSize()
                End If
                ' Any stop during a drill clears the All Clear flag, whichever audio was playing.
                If blnAllClearIsRunning Then
                    blnAllClearIsRunning = False
                End If
            End If
        Catch ex As Exception
            objLog.TraceLog("AxWindowsMediaPlayer_PlayStateChange() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    ' A procedure for closing the audio player and stop all timers for clear/cancel alarm in alarm form
    Private Sub Stop7TimersAndAudioPlayersForClearAlarm()
        Try
            ' The midnight, database and relay checking timers are left running, so daily
            ' operations and device monitoring continue after an alarm is cleared.
            CheckUpdateTimer.Stop()
            ResumeTimetableTimer.Stop()
            ResumeDrillScheduleTimer.Stop()

            BellSchedulingTimer.Stop()
            DrillSchedulingTimer.Stop()
            BellRingDurationTimer.Stop()
            PlayRingToneTimer.Stop()

            AxWindowsMediaPlayer.Ctlcontrols.stop()
            AxWindowsMediaPlayer.close()
        Catch ex As Exception
            objLog.TraceLog("Stop7TimersAndAudioPlayersForClearAlarm() Exception: " & ex.Message, _
                            "Controller Plus Log")
        End Try
    End Sub

    ' Display ballon tip, ballon tip can only be displayed on notifyicon
    Private Sub ShowStatusInBalloontip(ByVal blnWarning As Boolean, ByVal strMessage As String)

        Try
            ' Warnings ask for a 9 second display and info messages for 4 seconds.
            If blnWarning Then
                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Warning
                iBellControllerIcon.BalloonTipTitle = "iBell Controller Plus Warning"
                iBellControllerIcon.BalloonTipText = strMessage
                iBellControllerIcon.ShowBalloonTip(9000)
            Else
                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Info
                iBellControllerIcon.BalloonTipTitle = "iBell Controller Plus Info"
                iBellControllerIcon.BalloonTipText = strMessage
                iBellControllerIcon.ShowBalloonTip(4000)
            End If
        Catch ex As Exception
            objLog.TraceLog("ShowBalloontip() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    ' IndicateStatusByBalloontip() is used to indicate which of the following statuses have changed 
    '    and display it via the balloontip of a Windows task bar icon:
    ' (1)-Connection to the ringing relay
    ' (2)-Connection to the Attendance database
    ' and to update the infor in the infor/status listbox.

    ' Prevent showing the balloon tip repeatedly when the Controller is initialising
    ' and indicating (logging and displaying) the status of the Controller setup

    Private Sub IndicateStatusByBalloontip(ByVal blnRelayPluggedIn As Boolean)
        Dim blnStatusHasChangedAndNeedTraceLog As Boolean
        blnStatusHasChangedAndNeedTraceLog = False
        Dim blnSettingsValidationChanged As Boolean = False

        ' These Static values keep their value between calls. Starting at True means a database
        ' that is inaccessible on the first call counts as a change and is logged.
        Static blnDatabaseAccessible As Boolean = True
        Try
            ' (1)-Connection to the ringing relay
            iBellControllerIcon.Visible = True

            If blnRelayPluggedIn Then
                ' Only a disconnected-to-connected change counts, so a relay that stays plugged in
                ' does not keep re-logging.
                If blnRelayIsConnected = False Then
                    blnRelayIsConnected = True
                    blnStatusHasChangedAndNeedTraceLog = True
                    btnRingOrStopBell.Enabled = True
                End If
            ElseIf blnRelayIsConnected Then
                blnRelayIsConnected = False
                blnStatusHasChangedAndNeedTraceLog = True
            End If

            ' (2)-Connection to the Attendance database
            If blnDatabaseAccessible <> blnDatabaseIsAccessible Then
                blnStatusHasChangedAndNeedTraceLog = True
                blnDatabaseAccessible = blnDatabaseIsAccessible
            End If

            'prevent balloon tip from popping up single/double time while controller is initializing
            Static blnFirstTime As Boolean = True

            If blnRelayPluggedIn And blnDatabaseIsAccessible Then
                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Info
                If blnBellTimetableIsPaused Then
                    iBellControllerIcon.BalloonTipTitle = "iBell Notification:"
                    iBellControllerIcon.BalloonTipText = _
                        "* Bell Timetable is paused." & vbNewLine & _
                        "* iBell Controller Plus is stand-by."
                Else
                    iBellControllerIcon.BalloonTipTitle = "iBell Controller Plus Info"
                    iBellControllerIcon.BalloonTipText = "iBell Controller Plus is operational."
                End If

                If blnStatusHasChangedAndNeedTraceLog Or blnSettingsValidationChanged Or blnFirstTime Then
                    blnFirstTime = False
                    iBellControllerIcon.ShowBalloonTip(10000)
                End If

            Else
                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Warning
                iBellControllerIcon.BalloonTipTitle = "iBell Controller Plus Alarm"
                If blnRelayPluggedIn Then
                    iBellControllerIcon.BalloonTipText = "No access to Database." & vbNewLine & _
                        "iBell Controller Plus is standby."
                ElseIf blnDatabaseIsAccessible Then
                    iBellControllerIcon.BalloonTipText = "* USB relay is not connected."
                Else
                    iBellControllerIcon.BalloonTipText = "* USB relay & Database" & _
                        " are both inaccessible." & vbNewLine & "iBell Controller Plus is standby."
                End If
                iBellControllerIcon.ShowBalloonTip(9000)
            End If

            ' Display and log current status if status of any following property is changed.
            ' - status of relay
            ' - DB accessibility
            Static blnDisplayAndLogStatus As Boolean = True

            If blnStatusHasChangedAndNeedTraceLog Or blnSettingsValidationChanged Or blnDisplayAndLogStatus Then
                blnDisplayAndLogStatus = False
                DisplayAndLogStatus()
            End If

        Catch ex As Exception
            objLog.TraceLog("IndicateStatusByBalloontip() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    ' CheckAndReduceStatusListboxSize() is to make sure that the number of item entries in the
    ' status listbox is not too large for performance concerns. This routine is invoked by
    ' DisplayAndLogStatus(). But it should also be invoked after displaying info to the status listbox.
    Private Sub CheckAndReduceStatusListboxSize()
        Try
            Dim intCurrentNumItems As Integer
            Dim blnItemsToRemove As Boolean

            ' Ensuring any "removing" will not create a problem in the Status (listbox) window 
            ' after scrolling down to the bottom (newest info) when the items in the status listbox has reached a 
            ' certain large number (see below). 
            ' If it reaches, say, 120 items the code below can remove the "extra" e.g. 60 older entries/items 
            ' from the status listbox if the code is executed in the while loop below or
            ' multiple times in the time loop in "OnTick" (under the timer control) routine.
            ' Therefore after this "removing", the scroll bar will be properly positioned at the bottom 
            ' representing the newest info.
            ' However if some "removing" gets executed in "OnTick" (under Timer1), then
            ' the scroll bar will not move upwards automatically but further down every 3 seconds, and 
            ' with the increasing length of the scroll bar would look and feel like a "continue roll-down"
            ' of a very long object. We could further expand the length of the scroll-bar by by changing the above
            ' constants (120 and 60) to e.g. 180 and 90 to achieve a better "continue roll-down effect" from 
            ' Timer1. 

            If lstboxStatus.Items.Count > 120 Then
                intCurrentNumItems = (lstboxStatus.Items.Count - 1)
                blnItemsToRemove = True

                ' The counter tracks Count - 1, so the loop stops once fewer than 60 indexes
                ' remain. For example, 121 items gives a counter of 120, and 61 removals later 60
                ' items are left.
                While blnItemsToRemove = True

                    ' Remove by value drops the first equal item, which is item 0 itself, so
                    ' repeated lines such as separators do not change what is removed.
                    lstboxStatus.Items.Remove(lstboxStatus.Items(0))
                    intCurrentNumItems = (intCurrentNumItems - 1)

                    If intCurrentNumItems < 60 Then
                        blnItemsToRemove = False
                    End If
                End While
            End If

            ' reset the scroll bar in the status textbox after "removing" to prevent (possibly) having
            ' a blank screen after "removing" when some items are left below the current bottom 
            If lstboxStatus.Items.Count > 10 Then
                ' With more than 10 items the view scrolls to the newest entries. For example, 60
                ' items sets TopIndex to 57.
                lstboxStatus.TopIndex = (lstboxStatus.Items.Count - 3)
                '  This ensures that the latest printing information is
                ' shown in the status list's current screen (under a possible non-bottom location of the scroll bar).
            End If
        Catch ex As Exception
            objLog.TraceLog("CheckAndReduceStatusListboxSize() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub
#End Region
End Class
