' Drives the physical and audio bell for the form: a scheduling timer fires each ring, a duration
' timer ends it, and the relay is switched by writing three bytes to a serial port. The same tick
' handler serves three modes. It steps through the class timetable, loops an emergency alarm's
' ring/pause pairs with no end, or runs a drill or All Clear for a set number of loops. Shared
' Boolean flags record which mode is active and whether the timetable is paused, and the
' pause/resume button's caption doubles as that pause state. Background code reaches the pause and
' resume routines through Invoke, so the form state is only changed on the UI thread.
Imports iBell_Plus_Lib
Imports System.Threading
Imports System.IO.Ports
Imports System.Management


Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Selects how a ring is produced: 1 switches only the relay, 2 plays only the ringtone, 3 does
    ''' both, and other values are reported as unknown.
    ''' </summary>
    Private intBellDeviceType As Integer
    ''' <summary>
    ''' Length of the ring the next scheduling tick will start. Each tick sets it ahead of time from
    ''' the alarm or drill item sequence.
    ''' </summary>
    Private lngBellRingMilliSeconds As Long

    Private blnDrillScheduleIsPaused As Boolean

    ''' <summary>
    ''' Ring/pause item sequence and loop counters for the alarm, drill or All Clear now running.
    ''' The tick handler reads and advances it.
    ''' </summary>
    Private objAlarmBellSettings As AlarmBellSettings


    ''' <summary>
    ''' Each tick starts one ring, then works out when the next tick is due and re-arms itself. An
    ''' interval of zero or less ends the sequence.
    ''' </summary>
    Private Sub BellSchedulingTimer_Tick(sender As Object, e As EventArgs) Handles BellSchedulingTimer.Tick
        'bell scheduling timer is disabled when RunBell routine is called.
        Try

            ' The timer is stopped before any work, so a long handler or an exception cannot cause
            ' a second tick. Every path that continues must restart it explicitly.
            BellSchedulingTimer.Stop()

            ' A paused timetable stops ringing only when no alarm, drill or All Clear is active,
            ' because those still ring while the timetable is paused. The timer stays stopped here
            ' until a resume path re-arms it.
            If blnBellTimetableIsPaused And Not (blnAlarmIsRunning Or blnDrillIsRunning Or blnAllClearIsRunning) Then
                BellRingDurationTimer.Stop()
                Exit Sub
            End If

            RunBell(lngBellRingMilliSeconds)

            If blnDrillIsRunning Then
                ' The loop counter equals its preset only during the first pass, so the start
                ' message is logged once per drill and not once per loop.
                If objAlarmBellSettings.PresetLoopNum = objAlarmBellSettings.LoopNumLeft Then
                    Dim strAlarmName As String
                    strAlarmName = objAlarmBellSettings.Name
                    If strAlarmName = "All Clear" Then
                        logControllerMessageAndAddToStatusBox(strAlarmName & " started...")
                    Else
                        logControllerMessageAndAddToStatusBox(" The drill " & strAlarmName & " alarm started...")
                    End If
                End If
            End If

            Dim lngNextInterval As Long
            lngNextInterval = 0

            ' An All Clear with no ring/pause pairs has nothing to schedule, so it ends right
            ' after the single ring above.
            If objAlarmBellSettings.RingPausePairNum < 1 Then
                If blnAllClearIsRunning Then
                    BellSchedulingTimer.Stop()
                    BellSchedulingTimer.Dispose()
                    Exit Sub
                End If
            End If

            ' Emergency alarms loop with no loop count check and keep ringing until another
            ' routine clears the alarm flag.
            If blnAlarmIsRunning Then
                ' The tick fires when a ring starts, so the gap to the next tick is this ring plus
                ' its pause. For example, a 3000 ms ring with a 2000 ms pause gives 5000 ms.
                lngNextInterval = lngBellRingMilliSeconds + objAlarmBellSettings.CurrentBellItem.PauseDurationMilliSec
                If Not objAlarmBellSettings.NextBellItem Is Nothing Then
                    lngBellRingMilliSeconds = objAlarmBellSettings.CurrentBellItem.RingDurationMilliSec
                Else
                    ' At the end of the item list the index is reset and the first item's ring
                    ' length is taken, so the alarm starts over.
                    objAlarmBellSettings.ResetAlarmItemIndex()
                    lngBellRingMilliSeconds = objAlarmBellSettings.NextBellItem.RingDurationMilliSec
                End If

            ElseIf blnAllClearIsRunning Or blnDrillIsRunning Then
                ' Same gap rule as the alarm branch. With no current item the interval is 0, so
                ' the timer stops at the bottom of the handler.
                If Not objAlarmBellSettings.CurrentBellItem Is Nothing Then
                    lngNextInterval = lngBellRingMilliSeconds + objAlarmBellSettings.CurrentBellItem.PauseDurationMilliSec
                Else
                    lngNextInterval = 0
                End If

                If Not objAlarmBellSettings.NextBellItem Is Nothing Then
                    lngBellRingMilliSeconds = objAlarmBellSettings.CurrentBellItem.RingDurationMilliSec
                Else
                    ' Drills and All Clear repeat the item list only while loops remain. After the
                    ' last loop they log their end, report the next scheduled drill and, for the
                    ' All Clear kinds, schedule an automatic resume.
                    If objAlarmBellSettings.LoopNumLeft > 0 Then
                        objAlarmBellSettings.ResetAlarmItemIndex()
                        lngBellRingMilliSeconds = objAlarmBellSettings.NextBellItem.RingDurationMilliSec
                    Else
                        blnAllClearIsRunning = False
                        lngBellRingMilliSeconds = 0
                        lngNextInterval = 0
                        BellSchedulingTimer.Stop()
                        BellSchedulingTimer.Dispose()

                        Dim strName As String
                        strName = objAlarmBellSettings.Name

                        Dim strMessageEndAlarm As String
                        strMessageEndAlarm = ""
                        ' The three end messages are chosen by the sequence name, compared without
                        ' regard to case.
                        If strName.ToLower() = "All Clear".ToLower() Then
                            strMessageEndAlarm = "All Clear finished."

                        ElseIf strName.ToLower() = "All Clear (no signal)".ToLower() Then
                            strMessageEndAlarm = "The alarm drill finished."

                        Else
                            strMessageEndAlarm = strName & " drill alarm finished."
                        End If

                        logControllerMessageAndAddToStatusBox(strMessageEndAlarm)

                        ' A negative index means the day's drill list has no current entry, so no
                        ' next start time is shown.
                        If objDayDrillSettings.CurrentIndex >= 0 Then
                            If blnDrillIsRunning Then
                                Dim strDrillName As String
                                strDrillName = objDayDrillSettings.CurrentDrill.Name
                                If strDrillName <> "All Clear" And strDrillName <> "All Clear (no signal)" Then
                                    lstboxStatus.Items.Add("Next drill " & strDrillName & " alarm start time: " & objDayDrillSettings.CurrentDrill.Time)
                                Else
                                    If strDrillName = "All Clear" Then
                                        lstboxStatus.Items.Add(strDrillName & " start time: " & objDayDrillSettings.CurrentDrill.Time)
                                    Else
                                        lstboxStatus.Items.Add("The drill end time: " & objDayDrillSettings.CurrentDrill.Time)
                                    End If

                                    lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                                    Call CheckAndReduceStatusListboxSize()
                                End If
                            End If
                        End If

                        'Check if All Clear finished.
                        If strName.ToLower() = "All Clear".ToLower() Then
                            ' After an All Clear, a drill only paused the timetable, so only the
                            ' timetable is resumed, after 10000. An emergency alarm paused the
                            ' drill schedule as well, so both are resumed, after 20000.
                            If blnDrillIsRunning Then
                                AutoResumeBellTimetableInGivenInterval(10000)
                            Else
                                AutoResumeDrillScheduleAndBellTimetableInGivenInterval(20000)
                            End If

                            blnAllClearIsRunning = False
                            blnAlarmIsRunning = False
                            blnDrillIsRunning = False
                            Exit Sub

                        ElseIf strName.ToLower() = "All Clear (no signal)".ToLower() Then
                            If blnDrillIsRunning Then
                                ' "All Clear (no signal)" uses the same two resume routines with a
                                ' much shorter interval argument of 2.
                                AutoResumeBellTimetableInGivenInterval(2)
                            Else
                                AutoResumeDrillScheduleAndBellTimetableInGivenInterval(2)
                            End If

                            blnAllClearIsRunning = False
                            blnAlarmIsRunning = False
                            blnDrillIsRunning = False
                            Exit Sub

                        End If
                    End If
                End If

            Else
                ' In normal timetable mode the next gap comes from the timetable, not from alarm
                ' items.
                lngNextInterval = GetNextIntervalForBellSchedulingTimer()

            End If


            ' Interval is an Integer property, so the Long gap is narrowed when it is assigned. A
            ' zero or negative gap leaves the timer stopped and disposed.
            If lngNextInterval > 0 Then
                BellSchedulingTimer.Interval = lngNextInterval
                BellSchedulingTimer.Start()

            Else
                BellSchedulingTimer.Stop()
                BellSchedulingTimer.Dispose()

            End If

        Catch ex As Exception
            ' Failures are logged only. The timer was stopped at the top of the handler, so after
            ' an exception it stays stopped.
            logControllerMessageAndAddToStatusBox(" BellSchedulingTimer_Tick() Exception: " & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Hides the window and shows the tray icon so the controller can still be reached from the
    ''' notification area.
    ''' </summary>
    Private Sub btnHide_Click(sender As Object, e As EventArgs) Handles btnHide.Click
        Try
            Me.Hide()
            iBellControllerIcon.Visible = True

        Catch ex As Exception
            objLog.TraceLog(" btnHide_Click() Exception: " & ex.Message, "Controller Plus Log")

        End Try
    End Sub


    ''' <summary>
    ''' The button caption is the ring state: "Ring Bell" rings and flips the caption to "Stop
    ''' Bell", and the reverse stops the bell. Any other caption leaves the message empty, but it is
    ''' still logged.
    ''' </summary>
    Private Sub btnRingOrStopBell_Click(sender As Object, e As EventArgs) Handles btnRingOrStopBell.Click
        Dim strMessage As String = ""
        Try

            If btnRingOrStopBell.Text = "Ring Bell" Then
                Select Case intBellDeviceType
                    Case 1
                        TurnOnBellDevice()

                    Case 2
                        ' If the ringtone cannot start on an audio-only device, the handler leaves
                        ' before the caption changes and before anything is logged. Type 3 ignores
                        ' the same result because the relay still rings.
                        If Not PlayBellRington() Then
                            Exit Sub
                        End If

                    Case 3
                        TurnOnBellDevice()
                        PlayBellRington()

                    ' An unknown device type is reported, but the caption still flips, so the next
                    ' click takes the stop path.
                    Case Else
                        logControllerMessageAndAddToStatusBox("Unknown bell device type " & intBellDeviceType & vbCrLf &
                                                                "Please ask your system administrator to check the database.")

                End Select

                btnRingOrStopBell.Text = "Stop Bell"

                strMessage = "User rang bell manually."

            ElseIf btnRingOrStopBell.Text = "Stop Bell" Then
                Select Case intBellDeviceType
                    Case 1
                        TurnOffBellDevice()

                    Case 2
                        AxWindowsMediaPlayer.Ctlcontrols.stop()
                        AxWindowsMediaPlayer.close()

                    Case 3
                        TurnOffBellDevice()
                        AxWindowsMediaPlayer.Ctlcontrols.stop()
                        AxWindowsMediaPlayer.close()

                    Case Else
                        logControllerMessageAndAddToStatusBox("Unknown bell device type " & intBellDeviceType & vbCrLf &
                                                                "Please ask your system administrator to check the database.")

                End Select

                btnRingOrStopBell.Text = "Ring Bell"

                strMessage = "User stopped bell manually."

                ' The button stays enabled only while the relay answers.
                If CheckRelayConnection() Then
                    btnRingOrStopBell.Enabled = True
                End If

            End If

            logControllerMessageAndAddToStatusBox(strMessage)

            Call CheckAndReduceStatusListboxSize()

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("btnRingOrStopBell_Click() Exception: " & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Switches off only the relay; a playing ringtone is not stopped here.
    ''' </summary>
    Private Sub btnStopBell_Click(sender As Object, e As EventArgs)
        Try
            TurnOffBellDevice()

            logControllerMessageAndAddToStatusBox("Manually stopped ringing by user.")

            If CheckRelayConnection() Then
                btnRingOrStopBell.Enabled = True
            End If

            CheckAndReduceStatusListboxSize()

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("btnStopBell_Click() Exception: " & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' A positive duration starts a ring and arms the duration timer for that many milliseconds.
    ''' Zero or less stops whatever the current device type uses.
    ''' </summary>
    Private Sub RunBell(lngBellRingDuration As Long)
        Try

            ' Stopping first keeps the end of an earlier ring from cutting short the one starting
            ' now.
            BellRingDurationTimer.Stop()

            If lngBellRingDuration > 0 Then

                ' While the timetable is paused, only alarms, drills and All Clear reach this
                ' point, and they always use the relay whatever the device type.
                If Not blnBellTimetableIsPaused Then
                    Select Case intBellDeviceType
                        Case 3
                            TurnOnBellDevice()
                            PlayBellRington()

                            logControllerMessageAndAddToStatusBox("Bell rington started.")

                        Case 2
                            PlayBellRington()

                            logControllerMessageAndAddToStatusBox("Bell rington started.")

                        Case Else
                            TurnOnBellDevice()

                    End Select


                Else
                    TurnOnBellDevice()

                End If

                BellRingDurationTimer.Interval = lngBellRingDuration
                BellRingDurationTimer.Start()

            Else

                ' Types 2 and 3 had the media player running, so it is stopped and closed before
                ' the relay is considered.
                If intBellDeviceType <> 1 Then
                    AxWindowsMediaPlayer.Ctlcontrols.stop()
                    AxWindowsMediaPlayer.close()
                    ' Type 3, and any type while the timetable is paused, rang the relay, so it is
                    ' switched off too.
                    If intBellDeviceType = 3 Or blnBellTimetableIsPaused Then TurnOffBellDevice()

                Else
                    TurnOffBellDevice()

                End If

            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("RunBell() Exception: " & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Whether or not the port was already open, the command is written and the port is closed
    ''' again, so each call leaves the port closed.
    ''' </summary>
    Private Sub TurnOnBellDevice()

        If Not spRelaySerialPort.IsOpen Then
            Try
                spRelaySerialPort.Open()
                ' Three-byte relay command. It differs from the one in TurnOffBellDevice only in
                ' its last byte.
                spRelaySerialPort.Write(New Byte() {&HFF, &H1, &H1}, 0, 3)
                spRelaySerialPort.Close()

                ' Starts PlayRingToneTimer after 10 ms.
                PlayRingToneTimer.Interval = 10
                PlayRingToneTimer.Start()

                ' During alarms and drills the relay is switched on for every ring, so the
                ' per-ring status line is suppressed to keep the list box from flooding.
                If (blnAlarmIsRunning Or blnDrillIsRunning) = False Then
                    lstboxStatus.Items.Add("Bell started.")
                End If

            Catch ex As Exception
                ' Any failure to open or write the port is reported as an unplugged relay.
                logControllerMessageAndAddToStatusBox("* Starting Bell Error: USB Relay is not connected.")

            End Try

        Else
            Try
                spRelaySerialPort.Write(New Byte() {&HFF, &H1, &H1}, 0, 3)
                spRelaySerialPort.Close()

                PlayRingToneTimer.Interval = 10
                PlayRingToneTimer.Start()

                If (blnAlarmIsRunning Or blnDrillIsRunning) = False Then
                    lstboxStatus.Items.Add("Bell started.")
                End If

            Catch ex As Exception
                logControllerMessageAndAddToStatusBox("* Starting Bell Error: USB Relay is not connected.")

            End Try
        End If

        Call CheckAndReduceStatusListboxSize()

    End Sub


    ''' <summary>
    ''' Mirrors TurnOnBellDevice with the off command. The port is opened only if needed and closed
    ''' afterwards.
    ''' </summary>
    Private Sub TurnOffBellDevice()

        If Not spRelaySerialPort.IsOpen Then
            Try
                spRelaySerialPort.Open()
                spRelaySerialPort.Write(New Byte() {&HFF, &H1, &H0}, 0, 3)
                spRelaySerialPort.Close()

            Catch ex As Exception
                ' The error is reported and the method leaves early only when the device type is
                ' not AudioBellType. For AudioBellType the relay failure is ignored and the stop
                ' message is still written.
                If intBellDeviceType <> eBellDeviceType.AudioBellType Then
                    logControllerMessageAndAddToStatusBox("* Stop Bell error: USB Relay is not connected.")
                    Exit Sub
                End If

            End Try

        Else
            Try
                spRelaySerialPort.Write(New Byte() {&HFF, &H1, &H0}, 0, 3)
                spRelaySerialPort.Close()

            Catch ex As Exception
                If intBellDeviceType <> eBellDeviceType.AudioBellType Then
                    logControllerMessageAndAddToStatusBox("* Stop Bell error: USB Relay is not connected.")
                    Exit Sub
                End If

            End Try
        End If

        ' As in TurnOnBellDevice, the stop line and separator are written only outside alarms and
        ' drills.
        If (blnAlarmIsRunning Or blnDrillIsRunning) = False Then
            lstboxStatus.Items.Add("Bell stopped.")
            lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
        End If

        Call CheckAndReduceStatusListboxSize()

    End Sub


    ''' <summary>
    ''' Pauses the timetable for an alarm or drill without a login, and does nothing if it is
    ''' already paused or the form is closing.
    ''' </summary>
    Protected Sub PauseBellTimetableAutomatically()
        Try
            If blnControllerIsClosing Then
                Exit Sub
            End If

            ' A call from another thread is re-posted to the UI thread through a delegate, and
            ' only the UI-thread pass changes the form.
            If lstboxStatus.InvokeRequired Then
                Dim d As New PauseBellTimetableAutomaticallyCallback(AddressOf PauseBellTimetableAutomatically)
                Invoke(d, strMessage)

            Else
                'This routine is triggered by the clsDataModule routine make a call back to pause or resume bell timetable/drill schedule.
                'Strictly speaking in only happens there is a change in alarm drills or alarms.
                If btnPauseOrResumeTimetable.Text = "Pause Bell Timetable" Then
                    Dim strMessage As String
                    strMessage = "* The bell timetable is paused for an alarm drill."

                    If blnAlarmIsRunning Then
                        strMessage = "* The bell timetable is paused for an energency alarm."
                    End If

                    'When the bell timetable is paused by system automatically, emergency alarm procedures will run asap.
                    Call TurnOffBellDevice()

                    ' Both timers are stopped so no timetable ring fires, or ends, while the alarm
                    ' sequence takes over.
                    BellRingDurationTimer.Stop()
                    BellSchedulingTimer.Stop()

                    blnBellTimetableIsPaused = True

                    btnPauseOrResumeTimetable.Text = "Resume Bell Timetable"

                    iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Warning
                    iBellControllerIcon.BalloonTipTitle = "iBell Notification:"
                    iBellControllerIcon.BalloonTipText = strMessage
                    iBellControllerIcon.ShowBalloonTip(20000)

                    ' The yellow light is shown only when the relay is connected.
                    If blnRelayIsConnected Then
                        Call ChangeTrafficLightImage("Yellow_Light_vtl.bmp")
                    End If

                    logControllerMessageAndAddToStatusBox(strMessage)

                End If
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* PauseBellTimetableAutomatically() Exception: " & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Undoes PauseBellTimetableAutomatically only when the caption shows the paused state.
    ''' </summary>
    Protected Sub ResumeBellTimetableAutomatically()
        Try
            If blnControllerIsClosing Then
                Exit Sub
            End If

            If lstboxStatus.InvokeRequired Then
                Dim d As New ResumeBellTimetableAutomaticallyCallback(AddressOf ResumeBellTimetableAutomatically)
                Invoke(d, strMessage)

            Else
                If btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then

                    ' The flag is cleared before the timer is rescheduled from today's timetable,
                    ' and the timer is restarted inside SetBellTimerForFirstBell.
                    blnBellTimetableIsPaused = False

                    'Quietly start BellSchedulingTimer, it will be enabled in the routine.
                    Call SetBellTimerForFirstBell(Today)

                    btnPauseOrResumeTimetable.Text = "Pause Bell Timetable"

                    If blnRelayIsConnected And blnDatabaseIsAccessible Then
                        ChangeTrafficLightImage("Green_Light_vtl.bmp")
                    End If

                    Dim strMessage As String
                    strMessage = "Class bell timetable is resumed automatically."

                    iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Info
                    iBellControllerIcon.BalloonTipTitle = "iBell Infomation"
                    iBellControllerIcon.BalloonTipText = strMessage
                    iBellControllerIcon.ShowBalloonTip(4000)

                    logControllerMessageAndAddToStatusBox(strMessage)


                    'This routine is triggered by the clsDataModule routine make a call back to pause or resume bell timetable/drill schedule.
                    'Strictly speaking in only happens there is a change in alarm drills or alarms.
                    CheckUpdateTimer.Stop()

                    ' Stopping and starting the update timer restarts its full interval from now.
                    CheckUpdateTimer.Start()

                    ' After a resume no alarm is treated as running. Updates held back while
                    ' paused are then handled.
                    blnAlarmIsRunning = False
                    ' After a resume no drill is running.
                    blnDrillIsRunning = False

                    Call CheckAndProcessDelayedUpdateRequest()

                End If
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* ResumeBellTimetableAutomatically() Exception: " & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Toggles the timetable from the drill side. It flips to paused or resumed according to the
    ''' current caption.
    ''' </summary>
    Protected Sub PauseOrResumeBellTimetableByDrill()
        Dim strTempMessage As String
        strTempMessage = ""

        Try
            If blnControllerIsClosing Then
                Exit Sub
            End If

            If lstboxStatus.InvokeRequired Then
                Dim d As New PauseOrResumeBellTimetableByDrillCallback(AddressOf PauseOrResumeBellTimetableByDrill)
                Invoke(d, strTempMessage)

            Else
                'This routine is triggered by the clsDataModule routine make a call back to pause or resume bell timetable/drill schedule.
                'Strictly speaking in only happens there is a change in alarm drills or alarms.
                If btnPauseOrResumeTimetable.Text = "Pause Bell Timetable" Then
                    'This should take care both conditions of: (1) Emergency alarm is not running; (2) Emergency alarm is running.
                    Call PauseBellTimetableAutomatically()

                ElseIf btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
                    ' A resume is refused while an emergency alarm runs, and the pause state is
                    ' left as it is.
                    If blnAlarmIsRunning Then
                        logControllerMessageAndAddToStatusBox("* An alarm is running. The class bell timetable cannot be resumed until the emergency alarm is finished or cleared.")
                    Else
                        Call ResumeBellTimetableAutomatically()
                    End If
                End If
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* PauseOrResumeBellTimetableByDrill() Exception: " & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Pauses both the timetable and the drill schedule for an emergency alarm. Each part is
    ''' skipped if its caption shows it is already paused.
    ''' </summary>
    Protected Sub PauseBellTimetableAndDrillScheduleAutomatically()
        If blnControllerIsClosing Then
            Exit Sub
        End If

        Try
            If lstboxStatus.InvokeRequired Then
                Dim d As New PauseBellTimetableAndDrillScheduleAutomaticallyCallback(AddressOf PauseBellTimetableAndDrillScheduleAutomatically)
                Invoke(d, strMessage)

            Else
                'This routine is triggered by the AutoUpdate service.
                'When the bell timetable is paused by system automatically, emergency alarm procedures will run asap.
                If btnPauseOrResumeTimetable.Text = "Pause Bell Timetable" Then
                    Call PauseBellTimetableAutomatically()
                End If

                If btnPauseOrResumeDrillSchedule.Text = "Pause Drill Schedule" Then
                    Dim strMessage As String
                    strMessage = "* The drill schedule is paused for an emergency alarm."

                    ' Stopping the drill timer keeps a scheduled drill from starting during the
                    ' alarm.
                    DrillSchedulingTimer.Stop()
                    blnDrillScheduleIsPaused = True
                    btnPauseOrResumeDrillSchedule.Text = "Resume Drill Schedule"

                    'Stop the currently running drill and replace it with the emergency alarm.
                    If blnDrillIsRunning Then
                        ' The running drill flag is cleared only if StopAlarm reports success.
                        If StopAlarm() Then
                            blnDrillIsRunning = False

                            logControllerMessageAndAddToStatusBox("The drill is stopped for an emergency alarm.")

                        End If
                    End If

                    iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Warning
                    iBellControllerIcon.BalloonTipTitle = "iBell Notification:"
                    iBellControllerIcon.BalloonTipText = strMessage
                    iBellControllerIcon.ShowBalloonTip(20000)

                    logControllerMessageAndAddToStatusBox(strMessage)

                End If

                ' On the UI-thread pass the All Clear flag is cleared whether or not anything was
                ' paused.
                blnAllClearIsRunning = False

            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("PauseBellTimetableAndDrillScheduleAutomatically() Exception: " & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Resumes whichever of the timetable and drill schedule is paused, then reloads today's
    ''' drills.
    ''' </summary>
    Protected Sub ResumeBellTimetableAndDrillScheduleAutomatically()
        If blnControllerIsClosing Then
            Exit Sub
        End If

        Try

            If lstboxStatus.InvokeRequired Then
                Dim d As New ResumeBellTimetableAndDrillScheduleAutomaticallyCallback(AddressOf ResumeBellTimetableAndDrillScheduleAutomatically)
                Invoke(d, strMessage)

            Else
                'At this point, the resumeBellTimetableAutomatically and LoadDayDrillSchedule procedures are both triggered by the fenlaLio routine.

                If btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
                    Call ResumeBellTimetableAutomatically()
                End If

                If btnPauseOrResumeDrillSchedule.Text = "Resume Drill Schedule" Then
                    ' The pending delayed-resume timer is stopped so the resume does not run a
                    ' second time.
                    ResumeDrillScheduleTimer.Stop()

                    Dim strMessage As String
                    strMessage = ""

                    ' A False result is read as no drills left today. The schedule is still marked
                    ' as resumed.
                    If Not LoadDayDrillScheduleAndSetupTimer(Today, True) Then
                        logControllerMessageAndAddToStatusBox("No more alarm drills today.")
                    End If

                    btnPauseOrResumeDrillSchedule.Text = "Pause Drill Schedule"
                    btnPauseOrResumeDrillSchedule.Enabled = True

                    strMessage = "The drill schedule is resumed."

                    logControllerMessageAndAddToStatusBox(strMessage)

                    iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Info
                    iBellControllerIcon.BalloonTipTitle = "iBell Infomation"
                    iBellControllerIcon.BalloonTipText = strMessage
                    iBellControllerIcon.ShowBalloonTip(4000)

                    btnPauseOrResumeDrillSchedule.Text = "Pause Drill Schedule"
                    blnDrillScheduleIsPaused = False

                    blnAlarmIsRunning = False
                    blnDrillIsRunning = False

                    Call CheckAndProcessDelayedUpdateRequest()
                End If

                Call CheckAndReduceStatusListboxSize()
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("ResumeBellTimetableAndDrillScheduleAutomatically() Exception: " & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Handles manual pause and resume. A manual pause needs a login, but a pause during an alarm,
    ''' drill or All Clear does not.
    ''' </summary>
    Private Sub btnPauseOrResumeTimetable_Click(sender As Object, e As EventArgs) Handles btnPauseOrResumeTimetable.Click
        ' Allow the manager or the admin to pause the bell. Users cannot pause the bell.
        Try

            If btnPauseOrResumeTimetable.Text = "Pause Bell Timetable" Then
                Dim strMessage As String
                strMessage = "* The bell timetable is paused"

                ' A login is asked for only when nothing is ringing. A cancelled or failed login
                ' leaves the timetable running.
                If Not (blnAlarmIsRunning Or blnDrillIsRunning Or blnAllClearIsRunning) Then
                    objLogin = New fclsLoginControllerPlus(True, False)

                    If objLogin.ShowDialog() = DialogResult.OK Then
                        strMessage = strMessage & " by " & objLogin.Username

                    Else
                        logControllerMessageAndAddToStatusBox("Login to pause the bell timetable is cancelled or failed.")
                        Exit Sub

                    End If

                ElseIf blnAlarmIsRunning Then
                    strMessage = strMessage & " for running an emergency alarm."

                ElseIf blnDrillIsRunning Then
                    strMessage = strMessage & " for running an alarm drill."

                End If

                ' Like the automatic pause, except the relay is not switched off here.
                BellRingDurationTimer.Stop()
                BellSchedulingTimer.Stop()

                blnBellTimetableIsPaused = True

                btnPauseOrResumeTimetable.Text = "Resume Bell Timetable"

                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Warning
                iBellControllerIcon.BalloonTipTitle = "iBell Notification:"
                iBellControllerIcon.BalloonTipText = strMessage
                iBellControllerIcon.ShowBalloonTip(20000)

                If blnRelayIsConnected Then
                    Call ChangeTrafficLightImage("Yellow_Light_vtl.bmp")
                End If

                logControllerMessageAndAddToStatusBox(strMessage)

            ElseIf btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
                ' Resume is blocked while an alarm or drill runs. An All Clear alone does not
                ' block it.
                If blnAlarmIsRunning Or blnDrillIsRunning Then
                    If blnAlarmIsRunning Then
                        logControllerMessageAndAddToStatusBox("* An alarm is running. The class bell timetable cannot be resumed until the alarm is finished or cleared.")

                    Else
                        logControllerMessageAndAddToStatusBox("* An alarm drill is running. The class bell timetable cannot be resumed until the drill is finished or cancelled.")
                    End If

                    Exit Sub
                End If

                'Quietly start BellSchedulingTimer, it will be enabled in the routine.
                blnBellTimetableIsPaused = False

                ' The flag is cleared just before the timer is rescheduled, and
                ' SetBellTimerForFirstBell restarts the scheduling timer.
                Call SetBellTimerForFirstBell(Today)

                btnPauseOrResumeTimetable.Text = "Pause Bell Timetable"

                Dim strMessage As String
                strMessage = "Class bell timetable is resumed."

                logControllerMessageAndAddToStatusBox(strMessage)

                If blnRelayIsConnected And blnDatabaseIsAccessible Then
                    ChangeTrafficLightImage("Green_Light_vtl.bmp")
                End If

                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Info
                iBellControllerIcon.BalloonTipTitle = "iBell Infomation"
                iBellControllerIcon.BalloonTipText = strMessage
                iBellControllerIcon.ShowBalloonTip(4000)

                ' The update timer is restarted and any update delayed during the pause is applied
                ' now.
                CheckUpdateTimer.Stop()

                CheckUpdateTimer.Start()

                Call CheckAndProcessDelayedUpdateRequest()
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* btnPauseOrResumeTimetable_Click() Exception: " & ex.Message)

        End Try
    End Sub

End Class
