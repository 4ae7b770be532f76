' Drives the daily class bell timetable: it loads the day's bell row from an OLE DB database, arms
' BellSchedulingTimer for the next bell, ends each ring after its duration, and pauses or resumes
' the drill schedule. SetupBellTimetableAndTimer calls LoadDayBellTimetable to fill
' objBellSettings, then SetBellTimerForFirstBell, which asks
' GetFirstIntervalForBellSchedulingTimer for a delay in milliseconds; later bells come from
' GetNextIntervalForBellSchedulingTimer, which carries on from where that walk stopped. Both
' interval functions also set lngBellRingMilliSeconds for the coming ring. When a bell falls on a
' drill time, they pause the timetable by clicking its button. Button captions double as pause
' state, so the caption checks must stay in step with the shared flags blnBellTimetableIsPaused,
' blnAlarmIsRunning and blnDrillIsRunning.
Imports System.Data.OleDb
Imports System.Threading
Imports WMPLib

Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared connection string; LoadDayBellTimetable builds its OleDbConnection from it for both
    ''' the read and the adoption update.
    ''' </summary>
    Private Shared strDbConnectionString As String
    ''' <summary>
    ''' The day's bell timetable as last loaded: bell string, day number and adoption flag, walked
    ''' bell by bell by the interval functions.
    ''' </summary>
    Private objBellSettings As DayBellSettings
    ''' <summary>
    ''' Time text appended straight onto Today's date string to form the loading moment, so the two
    ''' must parse together as one date and time.
    ''' </summary>
    Private strMidnightAutoLoadingTime As String
    ''' <summary>
    ''' While False, SetupIntervalForMidnightOperationTimer rearms its timer at 10 ms whenever the
    ''' loading moment is 1 s or less away or already past.
    ''' </summary>
    Private blnTomorrowSettingsIsLoaded As Boolean

#Region "Pausing or resuming the drill schedule"
    ''' <summary>
    ''' The caption is the state: "Pause Drill Schedule" means the schedule is running. Pausing
    ''' during an emergency alarm needs no login and also pauses the bell timetable; otherwise a
    ''' login is required and the username goes into the notice.
    ''' </summary>
    Private Sub btnPauseOrResumeDrillSchedule_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPauseOrResumeDrillSchedule.Click
        Try
            If btnPauseOrResumeDrillSchedule.Text = "Pause Drill Schedule" Then
                Dim strMessageStart As String = "* The drill schedule is paused "
                If blnAlarmIsRunning Then
                    strMessageStart = strMessageStart & "for running an emergency alarm."
                    PauseBellTimetableAndDrillScheduleAutomatically()
                Else
                    objLogin = New fclsLoginControllerPlus(True, False)
                    Dim loginResult As DialogResult = objLogin.ShowDialog
                    ' Any dialog result other than OK abandons the pause with the caption, flag
                    ' and timer unchanged.
                    If Not (loginResult = DialogResult.OK) Then
                        logControllerMessageAndAddToStatusBox("Login to pause the drill schedule failed or cancelled.")
                        Exit Sub
                    End If
                    strMessageStart = strMessageStart & "by " & (objLogin.Username)
                End If
                blnDrillScheduleIsPaused = True
                btnPauseOrResumeDrillSchedule.Text = "Resume Drill Schedule"
                ' The drill timer is stopped whether or not a drill is running at this moment.
                DrillSchedulingTimer.Stop()
                ' VB evaluates left to right here, so StopAlarm is called only when a drill is
                ' running and no emergency alarm is; the block runs only if that stop succeeds,
                ' then pauses the timetable and asks for it to resume after the given interval.
                If blnDrillIsRunning And Not blnAlarmIsRunning AndAlso StopAlarm() Then
                    blnDrillIsRunning = False
                    PauseBellTimetableAndDrillScheduleAutomatically()
                    logControllerMessageAndAddToStatusBox("The drill is stopped by user.")
                    AutoResumeBellTimetableInGivenInterval(2)
                    ' The resumed message relies on the timetable caption already showing the
                    ' running state.
                    If btnPauseOrResumeTimetable.Text = "Pause Bell Timetable" Then logControllerMessageAndAddToStatusBox("The class bell timetable is resumed..")
                    CheckAndReduceStatusListboxSize()
                End If
                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Warning
                iBellControllerIcon.BalloonTipTitle = "iBell Notification:"
                iBellControllerIcon.BalloonTipText = strMessageStart
                ' The warning balloon is requested for 20000 ms, longer than the 4000 ms used for
                ' the resume notice.
                iBellControllerIcon.ShowBalloonTip(20000)
                logControllerMessageAndAddToStatusBox(strMessageStart)

            ElseIf btnPauseOrResumeDrillSchedule.Text = "Resume Drill Schedule" Then
                ' Resuming is refused while an emergency alarm runs; caption and flag stay in the
                ' paused state.
                If blnAlarmIsRunning Then
                    logControllerMessageAndAddToStatusBox("An emergency alarm is running. The drill schedule cannot be resumed until the alarm is finished or cleared.")
                    Exit Sub
                Else
                    Dim strMessage As String = ""
                    ' Reloads today's drill schedule; when it returns False the button is
                    ' disabled, leaving nothing to pause for the rest of today.
                    Dim blnHasTodayDrillSettings As Boolean = LoadDayDrillScheduleAndSetupTimer(Today, True)
                    If blnHasTodayDrillSettings Then
                        btnPauseOrResumeDrillSchedule.Enabled = True
                        strMessage = "The drill schedule is resumed."
                        logControllerMessageAndAddToStatusBox(strMessage)
                        iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Info
                        iBellControllerIcon.BalloonTipTitle = "iBell Infomation"
                        iBellControllerIcon.BalloonTipText = strMessage
                        iBellControllerIcon.ShowBalloonTip(4000)
                    Else
                        logControllerMessageAndAddToStatusBox("The drill schedule is resumed. No more alarm drill today.")
                        btnPauseOrResumeDrillSchedule.Enabled = False
                    End If
                End If
                ' Both resume outcomes end with the caption and flag showing an unpaused schedule.
                btnPauseOrResumeDrillSchedule.Text = "Pause Drill Schedule"
                blnDrillScheduleIsPaused = False
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox(" btnPauseOrResumeTimetable_Click() Exception: " & ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Exit needs a Yes confirmation and then a login with exit rights; answering No only moves
    ''' focus back to btnHide.
    ''' </summary>
    Private Sub btnExitController_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExitController.Click
        Try
            Dim confirmExiting As DialogResult = MessageBox.Show("Exiting the Controller application will stop the iBell system " & _
                "from working." & vbCrLf & "Are you sure you want to proceed?", "Exit iBell Controller Plus", _
                MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
            If confirmExiting = Windows.Forms.DialogResult.Yes Then
                objLogin = New fclsLoginControllerPlus(True, True)
                Dim loginResult As Integer = objLogin.ShowDialog
                ' The login result is compared with DialogResult values: 7 is No (no exit
                ' permission), 3 is Abort (five refused tries), 2 is Cancel, 1 is OK.
                If loginResult = 7 Or loginResult = 3 Then
                    objLog.ModelessDisplayAndLog("You do not have permission to exit the iBell Controller Plus program.", "Controller Plus Log")
                    Exit Sub
                ElseIf loginResult = 2 Then
                    Exit Sub
                ElseIf loginResult = 1 Then
                    ' Stops timers and audio, turns the bell device off and disposes the tray
                    ' icon; the server worker is cancelled here only if the mobile alarm is set
                    ' and its server was started.
                    StopAllTimersAndAudioPlayersForCloseController()
                    TurnOffBellDevice()
                    iBellControllerIcon.Dispose()
                    If blnIsMobileAlarmSet And blnIsMobileAlarmServerStarted Then
                        If Not bgwWorkerOnServer Is Nothing Then
                            bgwWorkerOnServer.CancelAsync()
                            objLog.ModelessDisplayAndLog(strcstStopServerNote, "Controller Plus Log")
                            objLog.TraceLog(strcstStopServerNote, "Alarm Log")
                        End If
                    End If
                End If

                ' Any login result other than 7, 3 or 2 reaches these steps, which log the exit,
                ' stop timers again, cancel the server worker and close the form.
                objLog.ModelessDisplayAndLog("iBell Controller Plus is exited by Administrator.", "Controller Plus Log")
                objLog.TraceLog("------ End of iBell Controller Plus ------ ", "Controller Plus Log")
                objLog.TraceLog("iBell Controller Plus is exited by Administrator.", "Alarm Log")
                StopAllTimersAndAudioPlayersForCloseController()
                bgwWorkerOnServer.CancelAsync()
                objLog.TraceLog(strcstStopServerNote, "Controller Plus Log")
                objLog.TraceLog(strcstStopServerNote, "Alarm Log")

                blnIsMobileAlarmServerStarted = False
                ' Set before Me.Close so it already reads True while the form's closing events
                ' run.
                blnControllerIsClosing = True
                Me.Close()

            Else
                btnHide.Focus()
            End If

        Catch ex As Exception
            objLog.ModelessDisplayAndLog("btnExitController_Click() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub


    ''' <summary>
    ''' Arms MidnightOperationTimer to fire at today's date plus strMidnightAutoLoadingTime. Worked:
    ''' at 23:58:30.400 with a load time of 23:59:00 the span is 29.6 s, giving 29 s plus 1 for the
    ''' 600 ms remainder, so the interval is 30000 ms.
    ''' </summary>
    Private Sub SetupIntervalForMidnightOperationTimer()
        Try
            Dim lngIntervalForMidnightCheck As Long
            Dim dtTomorrowLoadDateTime As Date = CDate(CStr(Today) & strMidnightAutoLoadingTime)
            Dim dtNow As Date = Now
            Dim intervalTillMidnightOper As TimeSpan = dtTomorrowLoadDateTime.Subtract(Now)
            ' Only the hours, minutes and seconds components are summed; a moment already passed
            ' gives negative components, and the round-up applies only to a positive millisecond
            ' remainder.
            lngIntervalForMidnightCheck = intervalTillMidnightOper.Hours * 3600 + intervalTillMidnightOper.Minutes * 60 + intervalTillMidnightOper.Seconds
            If intervalTillMidnightOper.Milliseconds > 0 Then
                lngIntervalForMidnightCheck += 1
            End If
            ' At 1 s or less the timer is rearmed to 10 ms, but only while tomorrow's settings are
            ' not yet loaded; once they are, the timer is left untouched.
            If lngIntervalForMidnightCheck > 1 Then
                MidnightOperationTimer.Stop()
                MidnightOperationTimer.Interval = lngIntervalForMidnightCheck * 1000
                MidnightOperationTimer.Start()
                logControllerMessageAndAddToStatusBox("Tomorrow's data loading time is set up.")
            Else
                If blnTomorrowSettingsIsLoaded = False Then ''if load schedules are failed, check every 10 ms.
                    MidnightOperationTimer.Stop()
                    MidnightOperationTimer.Interval = 10
                    MidnightOperationTimer.Start()
                End If
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("SetupIntervalForMidnightOperationTimer() Exception: " & ex.Message)
        End Try
    End Sub

#Region "Bell Timetable and bell timer per day"
    ''' <summary>
    ''' Returns True whenever the day's row was loaded: settings already adopted return at once with
    ''' the timer untouched, a day with bells arms the timer for its first bell, and a day with none
    ''' stops the bell timer. A failed load or an exception returns False.
    ''' </summary>
    Private Function SetupBellTimetableAndTimer(ByVal dtDate As Date) As Boolean
        SetupBellTimetableAndTimer = False
        Try
            If LoadDayBellTimetable(dtDate) Then
                If objBellSettings.BellAdopted Then
                    Return True
                ElseIf objBellSettings.NumOfBells > 0 Then
                    SetBellTimerForFirstBell(dtDate)
                Else
                    BellSchedulingTimer.Stop()
                    logControllerMessageAndAddToStatusBox("No class bell settings on " & dtDate.ToString("d"))
                End If
                SetupBellTimetableAndTimer = True
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("SetupBellTimetableAndTimer() Exception: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reads one day's bell row, then marks it adopted with today's date. Odd-numbered years use
    ''' the Odd procedures and table, even ones the Even procedures and table, chosen from the year
    ''' number mod 2.
    ''' </summary>
    Private Function LoadDayBellTimetable(ByVal dtDate As Date) As Boolean
        LoadDayBellTimetable = False
        ' Static, so it survives across calls: the first call in the process loads the bell string
        ' even for an adopted row, while later calls take the early return for adopted rows.
        Static firstRun As Boolean = True
        Dim blnIsLoaded As Boolean = False

        Try
            Dim strSelectCmdText As String = ""
            Dim strUpdateCmdText As String = ""
            Dim bellConnection As New OleDbConnection(strDbConnectionString)
            Dim objCmd As New OleDbCommand
            objCmd.Connection = bellConnection
            Dim strTable As String = ""

            Dim intDayNo As Integer = dtDate.DayOfYear
            Dim intYearNo As Integer = dtDate.Year
            If CBool(intYearNo Mod 2) Then
                strSelectCmdText = "EXECUTE spGetRowInSpecificDayOdd"
                strUpdateCmdText = "EXECUTE spUpdateSettingsAdoptedInSpecificDayOdd"
                strTable = "SpecificDayOdd"
            Else
                strSelectCmdText = "EXECUTE spGetRowInSpecificDayEven"
                strUpdateCmdText = "EXECUTE spUpdateSettingsAdoptedInSpecificDayEven"
                strTable = "SpecificDayEven"
            End If

            objCmd.CommandText = strSelectCmdText
            ' The OLE DB provider binds parameters by position, so the day number must be added
            ' before the year number to match the procedure; the names are not used for matching.
            Dim parDayNo As New OleDbParameter
            Dim parYearNo As New OleDbParameter
            parDayNo.ParameterName = "inDayNo"
            parDayNo.OleDbType = OleDbType.Integer
            parDayNo.Size = 20
            parDayNo.Value = intDayNo
            objCmd.Parameters.Add(parDayNo)

            parYearNo.ParameterName = "inYearNo"
            parYearNo.OleDbType = OleDbType.Integer
            parYearNo.Size = 20
            parYearNo.Value = intYearNo
            objCmd.Parameters.Add(parYearNo)

            Try
                bellConnection.Open()
                blnDatabaseIsAccessible = True
                Dim drResult As OleDbDataReader = objCmd.ExecuteReader

                ' Three result shapes are told apart: a row, an empty result with columns, and a
                ' result with no columns. Only the first sets blnIsLoaded and leads on to the
                ' adoption update.
                If drResult.HasRows And drResult.FieldCount > 0 Then
                    drResult.Read()
                    If firstRun Then          ''for the start up of this function
                        firstRun = False
                        logControllerMessageAndAddToStatusBox("Loading bell timetable on " & dtDate.ToShortDateString)
                    ElseIf CBool(drResult("Settings_Adopted")) Then
                        objBellSettings.BellAdopted = True
                        drResult.Close()
                        bellConnection.Close()
                        Return True
                    End If
                    objBellSettings.BellAdopted = False
                    objBellSettings.DayNo = CInt(drResult("Day_No"))
                    Dim strBellString As String = CStr(drResult("Bell_Settings"))
                    drResult.Close()
                    bellConnection.Close()
                    ' An empty bell string still counts as loaded, so the row is still marked
                    ' adopted.
                    If String.IsNullOrEmpty(strBellString) Then
                        objBellSettings.BellString = ""
                        logControllerMessageAndAddToStatusBox("The bell timetable on " & dtDate.ToShortDateString & " was not set.")
                    Else
                        objBellSettings.BellString = strBellString
                        logControllerMessageAndAddToStatusBox("The bell timetable on " & dtDate.ToShortDateString & " was loaded.")
                    End If
                    blnIsLoaded = True     ''Continue to load the bell schedule

                ElseIf Not drResult.HasRows And drResult.FieldCount > 0 Then
                    'Table is empty
                    logControllerMessageAndAddToStatusBox("* The bell timetable on " & dtDate.ToShortDateString & " was not found.")
                    bellConnection.Close()

                ElseIf Not drResult.HasRows And drResult.FieldCount < 1 Then
                    ' No column is selected
                    logControllerMessageAndAddToStatusBox("* Error: no data was found in database table: " & strTable)
                    bellConnection.Close()

                Else
                    bellConnection.Close()   ''Other cases
                End If
            Catch ex As Exception
                ' Records the lost database so the status checker reports it as not accessible.
                blnDatabaseIsAccessible = False
                objLog.ModelessDisplayAndLog("LoadDayBellTimetable() Exception on opening " & strTable & " datatable: " & ex.Message, "Controller Plus Log")
                Exit Function
            Finally
                ' Closing in Finally also covers the early Return True and the exception path.
                bellConnection.Close()
            End Try

            ' With no row read there is nothing to mark.
            If Not blnIsLoaded Then Exit Function
            ' A fresh command keeps the select's two parameters from being sent along with the
            ' update.
            objCmd = New OleDbCommand
            objCmd.Connection = bellConnection
            objCmd.CommandText = strUpdateCmdText

            ' Parameter order must match the update procedure: the day number read from the row,
            ' the adopted flag, then today's date.
            Dim parUpdate1 As New OleDbParameter
            parUpdate1.ParameterName = "inDayNo"
            parUpdate1.OleDbType = OleDbType.Integer
            parUpdate1.Size = 20
            parUpdate1.Value = objBellSettings.DayNo
            objCmd.Parameters.Add(parUpdate1)

            Dim parUpdate2 As New OleDbParameter
            parUpdate2.ParameterName = "inSettingsAdopted"
            parUpdate2.OleDbType = OleDbType.Boolean
            parUpdate2.Size = 20
            parUpdate2.Value = True
            objCmd.Parameters.Add(parUpdate2)

            Dim parUpdate3 As New OleDbParameter
            parUpdate3.ParameterName = "inUpdateDate"
            parUpdate3.OleDbType = OleDbType.Date
            parUpdate3.Size = 20
            parUpdate3.Value = Today.Date
            objCmd.Parameters.Add(parUpdate3)

            Try
                bellConnection.Open()
                objCmd.ExecuteNonQuery()
                bellConnection.Close()
            Catch ex As Exception
                ' A failed update returns False even though objBellSettings already holds the new
                ' bell string.
                objLog.ModelessDisplayAndLog("* Error: updating Settings_Adopted failed. Please ensure " & strTable & " datatable is closed.", "Controller Plus Log")
                objLog.TraceLog("* LoadDayBellTimetable() Exception: when open " & strTable & " datatable for updating Settings_Adopted." & ex.Message, "Controller Plus Log")
                Exit Function
            End Try

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* LoadDayBellTimetable() Exception: " & ex.Message)
            Exit Function
        End Try
        Return blnIsLoaded

    End Function

    ''' <summary>
    ''' Arms BellSchedulingTimer with the delay to the day's first upcoming bell. The interval is
    ''' still computed, and the status box updated, when the timetable is paused or an alarm or
    ''' drill runs, but the timer is then left stopped.
    ''' </summary>
    Private Sub SetBellTimerForFirstBell(ByVal dtDate As Date)
        Try
            Dim lngFirstIntervalInSeconds As Long
            BellSchedulingTimer.Stop()
            lngFirstIntervalInSeconds = GetFirstIntervalForBellSchedulingTimer(dtDate)
            ' Zero or less means a negative bell count, no bells left, or a clash with a drill,
            ' and the timer stays stopped.
            If lngFirstIntervalInSeconds > 0 Then
                If blnBellTimetableIsPaused Or blnAlarmIsRunning Or blnDrillIsRunning Then
                    Exit Sub
                End If
                BellSchedulingTimer.Interval = lngFirstIntervalInSeconds
                BellSchedulingTimer.Start()
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox(" SetBellTimerForFirstBell() Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Walks the day's bells from the start and returns milliseconds to the first one still ahead,
    ''' or 1000 if a bell is up to 2 s overdue so it rings at once. Returns -1000 when none remain
    ''' and -2, unscaled, when a bell lands on a drill time and the timetable was paused for it.
    ''' </summary>
    Private Function GetFirstIntervalForBellSchedulingTimer(ByVal dtDate As Date) As Long
        Dim lngInterval As Long = -2
        Dim dtNextBellTime As Date
        Dim bellData As BellStartAndDuration
        Dim intervalToNextBell As TimeSpan
        Dim blnIsFound As Boolean = True

        Try
            ' A negative bell count returns 0; otherwise the walk restarts before NextBell is
            ' pulled.
            If objBellSettings.NumOfBells >= 0 Then
                objBellSettings.ResetIndex()
            Else
                Return 0
            End If

            While blnIsFound
                bellData = objBellSettings.NextBell
                If Not (bellData Is Nothing) Then
                    ' The bell's time is joined onto the given date's string and parsed back, so
                    ' both string forms must read together as one date and time.
                    dtNextBellTime = Convert.ToDateTime(CStr(dtDate) & " " & CStr(bellData.StartTime))
                    If ClassBellTimeHitsDrillTime(dtNextBellTime) AndAlso (btnPauseOrResumeTimetable.Text = "Pause Bell Timetable") Then
                        btnPauseOrResumeTimetable.PerformClick()
                        Return -2
                    End If
                    intervalToNextBell = dtNextBellTime.Subtract(Now)
                    ' Worked: a bell at 08:00:00 with the clock at 07:59:58.300 gives 1.7 s, so 1
                    ' s plus 1 for the 700 ms remainder, 2, and a return of 2000. A bell 1.5 s
                    ' gone gives -1 and rings after 1 s; one 5 s gone gives -5 and the loop moves
                    ' on.
                    lngInterval = intervalToNextBell.Hours * 3600 + intervalToNextBell.Minutes * 60 + intervalToNextBell.Seconds
                    If intervalToNextBell.Milliseconds > 0 Then
                        lngInterval += 1
                    End If
                    If lngInterval > 0 Then ''the next bell time is found
                        ' Stored in the shared field for the ring this timer will start.
                        lngBellRingMilliSeconds = bellData.BellDuration * 1000 ''get next ring duration
                        blnIsFound = False
                    ElseIf lngInterval >= -2 Then ''Allow a bit difference and ring the bell
                        lngInterval = 1
                        lngBellRingMilliSeconds = bellData.BellDuration * 1000 ''get next ring duration
                        blnIsFound = False
                    End If
                Else ''No bell data is found
                    lngInterval = -1
                    lngBellRingMilliSeconds = -1
                    blnIsFound = False
                End If

            End While

            ''display the current bell time in next sequence
            Dim strBellTime As String = ""
            ' The status box gets either the next bell time or a no-more-bells note, then a
            ' separator, and is trimmed; the drill-clash return skips this.
            If lngInterval > 0 Then
                strBellTime = "Next bell time: " & dtNextBellTime.ToLongTimeString & " " & dtDate.ToString("d")
            Else
                strBellTime = "No more bells on " & dtDate.ToString("d")
            End If
            lstboxStatus.Items.Add(strBellTime)
            lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
            CheckAndReduceStatusListboxSize()
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("GetFirstIntervalForBellSchedulingTimer() Exception: " & ex.Message)
            Exit Function
        End Try
        ' Scaled from seconds to the milliseconds the timer expects.
        Return lngInterval * 1000
    End Function

    ''' <summary>
    ''' True only when the drill schedule is running by its caption, has drills not all done, and
    ''' one of today's drills has exactly this date and time; a difference of even one second is no
    ''' hit. An exception gives False.
    ''' </summary>
    Private Function ClassBellTimeHitsDrillTime(ByVal dtBellTime As Date) As Boolean
        ClassBellTimeHitsDrillTime = False
        Dim drillNameTime As DrillTypeNameTime
        Try
            If (btnPauseOrResumeDrillSchedule.Text = "Pause Drill Schedule") AndAlso (objDayDrillSettings.DrillNum > 0) AndAlso Not objDayDrillSettings.AllDone Then
                Dim listTodayDrills As List(Of DrillTypeNameTime) = objDayDrillSettings.GetDrillList
                For Each drillNameTime In listTodayDrills
                    If dtBellTime = drillNameTime.Time Then
                        Return True
                    End If
                Next
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* ClassBellTimeHitsDrillTime() Exception: " & ex.Message)
            Exit Function
        End Try
    End Function


    ''' <summary>
    ''' Continues from wherever the bell walk last stopped, without resetting, and uses Today's
    ''' date. Unlike the first-bell search it has no 2-second grace, so any bell not strictly ahead
    ''' is skipped. Returns milliseconds, -1000 when none remain, or -2 on a drill clash.
    ''' </summary>
    Private Function GetNextIntervalForBellSchedulingTimer() As Long
        Dim lngInterval As Long = -1
        Dim dtNextBellTime As Date
        Dim bellData As BellStartAndDuration
        Dim intervalToNextBell As TimeSpan
        Try
            Dim blnIsFound As Boolean = True
            While blnIsFound
                bellData = objBellSettings.NextBell
                If Not (bellData Is Nothing) Then
                    dtNextBellTime = Convert.ToDateTime(CStr(Today) & " " & CStr(bellData.StartTime))
                    If ClassBellTimeHitsDrillTime(dtNextBellTime) AndAlso (btnPauseOrResumeTimetable.Text = "Pause Bell Timetable") Then
                        btnPauseOrResumeTimetable.PerformClick()
                        Return -2
                    End If
                    intervalToNextBell = dtNextBellTime.Subtract(DateTime.Now)
                    lngInterval = intervalToNextBell.Hours * 3600 + intervalToNextBell.Minutes * 60 + intervalToNextBell.Seconds
                    If intervalToNextBell.Milliseconds > 0 Then
                        lngInterval += 1
                    End If
                    If lngInterval > 0 Then ''the next bell time is found
                        lngBellRingMilliSeconds = bellData.BellDuration * 1000 ''get next ring duration
                        blnIsFound = False
                        lstboxStatus.Items.Add("Next bell time: " & bellData.StartTime.ToLongTimeString)
                    End If
                Else ''No bell data is found
                    lngInterval = -1
                    lngBellRingMilliSeconds = -1
                    lstboxStatus.Items.Add("No more bells in the timetable.")
                    blnIsFound = False
                End If
                ' A separator is added on every pass of the loop, including passes for skipped
                ' past bells.
                lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                CheckAndReduceStatusListboxSize()
            End While

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox(" GetNextIntervalForBellSchedulingTimer() Exception: " & ex.Message)
            Exit Function
        End Try
        Return lngInterval * 1000
    End Function

    ''' <summary>
    ''' One-shot: the timer stops itself and ends the ring. Audio is stopped only when the device
    ''' type is not 1 and no pause, alarm, drill or all-clear is active, so their sounds are not cut
    ''' off; in every other case only the bell device is turned off.
    ''' </summary>
    Private Sub BellRingDurationTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles BellRingDurationTimer.Tick
        Try
            BellRingDurationTimer.Stop()
            If intBellDeviceType <> 1 And Not blnBellTimetableIsPaused And _
               Not blnAlarmIsRunning And Not blnDrillIsRunning And Not blnAllClearIsRunning Then
                ''Stop wav audio player and reset 
                AxWindowsMediaPlayer.Ctlcontrols.stop()
                AxWindowsMediaPlayer.close()
                lstboxStatus.Items.Add("Bell rington stopped.")
                lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                CheckAndReduceStatusListboxSize()
                ' Type 3 drives both bell kinds, so the electric bell is also switched off after
                ' the audio stops.
                If intBellDeviceType = 3 Then ''Ensure both electric bell and audio bell are closed
                    TurnOffBellDevice()
                End If
            Else
                TurnOffBellDevice()
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("BellRingDurationTimer_Tick() Exception: " & ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Restores the form from the tray on double-click and keeps the tray icon shown.
    ''' </summary>
    Private Sub fenlaLioIcon_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles iBellControllerIcon.MouseDoubleClick
        Try
            Me.Show()
            Me.WindowState = FormWindowState.Normal
            iBellControllerIcon.Visible = True
            btnHide.Focus()
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("BellControllerIcon_MouseDoubleClick() Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' ORs an extra class style bit into the base window parameters each time the window handle is
    ''' created.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams() As System.Windows.Forms.CreateParams
        Get
            Dim objCreateParams As System.Windows.Forms.CreateParams = MyBase.CreateParams
            objCreateParams.ClassStyle = objCreateParams.ClassStyle Or 512
            Return objCreateParams
        End Get
    End Property


    ''' <summary>
    ''' Polls every 50 s while the database connection holds and every 5 s while it does not; the
    ''' timer is stopped during the checks so ticks cannot overlap.
    ''' </summary>
    Private Sub DatabaseCheckingTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DatabaseCheckingTimer.Tick
        Try
            DatabaseCheckingTimer.Stop()
            If CheckDatabaseConnection() Then  'if the database connection is lost, then the timer is stopped for 5 seconds; else it is stopped for 50 seconds.  
                DatabaseCheckingTimer.Interval = 50000
            Else
                DatabaseCheckingTimer.Interval = 5000
            End If

            ' The status check returns whether the ringtone audio file is accessible, so a missing
            ' file also forces the 5 s rate whatever the device type.
            If Not CheckBellAndDatabaseAndShowStatusInBaloontip() Then
                DatabaseCheckingTimer.Interval = 5000
            End If
            DatabaseCheckingTimer.Start()
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("DatabaseCheckingTimer_Tick() Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes ringtone availability, then shows a balloon tip for device type 1 (electric), 2
    ''' (audio) or 3 (both); any other type shows nothing. Faults are shown on every call, but the
    ''' operational notice only on a change from a fault, because the static flag remembers it was
    ''' shown.
    ''' </summary>
    Private Function CheckBellAndDatabaseAndShowStatusInBaloontip() As Boolean
        blnRingtonAudioIsAccessible = CheckRingtonAudioFile()

        Static blnIsOperational As Boolean = False
        Select Case intBellDeviceType
            Case 1                          ''Electrical bell only
                If blnRelayIsConnected Then
                    If blnDatabaseIsAccessible Then
                        If Not blnIsOperational Then
                            ShowStatusInBalloontip(False, "iBell Controller Plus is operational")
                            blnIsOperational = True
                        End If
                    Else
                        blnIsOperational = False
                        ShowStatusInBalloontip(True, "iBell database is not accessible")
                    End If
                Else
                    blnIsOperational = False
                    ShowStatusInBalloontip(True, "iBell Controller Plus is not operational")
                End If
            Case 2                           ''Audio bell only
                ' Checks the audio file a second time rather than using the value just stored.
                If CheckRingtonAudioFile() Then
                    If blnDatabaseIsAccessible Then
                        If Not blnIsOperational Then
                            blnIsOperational = True
                            ShowStatusInBalloontip(False, "iBell Controller Plus is operational")
                        End If
                    Else
                        blnIsOperational = False
                        ShowStatusInBalloontip(True, "iBell database is not accessible")
                    End If
                Else
                    blnIsOperational = False
                    ShowStatusInBalloontip(True, "iBell Controller Plus is not operational")
                End If
            Case 3                   ''Both audio and electrical bell are connected
                If (blnRingtonAudioIsAccessible And blnRelayIsConnected) Then ''Both electric bell and audio bell are connected
                    If blnDatabaseIsAccessible Then
                        If Not blnIsOperational Then
                            blnIsOperational = True
                            ShowStatusInBalloontip(False, "iBell Controller Plus is operational")
                        End If
                    Else
                        blnIsOperational = False
                        ShowStatusInBalloontip(True, "iBell database is not accessible")
                    End If
                ElseIf Not blnRingtonAudioIsAccessible And Not blnRelayIsConnected Then ''Both bells are not connected
                    blnIsOperational = False
                    ShowStatusInBalloontip(True, "iBell Controller Plus is not operational")
                ElseIf Not blnRingtonAudioIsAccessible And blnRelayIsConnected Then ''Audio bell is not connected only
                    blnIsOperational = False
                    If blnDatabaseIsAccessible Then
                        ShowStatusInBalloontip(True, "Audio bell is not operational")
                    Else
                        ShowStatusInBalloontip(True, "Audio bell is not operational " & vbCrLf & " and Database is not accessible")
                    End If
                Else ''blnRingtonAudioIsAccessible And Not blnRelayIsConnected '' Electric bell is not connected only 
                    blnIsOperational = False
                    If blnDatabaseIsAccessible Then
                        ShowStatusInBalloontip(True, "Electrical bell is not operational")
                    Else
                        ShowStatusInBalloontip(True, "Electrical bell is not operational " & vbCrLf & " and Database is not accessible")
                    End If
                End If

        End Select
        ' Returns ringtone availability, not the overall operational status.
        Return blnRingtonAudioIsAccessible
    End Function

End Class
