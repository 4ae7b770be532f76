' Runs the form's emergency alarm, All-Clear and drill features. Local buttons and the Protected
' entry points for mobile users and scheduled drills first set the shared flags blnAlarmIsRunning,
' blnDrillIsRunning and blnAllClearIsRunning, then call StartEmergencyAlarmOrAllClear or
' StartAllClear. Those dispatch on intAlarmDeviceType to RunBellAlarm, which loads a named
' ring/pause pattern into objAlarmBellSettings and starts BellSchedulingTimer, and to
' RunAudioAlarm, which starts audio from settings looked up by the same name. StopAlarm is the
' common shutdown, and most paths pause the bell timetable and drill schedule before sounding and
' queue an automatic resume afterwards. The drill helpers turn the day's drill list into
' millisecond intervals for a scheduling timer.
Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Read only by RunAllClearByMobileOrDrill, which uses it to choose between running All-Clear
    ''' and just logging a stop; it is reset to False there once acted on.
    ''' </summary>
    Private blnIsMobileAllClearRequest As Boolean
    ''' <summary>
    ''' True while the current alarm belongs to a mobile alarm user. Every local start path sets it
    ''' False, and the mobile stop and All-Clear paths act only while it is True.
    ''' </summary>
    Private blnIsMobileAlarmUser As Boolean
    ''' <summary>
    ''' Gates every All-Clear prompt: when False, PromptAndRunAllClear shows nothing and returns
    ''' False, and RunAllClearByMobileOrDrill only logs that All-Clear is not set up.
    ''' </summary>
    Private blnAllClearIsSetup As Boolean

    'Alarm
    Private objAlarmAudioSettings As AlarmAudioSettings
    'Drills
    Private lngDrillRingMilliSeconds As Long

    ''' <summary>
    ''' Shared, so one value covers every instance of the form; the mobile paths reset it to False
    ''' once a mobile request has been carried out.
    ''' </summary>
    Private Shared blnIsMobileAlarmControlSet As Boolean

    ''' <summary>
    ''' Start or run the what is selected in the alarm name list box.
    ''' </summary>
    Private Sub btnStartAlarm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartAlarm.Click
        ' Exceptions from the dialog, the stop or the start are logged to the status box and
        ' traced to the Alarm Log, and the flags keep whatever values they had reached.
        Try
            ' With nothing selected, the user is told to pick a name or double-click one, and no
            ' confirmation dialog is shown.
            If lstboxAlarmNames.SelectedItems.Count > 0 Then
                If MessageBox.Show(("Are you sure you want to run an alarm?"), "Confirm Running an Alarm", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                    ' A running alarm is stopped first so its bell device, timers and audio
                    ' players are shut off before the new pattern starts.
                    If blnAlarmIsRunning Then
                        StopAlarm()
                    End If
                    PauseBellTimetableAndDrillScheduleAutomatically()
                    Dim strWhatIsSelected As String = CStr(lstboxAlarmNames.SelectedItem)
                    ' A local start clears the mobile-user mark so that a later
                    ' StopAlarmByMobileUser call, which acts only when that mark is set, leaves
                    ' this alarm running.
                    blnIsMobileAlarmUser = False

                    blnDrillIsRunning = False

                    ' blnAlarmIsRunning must be True before StartEmergencyAlarmOrAllClear runs,
                    ' because only then does it turn the list names "Fire Alarm" and "Lockdown
                    ' Alarm" into "Fire" and "Lockdown".
                    blnAlarmIsRunning = True
                    blnDrillIsRunning = False
                    blnAllClearIsRunning = False

                    If StartEmergencyAlarmOrAllClear(strWhatIsSelected) Then
                        logControllerMessageAndAddToStatusBox(strWhatIsSelected & " was started by local user.")
                    Else
                        logControllerMessageAndAddToStatusBox(strWhatIsSelected & " failed which was started by local user.")
                        ' Clearing the flag on failure lets the Clear button treat the form as
                        ' idle instead of asking to stop an alarm that never sounded.
                        blnAlarmIsRunning = False
                    End If

                End If
            Else
                objLog.ModelessDisplayAndLog("Please select an alarm name in the above list " & vbCrLf & "or double click on an alarm name to start immediately.", "Controller Plus Log")
            End If


        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* btnStartAlarm_Click() Exception: " & ex.Message)
            objLog.TraceLog("btnStartAlarm_Click() Exception: " & ex.Message, "Alarm Log")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when a bell pattern with at least one ring/pause pair and a next item was
    ''' loaded and the scheduling timer started, or when a combined device has no pattern and the
    ''' bell was simply switched on. Every other outcome is logged and returns False.
    ''' </summary>
    Private Function RunBellAlarm(ByVal strAlarmName As String) As Boolean
        Dim blnRtnValue As Boolean = False
        Try
            PauseBellTimetableAndDrillScheduleAutomatically()

            Dim objAlarm As BellAlarmNamePattern
            ' Get the time pattern for the bell alarm by name (alarm name)
            objAlarm = GetBellAlarmNamePatternByName(strAlarmName)

            If objAlarm IsNot Nothing Then
                ' The new settings replace whatever pattern the previous alarm or All-Clear left
                ' in objAlarmBellSettings.
                objAlarmBellSettings = New AlarmBellSettings(objAlarm.Name, objAlarm.Pattern)
            Else
                ' With a combined audio and bell device, a missing bell pattern still counts as
                ' success: the bell device is switched on with no timing, so the audio half of
                ' StartEmergencyAlarmOrAllClear decides the rest.
                If intAlarmDeviceType = eAlarmDeviceType.AudioAndBellType Then
                    TurnOnBellDevice()
                    blnRtnValue = True
                    ' No pattern runs, so the settings of an earlier alarm are not restarted.
                    Return blnRtnValue
                Else
                    logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strAlarmName & " is not set up.")
                    Return blnRtnValue
                End If

            End If

            ' Both checks must pass: a pattern with zero pairs, or one with no next item, is
            ' reported as "not set up" and the timer is left alone.
            If objAlarmBellSettings.RingPausePairNum > 0 Then
                If objAlarmBellSettings.NextBellItem IsNot Nothing Then
                    ' The first ring length comes from CurrentBellItem, while the check above is
                    ' on NextBellItem.
                    lngBellRingMilliSeconds = objAlarmBellSettings.CurrentBellItem.RingDurationMilliSec

                    ' A 2 ms interval makes the timer fire almost at once, so the first ring
                    ' starts without a visible delay.
                    BellSchedulingTimer.Interval = 2
                    BellSchedulingTimer.Start()

                    blnRtnValue = True

                Else
                    logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strAlarmName & " is not set up.")
                    Return blnRtnValue
                End If

            Else
                logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strAlarmName & " is not set up.")
                Return blnRtnValue
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* RunBellAlarm() Exception: " & ex.Message)
        End Try

        Return blnRtnValue
    End Function

    ''' <summary>
    ''' Has no Try block, so an exception from the lookup or from StartAudioAlarm reaches the
    ''' caller's Catch. The result is simply the value returned by StartAudioAlarm.
    ''' </summary>
    Private Function RunAudioAlarm(ByVal strAlarmName As String) As Boolean
        Dim blnRtnValue As Boolean = False

        objAlarmAudioSettings = GetAudioAlarm_AllClearSettingsByName(strAlarmName)


        Dim blnResult As Boolean = StartAudioAlarm(objAlarmAudioSettings)
        If Not blnResult Then
            Return blnRtnValue
        Else

            blnRtnValue = True
        End If
        Return blnRtnValue

    End Function

    ''' <summary>
    ''' Returns False on any device failure (in combined mode only when both halves fail), on an
    ''' empty name while an alarm is flagged running, or on an exception. Any device type other than
    ''' the three handled here falls through and returns True.
    ''' </summary>
    Private Function StartEmergencyAlarmOrAllClear(ByVal strName As String) As Boolean
        Dim blnRtnValue As Boolean = False
        Dim strEmergencyAlarmOrAllClear As String = strName

        Try
            ' The empty-name check and the name mapping run only while blnAlarmIsRunning is True.
            ' An "All Clear" request made after StopAlarm has cleared that flag therefore passes
            ' through unchanged.
            If blnAlarmIsRunning Then
                If String.IsNullOrEmpty(strEmergencyAlarmOrAllClear) Then
                    objLog.ModelessDisplayAndLog("Please selected an alarm name from the list box.", "Controller Plus Log")
                    Return False
                Else
                    If strEmergencyAlarmOrAllClear = "Fire Alarm" Then
                        strEmergencyAlarmOrAllClear = "Fire"
                    ElseIf strEmergencyAlarmOrAllClear = "Lockdown Alarm" Then
                        strEmergencyAlarmOrAllClear = "Lockdown"

                    End If
                End If
            End If

            ' Counts failed halves in combined mode. Only a count of 2 returns False: a missing
            ' bell pattern (count 1) with working audio still returns True.
            Dim intErrorCount As Integer = 0
            'Alarm
            If intAlarmDeviceType = eAlarmDeviceType.BellType Then
                ' A bell-only failure is shown and logged under both log names before returning
                ' False.
                If RunBellAlarm(strEmergencyAlarmOrAllClear) Then
                Else
                    objLog.ModelessDisplayAndLog("* Error: the alarm " & strEmergencyAlarmOrAllClear & " is not running.", "Controller Plus Log")
                    objLog.ModelessDisplayAndLog("* Error: the alarm " & strEmergencyAlarmOrAllClear & " is not running.", "Alarm Log")
                    Return False

                End If

            ElseIf intAlarmDeviceType = eAlarmDeviceType.AudioType Then
                If RunAudioAlarm(strEmergencyAlarmOrAllClear) Then
                Else
                    Return False

                End If
            ElseIf intAlarmDeviceType = eAlarmDeviceType.AudioAndBellType Then
                If RunBellAlarm(strEmergencyAlarmOrAllClear) Then

                Else
                    intErrorCount += 1
                End If
                If RunAudioAlarm(strEmergencyAlarmOrAllClear) Then

                Else
                    intErrorCount += 1
                End If
                If intErrorCount > 1 Then
                    Return False

                End If
            End If

            blnRtnValue = True

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* StartEmergencyAlarmOrAllClear() Exception: " & ex.Message)
            objLog.TraceLog("* StartEmergencyAlarmOrAllClear() Exception: " & ex.Message, "Alarm Log")
            Return blnRtnValue
        End Try

        Return blnRtnValue
    End Function

    ''' <summary>
    ''' Starts All-Clear on the configured device type. The bell timetable and drill schedule are
    ''' always paused first, and on success the flags end with only blnAllClearIsRunning set.
    ''' </summary>
    Private Function StartAllClear(ByVal strName As String) As Boolean
        Dim blnRtnValue As Boolean = False

        Dim strAllClear As String = strName
        Try
            PauseBellTimetableAndDrillScheduleAutomatically()

            ' This empty instance is replaced by the lookup result in each branch that uses it.
            Dim objAlarmBellNamePattern As New BellAlarmNamePattern

            Select Case intAlarmDeviceType
                Case eAlarmDeviceType.BellType
                    objAlarmBellNamePattern = GetBellAlarmNamePatternByName(strAllClear)

                    If objAlarmBellNamePattern IsNot Nothing Then
                        objAlarmBellSettings = New AlarmBellSettings(objAlarmBellNamePattern.Name, objAlarmBellNamePattern.Pattern)
                    Else

                        logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strAllClear & " is not set up.")
                        Return False
                    End If

                    If objAlarmBellSettings.RingPausePairNum > 0 Then
                        If objAlarmBellSettings.NextBellItem IsNot Nothing Then
                            lngBellRingMilliSeconds = objAlarmBellSettings.CurrentBellItem.RingDurationMilliSec
                            ' Stopping before setting the interval restarts the timer from zero,
                            ' even if a previous pattern left it running.
                            BellSchedulingTimer.Stop()
                            BellSchedulingTimer.Interval = 2
                            BellSchedulingTimer.Start()
                        Else

                            logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strAllClear & " is not set up.")
                            Return False

                        End If
                    Else

                        logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strAllClear & " is not set up.")
                        Return False

                    End If
                    blnRtnValue = True

                    Exit Select

                Case eAlarmDeviceType.AudioType
                    ' In audio-only mode the audio result alone decides the return value, and the
                    ' schedules are queued to resume after 10000 ms, that is 10 seconds, whether
                    ' or not audio started.
                    objAlarmAudioSettings = GetAudioAlarm_AllClearSettingsByName(strAllClear)


                    Dim blnResult As Boolean = StartAudioAlarm(objAlarmAudioSettings)
                    If blnResult Then
                        blnRtnValue = True

                    End If

                    AutoResumeDrillScheduleAndBellTimetableInGivenInterval(10000)

                    Exit Select

                Case eAlarmDeviceType.AudioAndBellType
                    'Alarm audio process
                    objAlarmAudioSettings = GetAudioAlarm_AllClearSettingsByName(strAllClear)


                    Dim blnResult As Boolean = StartAudioAlarm(objAlarmAudioSettings)
                    If blnResult Then
                        blnRtnValue = True

                    End If

                    ' The resume is queued before the bell half runs, so it is set even when the
                    ' bell half below returns False.
                    AutoResumeDrillScheduleAndBellTimetableInGivenInterval(10000)

                    objAlarmBellNamePattern = GetBellAlarmNamePatternByName(strAllClear)
                    ' With no "All Clear" bell pattern, default settings ring the bell for a fixed
                    ' 10000 ms. A pattern that exists but is empty, or has no next item, returns
                    ' False even if audio already started.
                    If objAlarmBellNamePattern Is Nothing Then
                        objAlarmBellSettings = New AlarmBellSettings()
                        lngBellRingMilliSeconds = 10000

                        BellSchedulingTimer.Interval = 2
                        BellSchedulingTimer.Start()

                        If blnDrillIsRunning Then
                            blnDrillIsRunning = False
                        End If

                    Else
                        objAlarmBellSettings = New AlarmBellSettings(objAlarmBellNamePattern.Name, objAlarmBellNamePattern.Pattern)

                        If objAlarmBellSettings.RingPausePairNum > 0 Then
                            If objAlarmBellSettings.NextBellItem IsNot Nothing Then
                                lngBellRingMilliSeconds = objAlarmBellSettings.CurrentBellItem.RingDurationMilliSec

                                BellSchedulingTimer.Interval = 2
                                BellSchedulingTimer.Start()


                                If blnDrillIsRunning Then
                                    blnDrillIsRunning = False
                                End If

                            Else

                                logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strAllClear & " is not set up.")
                                Return False

                            End If
                        Else

                            logControllerMessageAndAddToStatusBox("* Error: The alarm: " & strAllClear & " is not set up.")
                            Return False

                        End If
                    End If

                    If blnDrillIsRunning Then
                        blnDrillIsRunning = False
                    End If

                    Exit Select
                ' An unknown device type is logged, the result stays False, and the flags below
                ' are still set.
                Case Else

                    logControllerMessageAndAddToStatusBox("* Error: Unknown alarm device type: " & intAlarmDeviceType & ". Please check Alarm table in database.")
                    Exit Select
            End Select

            ' These run after every branch that did not return early, including the unknown-type
            ' branch. An exception instead leaves blnAllClearIsRunning False.
            blnAlarmIsRunning = False
            blnDrillIsRunning = False
            blnAllClearIsRunning = True

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* StartAllClear() Exception: " & ex.Message)
            objLog.TraceLog("* StartAllClear() Exception: " & ex.Message, "Alarm Log")
            blnAllClearIsRunning = False
            Return blnRtnValue
        End Try

        Return blnRtnValue
    End Function

    ''' <summary>
    ''' Returns False when All-Clear is not set up or an exception occurs. Once the dialog is
    ''' answered it returns True, even if StartAllClear then fails.
    ''' </summary>
    Private Function PromptAndRunAllClear() As Boolean
        Dim blnRtnValue As Boolean = False
        Try
            If blnAllClearIsSetup Then

                If MessageBox.Show(("Do you want to run All-Clear?"), "Confirm Running All-Clear", MessageBoxButtons.YesNo) = DialogResult.Yes Then
                    blnRtnValue = True
                    blnAllClearIsRunning = True

                    ' StartAllClear pauses the schedules again, so this extra pause only matters
                    ' if StartAllClear throws before reaching its own call.
                    PauseBellTimetableAndDrillScheduleAutomatically()

                    Dim strMessage As String = ""

                    If StartAllClear("All Clear") Then
                        strMessage = "All Clear is run by a local user."
                    Else
                        strMessage = "* Warming: Running All Clear failed."
                        ' For a mobile user the failure is traced twice: once here with the method
                        ' name, and again below with the plain message.
                        If blnIsMobileAlarmUser Then
                            objLog.TraceLog("PromptAndRunAllClear() Error:" & strMessage, "Alarm Log")
                        End If
                    End If

                    logControllerMessageAndAddToStatusBox(strMessage)
                    objLog.TraceLog(strMessage, "Alarm Log")

                Else
                    ' Declining All-Clear reloads today's drill schedule through
                    ' LoadDayDrillScheduleAndSetupTimer, passing True, and a False result is
                    ' reported as no more drills today.
                    blnAllClearIsRunning = False
                    If Not LoadDayDrillScheduleAndSetupTimer(Today(), True) Then
                        logControllerMessageAndAddToStatusBox("No more alarm drills today.")
                    End If
                    blnRtnValue = True

                End If

            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* PromptAndRunAllClear() Exception: " & ex.Message)
            objLog.TraceLog("* PromptAndRunAllClear() Exception: " & ex.Message, "Alarm Log")
            ' Exit Function returns the function's default value, False.
            Exit Function
        End Try

        Return blnRtnValue
    End Function


    ''' <summary>
    ''' An entry point that may be called from a thread other than the UI thread. It does nothing
    ''' once the controller is closing or when the current alarm does not belong to a mobile user.
    ''' </summary>
    Protected Sub StopAlarmByMobileUser()
        If blnControllerIsClosing Then
            Exit Sub

        End If
        ' Checking InvokeRequired on lstboxStatus detects a call from another thread.
        ' Control.Invoke then runs this same method on the form's UI thread and waits for it to
        ' finish.
        If Me.lstboxStatus.InvokeRequired Then
            Dim d As New StopAlarmByMobileUserCallback(AddressOf StopAlarmByMobileUser)
            Me.Invoke(d, New Object() {strMessage})
        Else
            Dim strMessage As String = "The alarm is stopped by a mobile alarm user."

            Try

                If blnIsMobileAlarmUser Then
                    Dim blnResult As Boolean = StopAlarm()
                    If blnResult Then

                        logControllerMessageAndAddToStatusBox(strMessage)
                        objLog.TraceLog(strMessage, "Alarm Log")

                        blnIsMobileAlarmUser = False
                        ' Only a successful stop clears the mobile mark and queues the schedules
                        ' to resume after 2 ms. A failed stop leaves both untouched.
                        AutoResumeDrillScheduleAndBellTimetableInGivenInterval(2)

                    End If
                End If

            Catch ex As Exception
                logControllerMessageAndAddToStatusBox("* StopAlarmByMobileUser() Exception: " & ex.Message)
                objLog.TraceLog("* StopAlarmByMobileUser() Exception: " & ex.Message, "Alarm Log")

            End Try


        End If
    End Sub


    ''' <summary>
    ''' Handles All-Clear when it comes from a mobile user or a running drill; when neither applies
    ''' it does nothing. It stops the current alarm first, then starts the "All Clear" alarm if one
    ''' is set up, and queues the schedules to resume after 10 seconds.
    ''' </summary>
    Protected Sub RunAllClearByMobileOrDrill()
        If blnControllerIsClosing Then
            Exit Sub

        End If
        If Me.lstboxStatus.InvokeRequired Then
            Dim d As New RunAllClearByMobileOrDrillCallback(AddressOf RunAllClearByMobileOrDrill)
            Me.Invoke(d, New Object() {strMessage})
        Else
            Dim blnIsMobileAlarmSettingsCleared As Boolean = False
            Dim strMessage As String = ""
            Try


                ' Pausing before StopAlarm keeps the timetable and drill schedule from firing
                ' while the alarm is switched over.
                If blnIsMobileAlarmUser Or blnDrillIsRunning Then
                    PauseBellTimetableAndDrillScheduleAutomatically()

                    Dim blnResult As Boolean = StopAlarm()
                    If blnResult Then
                        If blnIsMobileAlarmUser Then
                            ' Records that the mobile settings were cleared, so the Catch below
                            ' writes to the Alarm Log only in that case.
                            blnIsMobileAlarmSettingsCleared = blnIsMobileAlarmUser
                            blnIsMobileAlarmUser = False
                            blnIsMobileAlarmControlSet = False

                            ' A mobile stop without an All-Clear request only logs and returns. In
                            ' that branch the 10-second auto-resume below is not queued, so the
                            ' schedules stay paused by the call above.
                            If blnIsMobileAllClearRequest Then

                                strMessage = "All-Clear is run by a mobile alarm user."
                                blnIsMobileAllClearRequest = False

                            Else

                                strMessage = "The alarm is stopped by a mobile alarm user."

                                logControllerMessageAndAddToStatusBox(strMessage)
                                objLog.TraceLog(strMessage, "Alarm Log")

                                blnIsMobileAlarmUser = False

                                Exit Sub

                            End If
                        ElseIf blnDrillIsRunning Then
                            ' The mobile branch is checked first, so a drill running alongside a
                            ' mobile alarm is logged as a mobile request.
                            strMessage = "All-Clear is run by a scheduled drill."
                        End If

                        logControllerMessageAndAddToStatusBox(strMessage)
                        objLog.TraceLog(strMessage, "Alarm Log")

                        If blnAllClearIsSetup Then
                            blnAllClearIsRunning = True
                            ' blnAlarmIsRunning is already False after StopAlarm, so the name is
                            ' passed unchanged and the devices look up a pattern and settings
                            ' named "All Clear".
                            If StartEmergencyAlarmOrAllClear("All Clear") Then
                                ' RunBellAlarm has paused the schedules, which clears the flag.
                                blnAllClearIsRunning = True
                                strMessage = "All Clear started."
                            Else
                                strMessage = "* Warming: Running All Clear failed."
                            End If
                        Else

                            strMessage = "All-Clear is not set up yet."

                        End If

                        logControllerMessageAndAddToStatusBox(strMessage)
                        objLog.TraceLog(strMessage, "Alarm Log")

                        AutoResumeDrillScheduleAndBellTimetableInGivenInterval(10000)
                    End If
                End If

            Catch ex As Exception
                logControllerMessageAndAddToStatusBox("* RunAllClearByMobileOrDrill() Exception: " & ex.Message)
                If blnIsMobileAlarmSettingsCleared Then
                    objLog.TraceLog("* RunAllClearByMobileOrDrill() Exception: " & ex.Message, "Alarm Log")

                End If
            End Try


        End If
    End Sub

    ''' <summary>
    ''' Acts on the first running state in the order alarm, drill, All-Clear, and asks for
    ''' confirmation before stopping it. With nothing running, the button only offers All-Clear.
    ''' </summary>
    Private Sub btnClearAlarm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearAlarm.Click
        Dim _blnAlarmIsRunning As Boolean = blnAlarmIsRunning
        Dim _blnDrillIsRunning As Boolean = blnDrillIsRunning
        ' A snapshot taken before any flag changes, so the Catch can still tell whether a mobile
        ' alarm was in progress.
        Dim blnIsMobileAlarmSettingsCleared As Boolean = blnIsMobileAlarmUser

        Dim strMessage As String = ""

        Dim blnAlarmStopped As Boolean = False
        Dim blnDrillStopped As Boolean = False
        Dim blnAllClearStopped As Boolean = False

        Try
            If blnAlarmIsRunning Then
                Dim result = MessageBox.Show("Are you sure you want to stop the emergency alarm?", "Confirm Stopping Alarm", MessageBoxButtons.YesNo)
                If result = DialogResult.No Then
                    Exit Sub
                Else
                    strMessage = "Alarm is stopped by a local user."
                    blnAlarmStopped = True
                End If
            ElseIf blnDrillIsRunning Then
                Dim result = MessageBox.Show("Are you sure you want to cancel the drill?", "Confirm Cancelling the Drill", MessageBoxButtons.YesNo)
                If result = DialogResult.No Then
                    Exit Sub
                Else
                    strMessage = "Alarm drill is cancelled by a local user."
                    blnDrillStopped = True
                End If
            ElseIf blnAllClearIsRunning Then
                Dim result = MessageBox.Show("Are you sure you want to stop All-Clear?", "Confirm Stopping All-Clear", MessageBoxButtons.YesNo)
                If result = DialogResult.No Then
                    Exit Sub
                Else
                    strMessage = "All-Clear is stopped by a local user"
                    blnAllClearStopped = True
                End If

            Else
                ' Nothing is running, so the button works as the All-Clear prompt and skips the
                ' auto-resume below.
                PromptAndRunAllClear()
                Exit Sub

            End If

            If blnAlarmStopped Or blnDrillStopped Or blnAllClearStopped Then
                If blnIsMobileAlarmSettingsCleared Then
                    blnIsMobileAlarmUser = False

                End If

                ' If StopAlarm fails, nothing is logged, the flags stay as they are and no resume
                ' is queued.
                Dim blnResult As Boolean = StopAlarm()
                If blnResult Then
                    logControllerMessageAndAddToStatusBox(strMessage)

                    objLog.TraceLog(strMessage, "Alarm Log")

                    blnAllClearIsRunning = False
                    blnDrillIsRunning = False
                    ' Stopping All-Clear itself does not prompt again; stopping an alarm or a
                    ' drill offers All-Clear straight away.
                    If blnAllClearStopped Then
                    Else
                        PromptAndRunAllClear()

                    End If

                    ' The resume is queued after any All-Clear prompt returns, so All-Clear's own
                    ' 10-second resume and this one can both be pending.
                    AutoResumeDrillScheduleAndBellTimetableInGivenInterval(10000)
                End If
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* btnClearAlarm_Click() Exception: " & ex.Message)
            If blnIsMobileAlarmSettingsCleared Then
                objLog.TraceLog("* btnClearAlarm_Click() Exception: " & ex.Message, "Alarm Log")
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when an exception occurs. The running flag is cleared before any device
    ''' call, so it stays False even if that call fails.
    ''' </summary>
    Private Function StopAlarm() As Boolean
        Try
            blnAlarmIsRunning = False

            TurnOffBellDevice()

            Stop7TimersAndAudioPlayersForClearAlarm()

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* StopAlarm() Exception: " & ex.Message)
            objLog.TraceLog("StopAlarm() Exception: " & ex.Message, "Alarm Log")
            Return False

        End Try
        Return True

    End Function

    ''' <summary>
    ''' Returns milliseconds from now until the first alarm-type drill on dtDate whose time is still
    ''' ahead. It always scans from the start of the day's list and skips non-alarm entries and past
    ''' times. Example: a drill at 10:00:00 with the clock at 09:58:30.400 gives a span of 89.6 s,
    ''' rounded up to 90, so 90000 is returned.
    ''' </summary>
    Private Function GetFirstIntervalForDrillSchedulingTimer(ByVal dtDate As DateTime) As Long
        Dim lngInterval As Long = -2

        Dim dtDrillTime As DateTime
        Dim objTimeSpan As TimeSpan

        Dim objDrill As New DrillTypeNameTime
        Dim blnSkip As Boolean = True

        Try
            ' A negative DrillNum returns 0 without touching the list index. An exception also
            ' returns 0 through Exit Function.
            If objDayDrillSettings.DrillNum < 0 Then
                Return 0
            Else
                objDayDrillSettings.ResetIndex()

                While blnSkip
                    objDrill = objDayDrillSettings.NextDrill()
                    If objDrill IsNot Nothing Then

                        If objDrill.IsAlarm Then
                            ' The date and the drill time are joined as text and parsed again, so
                            ' the result depends on both formatting and parsing with the current
                            ' culture.
                            dtDrillTime = Convert.ToDateTime(dtDate & " " & objDrill.Time)

                            objTimeSpan = dtDrillTime.Subtract(Now)
                            ' Only Hours, Minutes and Seconds are used, so any whole days in the
                            ' span are ignored. For a negative span all three parts are negative,
                            ' which gives a negative total.
                            lngInterval = (objTimeSpan.Hours * 3600 + objTimeSpan.Minutes * 60 + objTimeSpan.Seconds)
                            ' A positive fractional second rounds the wait up, so the timer never
                            ' fires before the drill time.
                            If (objTimeSpan.Milliseconds > 0) Then
                                lngInterval += 1
                            End If

                            If lngInterval > 0 Then blnSkip = False

                        End If

                    Else
                        ' Reaching the end of the list without a future alarm drill gives -2
                        ' (later -2000) and marks the drill ring length as -1.
                        lngInterval = -2
                        lngDrillRingMilliSeconds = -1
                        blnSkip = False

                    End If

                End While

                ' Values of 0 and -1 are raised by one. -2, which means no drill, is left as it
                ' is.
                If lngInterval < 1 And lngInterval > -2 Then
                    lngInterval += 1
                End If
                'The custom days time must be later than this second to make it startable.
                If lngInterval >= 1 Then

                    Dim strMessage As String = ""

                    If objDrill.IsAlarm Then
                        strMessage = objDrill.Name & " alarm drill start time: " & objDrill.Time.ToLongTimeString
                    End If
                    logControllerMessageAndAddToStatusBox(strMessage)

                End If

            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* GetFirstIntervalForDrillSchedulingTimer() Exception: " & ex.Message)
            Exit Function

        End Try

        ' The result is converted from seconds to milliseconds, so -2 becomes -2000.
        Return lngInterval * 1000
    End Function

    ''' <summary>
    ''' Moves one entry on from the list's current position, without resetting it, and counts
    ''' non-alarm entries too. The result in milliseconds can be zero or negative when that entry is
    ''' already past. At the end of the list it returns -1000 and disables the pause button.
    ''' </summary>
    Private Function GetNextIntervalForDrillSchedulingTimer() As Long
        Dim lngInterval As Long = -1

        Dim dtDrillTime As DateTime
        Dim objTimeSpan As TimeSpan

        Dim objDrill As New DrillTypeNameTime
        Dim strMessage As String = ""
        Try
            objDrill = objDayDrillSettings.NextDrill()

            If objDrill IsNot Nothing Then
                ' Uses Today() rather than a passed date, so it is only correct for the current
                ' day's list.
                dtDrillTime = Convert.ToDateTime(Today() & " " & objDrill.Time)

                objTimeSpan = dtDrillTime.Subtract(DateTime.Now)
                lngInterval = (objTimeSpan.Hours * 3600 + objTimeSpan.Minutes * 60 + objTimeSpan.Seconds)
                If (objTimeSpan.Milliseconds > 0) Then
                    lngInterval += 1
                End If

                If lngInterval > 0 Then

                    If objDrill.IsAlarm Then
                        strMessage = "Next alarm drill " & objDrill.Name & " start time: " & objDrill.Time.ToLongTimeString
                    Else
                        ' A non-alarm entry is announced only for a bell-only device, and a past
                        ' entry is not announced at all.
                        If intAlarmDeviceType = eAlarmDeviceType.BellType Then
                            strMessage = objDrill.Name & " start time: " & objDrill.Time.ToLongTimeString
                        End If

                    End If
                End If

            Else
                lngInterval = -1
                lngDrillRingMilliSeconds = -1
                strMessage = "No more alarm drill today."
                btnPauseOrResumeDrillSchedule.Enabled = False
                ' With nothing left to pause, the paused flag is reset so the schedule is not
                ' reported as paused.
                blnDrillScheduleIsPaused = False

            End If
            If Not String.IsNullOrEmpty(strMessage) Then
                logControllerMessageAndAddToStatusBox(strMessage)
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* GetNextIntervalForDrillSchedulingTimer() Exception: " & ex.Message)

        End Try

        Return lngInterval * 1000
    End Function

    ''' <summary>
    ''' A drill never overrides a running alarm or All-Clear: in that case it only clears the drill
    ''' flag and returns. Otherwise it silences any bell or audio bell and pauses the timetable, but
    ''' leaves the drill schedule running.
    ''' </summary>
    Private Sub StopBellAndPauseTimetableForDrill()
        Try
            If blnAlarmIsRunning Or blnAllClearIsRunning Then
                blnDrillIsRunning = False
                Exit Sub

            Else
                blnDrillIsRunning = True
            End If

            TurnOffBellDevice()
            If intBellDeviceType = eBellDeviceType.AudioBellType Then
                AxWindowsMediaPlayer.Ctlcontrols.stop()
                AxWindowsMediaPlayer.close()

            End If
            If Not blnBellTimetableIsPaused Then
                ' PerformClick runs the button's own Click handler, which toggles the pause. That
                ' is why it is clicked only when the timetable is not already paused.
                btnPauseOrResumeTimetable.PerformClick()

            End If

            ' The button caption is the only sign of a manual ring in progress; clicking it while
            ' it reads "Stop Bell" ends that ring.
            If btnRingOrStopBell.Text = "Stop Bell" Then
                btnRingOrStopBell.PerformClick()
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* StopBellAndPauseTimetableForDrill() Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Silences any bell and pauses both the timetable and the drill schedule, each through its
    ''' toggle button and only when it is not already paused, so a second call does not resume them.
    ''' </summary>
    Private Sub StopBellAndPauseTimetableAndDrillForAlarm()
        Try
            TurnOffBellDevice()
            If intBellDeviceType = eBellDeviceType.AudioBellType Then
                AxWindowsMediaPlayer.Ctlcontrols.stop()
                AxWindowsMediaPlayer.close()

            End If
            If Not blnBellTimetableIsPaused Then
                btnPauseOrResumeTimetable.PerformClick()

            End If
            If Not blnDrillScheduleIsPaused Then
                btnPauseOrResumeDrillSchedule.PerformClick()

            End If
            If btnRingOrStopBell.Text = "Stop Bell" Then
                btnRingOrStopBell.PerformClick()
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* StopBellAndPauseTimetableAndDrillForAlarm() Exception: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Starts the "Fire Alarm" for a mobile user or a scheduled drill, moving onto the UI thread
    ''' first when called from another thread, and does nothing while the controller is closing. The
    ''' log message depends on who asked.
    ''' </summary>
    Protected Sub RunFireAlarmByMoblieOrDrill()
        Dim strMessage As String = ""
        ' A snapshot taken before any change, because blnIsMobileAlarmUser is reset to False once
        ' the alarm starts.
        Dim blnRequesterIsIsMobileAlarmUser As Boolean = blnIsMobileAlarmUser
        Try
            If blnControllerIsClosing Then
                Return
            Else
                If Me.lstboxStatus.InvokeRequired Then
                    Dim d As New RunFireAlarmByMoblieOrDrillCallback(AddressOf RunFireAlarmByMoblieOrDrill)
                    Me.Invoke(d, New Object() {strMessage})
                Else

                    StopAlarm()
                    ' StopAlarm clears blnAlarmIsRunning, so it is set again here. Without it
                    ' StartEmergencyAlarmOrAllClear would not turn "Fire Alarm" into "Fire".
                    blnAlarmIsRunning = True

                    If blnDrillIsRunning Then
                        ' A drill pauses through PauseOrResumeBellTimetableByDrill, while a mobile
                        ' request pauses both the timetable and the drill schedule.
                        PauseOrResumeBellTimetableByDrill()
                    ElseIf blnIsMobileAlarmUser Then
                        PauseBellTimetableAndDrillScheduleAutomatically()
                    End If

                    If StartEmergencyAlarmOrAllClear("Fire Alarm") Then
                        If blnRequesterIsIsMobileAlarmUser Then
                            strMessage = "* Fire alarm applied by a mobile alarm user."
                            blnIsMobileAlarmControlSet = False

                            objLog.TraceLog(strMessage, "Alarm Log")

                            blnIsMobileAlarmUser = False
                        ElseIf blnDrillIsRunning Then
                            strMessage = "* Fire alarm applied by a scheduled drill."
                        Else
                            strMessage = "Error: * Fire alarm applied unexpectedly."
                        End If

                        logControllerMessageAndAddToStatusBox(strMessage)

                    Else
                        ' On failure the flag is cleared, so the Clear button does not ask to stop
                        ' an alarm that never sounded.
                        blnAlarmIsRunning = False
                    End If
                End If
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* RunFireAlarmByMoblieOrDrill() Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The lockdown counterpart of RunFireAlarmByMoblieOrDrill, with the same thread handling, flag
    ''' order and messages. "Lockdown Alarm" is turned into "Lockdown" because blnAlarmIsRunning is
    ''' set first.
    ''' </summary>
    Protected Sub RunLockdownAlarmByMoblieOrDrill()
        Dim strMessage As String = ""
        ' A snapshot taken before the mobile mark is reset, so the message still names a mobile
        ' requester.
        Dim blnRequesterIsIsMobileAlarmUser As Boolean = blnIsMobileAlarmUser

        Try
            If blnControllerIsClosing Then
                Return
            Else
                If Me.lstboxStatus.InvokeRequired Then
                    Dim d As New RunLockdownAlarmByMoblieOrDrillCallback(AddressOf RunLockdownAlarmByMoblieOrDrill)
                    Me.Invoke(d, New Object() {strMessage})
                Else
                    StopAlarm()
                    ' The flag is set again after StopAlarm cleared it; the name mapping in
                    ' StartEmergencyAlarmOrAllClear depends on it.
                    blnAlarmIsRunning = True

                    If blnDrillIsRunning Then
                        PauseOrResumeBellTimetableByDrill()
                    ElseIf blnIsMobileAlarmUser Then
                        PauseBellTimetableAndDrillScheduleAutomatically()
                    End If

                    If StartEmergencyAlarmOrAllClear("Lockdown Alarm") Then
                        If blnRequesterIsIsMobileAlarmUser Then
                            strMessage = "* Lockdown alarm applied by a mobile alarm user."
                            blnIsMobileAlarmControlSet = False

                            objLog.TraceLog(strMessage, "Alarm Log")

                            blnIsMobileAlarmUser = False
                        ElseIf blnDrillIsRunning Then
                            strMessage = "* Lockdown alarm applied by a scheduled drill."
                        Else
                            strMessage = "Error: * Lockdown alarm applied unexpectedly."
                        End If

                        logControllerMessageAndAddToStatusBox(strMessage)

                    Else
                        blnAlarmIsRunning = False
                    End If

                End If
            End If

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* LockdownAlarmRunByMoblieOrDrill() Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A local Fire button. Clearing the mobile and drill flags makes the stop and All-Clear paths
    ''' treat the alarm as local, and blnAlarmIsRunning is set before the start so the name maps to
    ''' "Fire".
    ''' </summary>
    Private Sub btnFire_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFire.Click
        Try
            Dim result = MessageBox.Show("Are you sure you want to run Fire alarm?", "Confirm Fire Alarm", MessageBoxButtons.YesNo)

            If result = DialogResult.Yes Then
                StopAlarm()
                blnIsMobileAlarmUser = False
                blnDrillIsRunning = False

                blnAlarmIsRunning = True
                PauseBellTimetableAndDrillScheduleAutomatically()

                If StartEmergencyAlarmOrAllClear("Fire Alarm") Then
                    logControllerMessageAndAddToStatusBox("* Fire alarm applied by a local user.")
                Else
                    blnAlarmIsRunning = False
                End If
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* btnFire_Click() Exception: " & ex.Message)
            objLog.TraceLog("btnFire_Click() Exception: " & ex.Message, "Alarm Log")
        End Try
    End Sub

End Class
