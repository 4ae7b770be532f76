' Runs the controller's timer-driven upkeep and its alarm drills. CheckUpdateTimer polls every 50
' seconds to reload today's bell timetable, drill schedule and alarm/system data, unless the
' timetable or drill schedule is paused or an alarm or drill is running. Once per calendar date it
' also arms MidnightOperationTimer and reloads the day's data. LoadDayDrillScheduleAndSetupTimer
' reads the day's drill from the OleDb database, arms DrillSchedulingTimer and then marks the
' drill record adopted. Each DrillSchedulingTimer tick pauses the timetable, sounds the current
' drill item by bell and/or audio, and schedules the next item; the resume timers later undo the
' pause through the form's pause/resume buttons.
Imports System.Data.OleDb
Imports System.Management
Imports System.Threading

Partial Public Class fenlaLio
	Inherits System.Windows.Forms.Form

#Region "Timers"

	Private Sub CheckUpdateTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckUpdateTimer.Tick
		' These Static flags keep their values across ticks, so each "paused" message is logged
		' once when a pause starts, not on every tick while it lasts.
		Static blnTimetableAutoUpdatePaused As Boolean = False
		Static blnDrillScheduleAutoUpdatePaused As Boolean = False
		Static blnSysDataAutoUpdatePaused As Boolean = False
		Try
			' The timer is stopped during the tick so the database work below cannot overlap a
			' following tick; each branch restarts it with a new interval.
			CheckUpdateTimer.Stop()
			txtboxDate.Text = Today.ToString("D")
			' Today's date and "11:58:58 PM" are joined as a string and converted to a Date. From
			' that moment the poll slows to 120000 ms (2 minutes) and the auto-update block is
			' skipped.
			Dim dtCurrent As Date = Today & " " & "11:58:58 PM"
			If Now >= dtCurrent Then
				CheckUpdateTimer.Interval = 120000
				CheckUpdateTimer.Start()
			Else
				CheckUpdateTimer.Interval = 50000
				CheckUpdateTimer.Start()
				If blnBellTimetableIsPaused Then
					If blnTimetableAutoUpdatePaused <> blnBellTimetableIsPaused Then
						blnTimetableAutoUpdatePaused = blnBellTimetableIsPaused
						logControllerMessageAndAddToStatusBox("The bell timetable is paused. Updating is postponed.")
					End If
				Else
					blnTimetableAutoUpdatePaused = False
					' When today's timetable loads and is not yet adopted, the bell timer is armed
					' for the first bell. A timetable with zero bells stops BellSchedulingTimer
					' instead.
					If LoadDayBellTimetable(Today) Then
						If Not objBellSettings.BellAdopted Then
							If (objBellSettings.NumOfBells > 0) Then
								SetBellTimerForFirstBell(Today)
								If String.IsNullOrEmpty(objBellSettings.BellString) Then
									lstboxStatus.Items.Add("Today's bell timetable is auto-checked in database.")
								Else
									lstboxStatus.Items.Add("Today's bell timetable is auto-updated.")
								End If
								lstboxStatus.Items.Add("----------------------------------------------------------------------------------")
								CheckAndReduceStatusListboxSize()
							Else
								BellSchedulingTimer.Stop()
							End If
						End If
					Else
						logControllerMessageAndAddToStatusBox("* Auto-updating today's timetable failed.")
					End If

					If blnDrillScheduleIsPaused Then
						If blnDrillScheduleAutoUpdatePaused <> blnDrillScheduleIsPaused Then
							blnDrillScheduleAutoUpdatePaused = blnDrillScheduleIsPaused
							logControllerMessageAndAddToStatusBox("The drill schedule is paused. Update will be applied afterwards.")
						End If
					Else
						blnDrillScheduleAutoUpdatePaused = False
						LoadDayDrillScheduleAndSetupTimer(Today)
					End If

					' The alarm and system data reload is held back while either an alarm or a
					' drill runs. It resumes on the first tick after both flags clear.
					Dim blnAlarmOrDrillIsRunning As Boolean = blnAlarmIsRunning Or blnDrillIsRunning
					If blnAlarmOrDrillIsRunning Then
						If blnSysDataAutoUpdatePaused <> blnAlarmOrDrillIsRunning Then
							blnSysDataAutoUpdatePaused = blnAlarmOrDrillIsRunning
							logControllerMessageAndAddToStatusBox("An alarm/drill is runings. Auto-updating system data and alarm settings will be applied afterwards.")
						End If
					Else
						blnSysDataAutoUpdatePaused = False
						LoadAlarmDataByDeviceTypeAndSetNameList(False)
						UpdateSystemData()
					End If
				End If
			End If

			' dtDiff is the whole seconds from now until 23:59:59 today. For example, at 10:00:00
			' dtDiff is 50399 seconds. When 30 seconds or less remain, the midnight work below is
			' skipped.
			Dim dt1 As New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
			Dim dt2 As New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second)
			Dim dtDiff As TimeSpan = dt1.Subtract(dt2)
			If dtDiff.TotalSeconds <= 30 Then Exit Sub

			If txtboxDate.Text <> Today.ToString("D") Then txtboxDate.Text = Today.ToString("D")
			' dtMidnightOperationDate is set only after both loads below, so the midnight work
			' runs once per date, on the first qualifying tick of that date.
			If dtMidnightOperationDate = Today Then Exit Sub

			' While an alarm runs, the midnight work is postponed to a later tick, because the
			' operation date is not yet updated.
			If blnAlarmIsRunning Then Exit Sub

			Dim lngInterval As Long = 1000
			MidnightOperationTimer.Stop()
			' The midnight timer is aimed 2 seconds before 23:59:59. With the 10:00:00 example,
			' the interval is (50399 - 2) * 1000 = 50397000 ms, so it fires at 23:59:57.
			If dtDiff.TotalSeconds > 10 Then
				lngInterval = (dtDiff.TotalSeconds - 2) * 1000
			ElseIf dtDiff.TotalSeconds < 5 Then
				lngInterval = (dtDiff.TotalSeconds - 1) * 1000
			End If
			MidnightOperationTimer.Interval = lngInterval
			MidnightOperationTimer.Start()

			strMessage = "Loading bell timetable and drill schedule..."
			If SetupBellTimetableAndTimer(Today) Then
				strMessage = "The bell timetable on " & Today.ToShortDateString & " is loaded."
			Else
				strMessage = "* CheckUpdateTimer_Tick() Error: Loading bell timetable on " & Today.ToShortDateString & " failed." & vbCrLf & "* Please check iBell database."
				' The balloon timeout is 4 * 24 * 3600 * 1000 = 345600000 ms (four days).
				' blnDatabaseIsAccessible is cleared to record the failure.
				iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Warning
				iBellControllerIcon.BalloonTipTitle = "iBell Warning"
				iBellControllerIcon.BalloonTipText = "Loading bell timetable on " & Today.ToShortDateString & " failed."
				iBellControllerIcon.ShowBalloonTip(4 * 24 * 3600 * 1000)
				blnDatabaseIsAccessible = False
			End If
			logControllerMessageAndAddToStatusBox(strMessage)

			strMessage = "Loading drill schedule on " & Today.ToShortDateString
			If LoadDayDrillScheduleAndSetupTimer(Today) Then
				strMessage = "The drill schedule on " & Today.ToShortDateString & " is loaded."
			Else
				strMessage = "No alarm drills on " & Today.ToShortDateString
			End If
			dtMidnightOperationDate = Today
			logControllerMessageAndAddToStatusBox(strMessage)

		Catch ex As Exception
			logControllerMessageAndAddToStatusBox("CheckUpdateTimer_Tick() Exception: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Swaps the traffic-light picture. It logs and returns without changing the image when the
	''' folder or the named file does not exist; any load exception is logged.
	''' </summary>
	Private Sub ChangeTrafficLightImage(ByVal strImageName As String)
		Try
			If Not System.IO.Directory.Exists(strTrafficLightImageFolderPath) Then
				logControllerMessageAndAddToStatusBox("* Error: the " & strTrafficLightImageFolderPath & " folder is not found.")
				Exit Sub
			End If

			If Not System.IO.File.Exists(strTrafficLightImageFolderPath & "/" & strImageName) Then
				logControllerMessageAndAddToStatusBox("* Error: the " & strImageName & " file is not found.")
				Exit Sub
			End If

			pctrboxIndictorRGY.Image = System.Drawing.Image.FromFile(strTrafficLightImageFolderPath & "/" & strImageName)
		Catch ex As Exception
			logControllerMessageAndAddToStatusBox(" ChangeTrafficLightImage() Exception: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Refreshes the clock text box with the current long time on every tick.
	''' </summary>
	Private Sub DigitalTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles DigitalTimer.Tick
		txtboxTime.Text = Now.ToLongTimeString
	End Sub

#End Region

	''' <summary>
	''' Clears the alarm-running flag and replaces both alarm settings objects with fresh defaults
	''' before loading alarm data. The result is that load's result, or False on an exception.
	''' </summary>
	Private Function InitialiseAlarmOptions() As Boolean
		InitialiseAlarmOptions = False
		Try
			blnAlarmIsRunning = False
			objAlarmBellSettings = New AlarmBellSettings
			objAlarmAudioSettings = New AlarmAudioSettings

			InitialiseAlarmOptions = LoadAlarmDataByDeviceTypeAndSetNameList(False)
		Catch ex As Exception
			logControllerMessageAndAddToStatusBox("* InitialiseAlarmOptions() Exception: " & ex.Message)
			Exit Function
		End Try
	End Function

#Region "Alarm Drill Schedule"

	''' <summary>
	''' Loads the drill for dtDate and arms DrillSchedulingTimer. It returns True whenever a row was
	''' read, including the early return for an adopted drill. That True stands even if the later
	''' adopted-flag update fails. It returns False when there are no rows or the read throws.
	''' </summary>
	Private Function LoadDayDrillScheduleAndSetupTimer(ByVal dtDate As Date, Optional ByVal blnRestartDrillSchedulingTimer As Boolean = False) As Boolean
		LoadDayDrillScheduleAndSetupTimer = False

		' blnFirst is Static, so the first call after start-up always reloads, even when the
		' stored drill is already marked adopted.
		Static blnFirst As Boolean = True

		Try
			Dim dbConnToAccess As New OleDbConnection(strDbConnectionString)

			Dim dbCmd As New OleDbCommand
			dbCmd.Connection = dbConnToAccess
			dbCmd.CommandText = "EXECUTE spGetAlarmDrillByDateAndType"

			Dim inParam_Date As New OleDbParameter
			inParam_Date.ParameterName = "inDrillDate"
			inParam_Date.OleDbType = OleDbType.Date
			inParam_Date.Size = 20
			inParam_Date.Value = dtDate
			dbCmd.Parameters.Add(inParam_Date)

			Dim blnIsBellAlarm As Boolean = False
			' The stored query takes the date and whether the configured device is bell type. Only
			' the first returned row is read.
			If intAlarmDeviceType = eAlarmDeviceType.BellType Then blnIsBellAlarm = True
			Dim inParam_IsBellAlarm As New OleDbParameter
			inParam_IsBellAlarm.ParameterName = "inIsBellAlarm"
			inParam_IsBellAlarm.OleDbType = OleDbType.Boolean
			inParam_IsBellAlarm.Size = 20
			inParam_IsBellAlarm.Value = blnIsBellAlarm
			dbCmd.Parameters.Add(inParam_IsBellAlarm)

			Dim blnDrillIsBellAlarm As Boolean = True
			Dim strDrillSettings As String = ""
			Dim blnCurrentDrillAdopted As Boolean = False
			Dim blnFindNextDrill As Boolean = False
			Dim intCurrentDrillID As Integer
			Try
				dbConnToAccess.Open()
				blnDatabaseIsAccessible = True
				Dim rsTodayDrill As OleDbDataReader = dbCmd.ExecuteReader
				If rsTodayDrill.HasRows And rsTodayDrill.FieldCount > 0 Then
					rsTodayDrill.Read()
					blnCurrentDrillAdopted = rsTodayDrill("Settings_Adopted")

					Dim strMessage As String = ""
					' If this is not the first call and no restart was requested, an already
					' adopted drill returns True at once, leaving the running timer and
					' objDayDrillSettings untouched.
					If blnFirst Then
						strMessage = "Loading drill schedule on " & dtDate.ToShortDateString
						blnFirst = False
					ElseIf blnRestartDrillSchedulingTimer Then
						strMessage = "Reloading drill schedule on " & dtDate.ToShortDateString & " and restarting Drill scheduling timer"
					ElseIf blnCurrentDrillAdopted Then
						rsTodayDrill.Close()
						dbConnToAccess.Close()
						Return True
					Else
						strMessage = "Loading drill schedule on " & dtDate.ToShortDateString
					End If
					logControllerMessageAndAddToStatusBox(strMessage)

					objDayDrillSettings = New DayDrillSettings
					' The row is used only when its IsBell_Alarm matches the device type.
					' Otherwise objDayDrillSettings stays empty and DrillSchedulingTimer is left
					' as it was.
					If rsTodayDrill("IsBell_Alarm") = blnIsBellAlarm Then
						blnFindNextDrill = True
						intCurrentDrillID = rsTodayDrill("ID")
						blnDrillIsBellAlarm = rsTodayDrill("IsBell_Alarm")
						strDrillSettings = rsTodayDrill("Drill_Settings")
						objDayDrillSettings = New DayDrillSettings(blnDrillIsBellAlarm, strDrillSettings)
					End If
					rsTodayDrill.Close()
					dbConnToAccess.Close()

					If blnFindNextDrill Then
						DrillSchedulingTimer.Stop()
						' A non-positive interval means no drill remains for the day. The timer
						' stays stopped, the pause button is disabled and the pause flag is
						' cleared.
						Dim lngInterval As Long = GetFirstIntervalForDrillSchedulingTimer(dtDate)
						If lngInterval > 0 Then
							DrillSchedulingTimer.Interval = lngInterval
							DrillSchedulingTimer.Start()
							strMessage = "Today's drill schedule is loaded and its timer is set up."
							btnPauseOrResumeDrillSchedule.Enabled = True
						Else
							DrillSchedulingTimer.Stop()
							strMessage = "No more alarm drill today."
							btnPauseOrResumeDrillSchedule.Enabled = False
							blnDrillScheduleIsPaused = False
						End If
					End If

					If Not String.IsNullOrEmpty(strMessage) Then
						logControllerMessageAndAddToStatusBox(strMessage)
					End If

					LoadDayDrillScheduleAndSetupTimer = True
				Else
					' With no rows, the drill settings are emptied, the pause button is disabled
					' and False is returned without updating any record.
					dbConnToAccess.Close()
					btnPauseOrResumeDrillSchedule.Enabled = False
					objDayDrillSettings = New DayDrillSettings
					Exit Function
				End If
			Catch ex As Exception
				blnDatabaseIsAccessible = False
				lstboxStatus.Items.Add("* Error: loading alarm drill schedule failed.")
				lstboxStatus.Items.Add("Please ensure AlarmDrills datatable is closed.")
				logControllerMessageAndAddToStatusBox("* LoadDayDrillScheduleAndSetupTimer() Exception 1: " & ex.Message)
				Exit Function
			Finally
				' Finally closes the connection on every path out of the read, including the early
				' Return and the Exit Function calls. Closing an already closed OleDbConnection is
				' allowed.
				dbConnToAccess.Close()
			End Try

			' Marking the drill adopted with today's date lets later CheckUpdateTimer calls take
			' the early return above instead of reloading and re-arming the timer.
			Try ' only adopted drill data can be updated
				dbCmd = New OleDbCommand
				dbCmd.Connection = dbConnToAccess
				dbCmd.CommandText = "EXECUTE spUpdateAlarmDrillAdopted"

				Dim inParam_DrillID As New OleDbParameter
				inParam_DrillID.ParameterName = "inID"
				inParam_DrillID.OleDbType = OleDbType.Integer
				inParam_DrillID.Size = 20
				inParam_DrillID.Value = intCurrentDrillID
				dbCmd.Parameters.Add(inParam_DrillID)

				Dim inParam_SettingsAdopted As New OleDbParameter
				inParam_SettingsAdopted.ParameterName = "inSettingsAdopted"
				inParam_SettingsAdopted.OleDbType = OleDbType.Boolean
				inParam_SettingsAdopted.Size = 20
				inParam_SettingsAdopted.Value = True
				dbCmd.Parameters.Add(inParam_SettingsAdopted)

				Dim inParam_UpdateDate As New OleDbParameter
				inParam_UpdateDate.ParameterName = "inUpdateDate"
				inParam_UpdateDate.OleDbType = OleDbType.Date
				inParam_UpdateDate.Size = 20
				inParam_UpdateDate.Value = Today.Date
				dbCmd.Parameters.Add(inParam_UpdateDate)

				dbConnToAccess.Open()
				dbCmd.ExecuteNonQuery()
				dbConnToAccess.Close()
			Catch ex As Exception
				logControllerMessageAndAddToStatusBox("* LoadDayDrillScheduleAndSetupTimer() Exception 2: " & ex.Message)
				Exit Function
			End Try
		Catch ex As Exception
			logControllerMessageAndAddToStatusBox("* LoadDayDrillScheduleAndSetupTimer() Exception 3: " & ex.Message)
			Exit Function
		End Try
	End Function

#End Region

#Region "Alarms"

	''' <summary>
	''' Performs a case-insensitive linear search and returns the first matching pattern, or Nothing
	''' when none matches or the lookup throws.
	''' </summary>
	Public Function GetBellAlarmNamePatternByName(ByVal strName As String) As BellAlarmNamePattern
		Dim objData As BellAlarmNamePattern
		objData = Nothing
		Try
			If ltBellAlarmNamePattern.Count > 0 Then
				For Each objItem As BellAlarmNamePattern In ltBellAlarmNamePattern
					If objItem.Name.ToString.ToLower = strName.ToLower Then
						Return objItem
					End If
				Next
			End If
		Catch ex As Exception
			logControllerMessageAndAddToStatusBox("* GetBellAlarmNamePatternByName() Exception: " & ex.Message)
		End Try
		Return objData
	End Function

	''' <summary>
	''' The loop does not stop at a match, so the last matching entry is returned. When nothing
	''' matches, a new default AlarmAudioSettings is returned rather than Nothing.
	''' </summary>
	Public Function GetAudioAlarm_AllClearSettingsByName(ByVal strName As String) As AlarmAudioSettings
		Dim objData As New AlarmAudioSettings
		Try
			If ltAlarmAudioSettings.Count > 0 Then
				For Each objItem As AlarmAudioSettings In ltAlarmAudioSettings
					If objItem.Name.ToString.ToLower = strName.ToLower Then
						objData = objItem
					End If
				Next
			End If
		Catch ex As Exception
			logControllerMessageAndAddToStatusBox("* GetAudioAlarm_AllClearSettingsByName() Exception: " & ex.Message)
		End Try
		Return objData
	End Function

	''' <summary>
	''' Acts as a one-shot timer. If an alarm is running, the tick is dropped without re-arming. The
	''' button text "Resume Bell Timetable" marks the timetable as paused, and PerformClick runs
	''' that button's resume handler.
	''' </summary>
	Private Sub ResumeTimetableTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResumeTimetableTimer.Tick
		Try
			ResumeTimetableTimer.Stop()
			If blnAlarmIsRunning Then Exit Sub
			If btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
				btnPauseOrResumeTimetable.PerformClick()
				blnDrillIsRunning = False
				blnAllClearIsRunning = False
			End If
		Catch ex As Exception
			logControllerMessageAndAddToStatusBox("* ResumeTimetableTimer() Exception: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Audio-only devices clear the drill flag here. The resume timer is armed only when the
	''' timetable is paused; restarting it resets any countdown already in progress.
	''' </summary>
	Private Sub AutoResumeBellTimetableInGivenInterval(ByVal intMilliSec As Integer)
		If intAlarmDeviceType = eAlarmDeviceType.AudioType Then blnDrillIsRunning = False
		If btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
			ResumeTimetableTimer.Stop()
			ResumeTimetableTimer.Interval = intMilliSec
			ResumeTimetableTimer.Start()
		End If
	End Sub

	''' <summary>
	''' Each resume is armed only when its button shows the paused state. Both share the same delay
	''' in milliseconds.
	''' </summary>
	Private Sub AutoResumeDrillScheduleAndBellTimetableInGivenInterval(ByVal intMilliSec As Integer)
		If btnPauseOrResumeDrillSchedule.Text = "Resume Drill Schedule" Then
			ResumeDrillScheduleTimer.Stop()
			ResumeDrillScheduleTimer.Interval = intMilliSec
			ResumeDrillScheduleTimer.Start()
		End If

		If btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
			AutoResumeBellTimetableInGivenInterval(intMilliSec)
		End If
	End Sub

	''' <summary>
	''' Clears the drill flag before resuming, unless an alarm has started in the meantime.
	''' </summary>
	Private Sub ResumeDrillScheduleTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResumeDrillScheduleTimer.Tick
		Try
			ResumeDrillScheduleTimer.Stop()
			If blnAlarmIsRunning Then Exit Sub
			blnDrillIsRunning = False
			ResumeBellTimetableAndDrillScheduleAutomatically()
		Catch ex As Exception
			logControllerMessageAndAddToStatusBox("* ResumeDrillScheduleTimer() Exception: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Re-arms DrillSchedulingTimer for the next item. For audio devices it lists the next start
	''' time, but not for the two All Clear items. When no item remains, audio devices clear the
	''' drill flag and resume the timetable after 10000 ms; bell devices do nothing here.
	''' </summary>
	Private Sub GetNextDrillAndRestartSchedulingTimer()
		Dim lngInterval As Long = GetNextIntervalForDrillSchedulingTimer()
		If lngInterval > 0 Then
			DrillSchedulingTimer.Interval = lngInterval
			DrillSchedulingTimer.Start()
			If intAlarmDeviceType = eAlarmDeviceType.AudioType Then
				Dim strDrillAlarmName As String = objDayDrillSettings.CurrentDrill.Name
				If strDrillAlarmName <> "All Clear" And strDrillAlarmName <> "All Clear (no signal)" Then
					lstboxStatus.Items.Add("Next drill " & strDrillAlarmName & " alarm start time: " & objDayDrillSettings.CurrentDrill.Time)
					lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
					CheckAndReduceStatusListboxSize()
				End If
			End If
		ElseIf intAlarmDeviceType = eAlarmDeviceType.AudioType Then
			blnDrillIsRunning = False
			AutoResumeBellTimetableInGivenInterval(10000)
		End If
	End Sub

	''' <summary>
	''' Handles one scheduled drill item: it stops bells, pauses the timetable, sounds the item,
	''' then schedules the next one.
	''' </summary>
	Private Sub DrillSchedulingTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DrillSchedulingTimer.Tick
		Try
			DrillSchedulingTimer.Stop()
			StopBellAndPauseTimetableForDrill()

			Dim strDrillAlarmName As String = objDayDrillSettings.CurrentItem.Name
			Dim blnIsAllClear2nd As Boolean = False

			' "All Clear (no signal)" ends a drill without sounding anything. The flag is cleared
			' and the timetable resume is armed after 2 ms.
			If strDrillAlarmName.ToLower = "All Clear (no signal)".ToLower Then
				blnIsAllClear2nd = True
				blnDrillIsRunning = False
				logControllerMessageAndAddToStatusBox("The alarm drill finished.")
				AutoResumeBellTimetableInGivenInterval(2)
			End If


			' When IsBellMode is non-zero, the drill rings the bell pattern with the same name. An
			' unknown name is logged and skipped, and the next item is still scheduled.
			If objDayDrillSettings.IsBellMode <> 0 Then        ' Alarm Device is a bell.
				If blnIsAllClear2nd = False Then
					Dim objDrillSettings As BellAlarmNamePattern
					objDrillSettings = GetBellAlarmNamePatternByName(strDrillAlarmName)
					If Not objDrillSettings Is Nothing Then
						objAlarmBellSettings = New AlarmBellSettings(objDrillSettings.Name, objDrillSettings.Pattern)
					Else
						logControllerMessageAndAddToStatusBox("* The alarm drill: " & strDrillAlarmName & " is not set up.")
						' The next drill of the day is still scheduled before returning.
						GetNextDrillAndRestartSchedulingTimer()
						Exit Sub
					End If
					' The ring duration comes from the pattern's NextBellItem. A 2 ms
					' BellSchedulingTimer interval starts the ringing on the next timer tick.
					lngBellRingMilliSeconds = objAlarmBellSettings.NextBellItem.RingDurationMilliSec
					BellSchedulingTimer.Interval = 2
					BellSchedulingTimer.Start()
				End If
			Else
				' Any audio already playing is stopped before the new item starts. "All Clear"
				' also arms the timetable resume after 20000 ms (20 seconds).
				StopAudioAlarm()
				If blnIsAllClear2nd = False Then
					objAlarmAudioSettings = GetAudioAlarmSettingsByName(strDrillAlarmName)
					If StartAudioAlarm(objAlarmAudioSettings) Then
						If strDrillAlarmName = "All Clear" Then
							logControllerMessageAndAddToStatusBox(strDrillAlarmName & " started...")
							AutoResumeBellTimetableInGivenInterval(20000)
						Else
							logControllerMessageAndAddToStatusBox(strDrillAlarmName & " drill alarm started...")
						End If
					End If

					' AudioAndBellType devices also ring a bell. With no named pattern, a default
					' AlarmBellSettings is used with 100000 ms for "All Clear" and 60000 ms for
					' any other item.
					If intAlarmDeviceType = eAlarmDeviceType.AudioAndBellType Then  'Alarm Device is a Loud Horn
						Dim objDrillSettings As BellAlarmNamePattern
						objDrillSettings = GetBellAlarmNamePatternByName(strDrillAlarmName)
						If Not objDrillSettings Is Nothing Then
							objAlarmBellSettings = New AlarmBellSettings(objDrillSettings.Name, objDrillSettings.Pattern)
							lngBellRingMilliSeconds = objAlarmBellSettings.NextBellItem.RingDurationMilliSec
						Else
							logControllerMessageAndAddToStatusBox("* The bell alarm drill: " & strDrillAlarmName & " is not set up. So use a default bell instead.")
							objAlarmBellSettings = New AlarmBellSettings
							If strDrillAlarmName = "All Clear" Then
								lngBellRingMilliSeconds = 100000
							Else
								lngBellRingMilliSeconds = 60000
							End If
						End If
						BellSchedulingTimer.Interval = 2
						BellSchedulingTimer.Start()
					End If
				End If
			End If

			' The next item is scheduled after every handled item, including the "All Clear (no
			' signal)" end marker.
			GetNextDrillAndRestartSchedulingTimer()
		Catch ex As Exception
			logControllerMessageAndAddToStatusBox("* DrillSchedulingTimer_Tick() Exception: " & ex.Message)
			' Clearing both flags after an exception lets CheckUpdateTimer resume its deferred
			' reloads, which wait while a drill runs.
			blnAllClearIsRunning = False
			blnDrillIsRunning = False
		End Try
	End Sub

	Private Sub lstboxAlarmNames_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstboxAlarmNames.SelectedIndexChanged
		' The Start button is enabled only while an alarm name is selected.
		If lstboxAlarmNames.SelectedItems.Count > 0 Then
			btnStartAlarm.Enabled = True
		Else
			btnStartAlarm.Enabled = False
		End If
	End Sub

	Private Sub lstboxAlarmNames_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstboxAlarmNames.DoubleClick
		' A double-click on a selected name starts the alarm through the Start button's own click
		' handler.
		If lstboxAlarmNames.SelectedItems.Count > 0 Then btnStartAlarm.PerformClick()
	End Sub

#End Region

End Class
