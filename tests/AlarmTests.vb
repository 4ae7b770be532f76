''' <summary>
''' Exercises the Controller form's alarm, All-Clear and drill handling end to end, each test on a
''' fresh root folder with its own database that it edits through Controller.Sql before or while the
''' form runs. Answers and Logins are queued ahead of each click and reply in order to the form's
''' prompts, whose texts collect in Messages. Timed behaviour is checked by polling StatusLines with
''' WaitFor, and private handlers and fields are reached by name through CallMethod and Field. Tests
''' that ring a bell start Relay first and stop it after Quit, and its recorded command string is
''' compared by suffix or substring.
''' </summary>
Public Class AlarmTests

    ''' <summary>
    ''' Looks the Fire button up by its control name and casts it, so its caption and Enabled state
    ''' can be read like those of the form's named fields.
    ''' </summary>
    Private Shared Function FireButton(ByVal objForm As Form) As Button
        Return CType(Control(objForm, "btnFire"), Button)
    End Function

    <Fact>
    Public Sub AlarmListAndButtonsFollowTheAlarmsOfTheDeviceType()
        ' A new database lists one alarm, Evacuation, for the default device type, and the buttons
        ' take the captions Fire and Lockdown.
        Dim strRoot As String = Controller.NewRootWithDatabase()
        Dim objForm As Controller = Controller.Open(strRoot)
        Try
            Assert.Equal({"Evacuation"}, objForm.lstboxAlarmNames.Items.Cast(Of String)())
            Assert.Equal("Fire", FireButton(objForm).Text)
            Assert.Equal("Lockdown", objForm.btnLockdown.Text)

            ' A changed alarm reloads the list even when the last row read is adopted.
            Controller.Sql(strRoot, "INSERT INTO Alarm (Alarm_Name, Alarm_Pattern, IsBell_Alarm) VALUES ('Flood', '1+1|#1', 1)")
            ' The loader returns True while the device type has alarms. The second call shows that
            ' a rename, with Settings_Adopted cleared, is picked up after a row was only added.
            Assert.True(CallMethod(objForm, "LoadAlarmDataByDeviceTypeAndSetNameList", False))
            Controller.Sql(strRoot, "UPDATE Alarm SET Alarm_Name = 'Earthquake', Settings_Adopted = 0 WHERE Alarm_Name = 'Evacuation' AND IsBell_Alarm = 1")
            Assert.True(CallMethod(objForm, "LoadAlarmDataByDeviceTypeAndSetNameList", False))
            Assert.Equal({"Earthquake", "Flood"}, objForm.lstboxAlarmNames.Items.Cast(Of String)())

            ' With True, a missing Fire bell alarm prefixes the button with X and disables it,
            ' while Lockdown, still present, stays enabled.
            Controller.Sql(strRoot, "DELETE FROM Alarm WHERE Alarm_Name = 'Fire' AND IsBell_Alarm = 1")
            Assert.True(CallMethod(objForm, "LoadAlarmDataByDeviceTypeAndSetNameList", True))
            Assert.Equal("X Fire", FireButton(objForm).Text)
            Assert.False(FireButton(objForm).Enabled)
            Assert.True(objForm.btnLockdown.Enabled)

            ' With no alarms at all the loader returns False, shows the warning box, hides the
            ' alarm options and logs a status line.
            Controller.Sql(strRoot, "DELETE FROM Alarm")
            Assert.False(CallMethod(objForm, "LoadAlarmDataByDeviceTypeAndSetNameList", True))
            Assert.True(objForm.txtboxWarningOnAlarmAndDrill.Visible)
            Assert.False(objForm.grpboxAlarmOptions.Visible)
            Assert.Contains("No alarm settings are available.", StatusLines(objForm))
        Finally
            objForm.Quit()
        End Try
    End Sub

    <Fact>
    Public Sub FireRingsItsPatternUntilClearedThenAllClearRunsAndTheSchedulesResume()
        ' Relay is started before the form opens so the commands sent for the Fire pattern are
        ' recorded. It is stopped in Finally.
        Relay.Start()
        Dim strRoot As String = Controller.NewRootWithDatabase()
        Controller.ShortenBellAlarms(strRoot)
        ' The drill lies five minutes ahead, past the test's waits, so only the drill schedule's
        ' pause state is affected.
        Controller.AddDrillDay(strRoot, Now.AddMinutes(5), Now.AddMinutes(6))
        Dim objForm As Controller = Controller.Open(strRoot)
        Try
            Answers.Enqueue("Yes")
            FireButton(objForm).PerformClick()
            ' Applying the alarm pauses both the bell timetable and the drill schedule, so both
            ' buttons now offer Resume.
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("* Fire alarm applied by a local user.")))
            Assert.Equal("Resume Bell Timetable", objForm.btnPauseOrResumeTimetable.Text)
            Assert.Equal("Resume Drill Schedule", objForm.btnPauseOrResumeDrillSchedule.Text)
            ' One pass of the pattern is a ring; the alarm goes on past its loop count.
            Assert.True(WaitFor(Function() Relay.Commands().Replace("FF0100FF0100", "FF0100").EndsWith("FF0101FF0100FF0101FF0100FF0101"), 15000))

            ' Clear asks twice, first to stop the alarm and then to run All-Clear, so two Yes
            ' answers are queued.
            Answers.Enqueue("Yes")
            Answers.Enqueue("Yes")
            objForm.btnClearAlarm.PerformClick()
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("All Clear finished."), 15000))
            ' Messages holds every prompt in order, the first one coming from the Fire click.
            Assert.Equal({"Are you sure you want to run Fire alarm?", "Are you sure you want to stop the emergency alarm?", "Do you want to run All-Clear?"}, Messages)
            Dim ltLines As List(Of String) = StatusLines(objForm)
            Assert.Contains("Alarm is stopped by a local user.", ltLines)
            Assert.Contains("All Clear is run by a local user.", ltLines)
            ' Reads the first file in the log folder, expecting the status line there followed by
            ' " - ".
            Assert.Contains("* Fire alarm applied by a local user. - ", File.ReadAllText(Directory.GetFiles(Path.Combine(strRoot, "Log Files", "Controller Plus Log"))(0)))

            ' The user resumes the drill schedule before the timetable resumes itself.
            objForm.btnPauseOrResumeDrillSchedule.PerformClick()
            ' Runs the resume timer's Tick handler directly instead of waiting for it. After that
            ' both schedules show Pause again and no drill is marked as running.
            CallMethod(objForm, "ResumeDrillScheduleTimer_Tick", objForm, EventArgs.Empty)
            Assert.Equal("Pause Bell Timetable", objForm.btnPauseOrResumeTimetable.Text)
            Assert.Equal("Pause Drill Schedule", objForm.btnPauseOrResumeDrillSchedule.Text)
            Assert.False(CBool(Field(objForm, "blnDrillIsRunning")))
        Finally
            objForm.Quit()
            Relay.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub AudioLockdownPlaysInALoopAndClearOffersAllClearWhenNothingRuns()
        Dim strRoot As String = Controller.NewRootWithDatabase()
        ' Device type 2 is the audio speaker, so Lockdown plays a file rather than ringing the
        ' relay.
        Controller.Sql(strRoot, "UPDATE SystemInfo SET Alarm_Device_Type = 2")
        Dim objForm As Controller = Controller.Open(strRoot)
        Try
            ' With nothing running, Clear goes straight to the All-Clear prompt. Answering No
            ' still records the prompt.
            Answers.Enqueue("No")
            objForm.btnClearAlarm.PerformClick()
            Assert.True(WaitFor(Function() Messages.Contains("Do you want to run All-Clear?")))

            Answers.Enqueue("Yes")
            objForm.btnLockdown.PerformClick()
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("* Lockdown alarm applied by a local user.")))
            ' The player is pointed at Lockdown-Alarm.wav under the root's Audio Files folder with
            ' loop mode on, and the timetable is paused.
            Assert.Equal(Path.Combine(strRoot, "Audio Files", "Lockdown-Alarm.wav"), objForm.AxWindowsMediaPlayer.URL)
            Assert.True(objForm.AxWindowsMediaPlayer.settings.getMode("loop"))
            Assert.Equal("Resume Bell Timetable", objForm.btnPauseOrResumeTimetable.Text)
        Finally
            objForm.Quit()
        End Try
    End Sub

    <Fact>
    Public Sub StartAlarmRunsTheSelectedAlarmOrAsksForOne()
        Dim strRoot As String = Controller.NewRootWithDatabase()
        ' Device type 3 uses both bell and speaker. The added Earthquake row is audio only
        ' (IsBell_Alarm 0), so it has no bell pattern.
        Controller.Sql(strRoot, "UPDATE SystemInfo SET Alarm_Device_Type = 3")
        Controller.Sql(strRoot, "INSERT INTO Alarm (Alarm_Name, Alarm_Pattern, IsBell_Alarm) VALUES ('Earthquake', 'Evacuation.wav|#1', 0)")
        Dim objForm As Controller = Controller.Open(strRoot)
        Try
            ' With nothing selected, Start Alarm shows a single request to select an alarm and
            ' asks for no confirmation.
            objForm.btnStartAlarm.PerformClick()
            Assert.True(WaitFor(Function() Messages.Count = 1))
            Assert.StartsWith("Please select an alarm name", Messages(0))

            ' Index 1 is Evacuation here. Double-clicking starts it, marks an alarm as running and
            ' leaves the bell scheduling timer on.
            objForm.lstboxAlarmNames.SelectedIndex = 1
            Answers.Enqueue("Yes")
            CallMethod(objForm, "lstboxAlarmNames_DoubleClick", objForm, EventArgs.Empty)
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("Evacuation was started by local user.")))
            Assert.True(CBool(Field(objForm, "blnAlarmIsRunning")))
            Assert.True(objForm.BellSchedulingTimer.Enabled)

            ' An alarm with no bell pattern switches the bell on and leaves the last pattern stopped.
            objForm.lstboxAlarmNames.SelectedIndex = 0
            ' Earthquake at index 0 has no bell row, yet it starts without an error about a
            ' missing set-up, and the bell scheduling timer is switched off.
            Answers.Enqueue("Yes")
            objForm.btnStartAlarm.PerformClick()
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("Earthquake was started by local user.")))
            Assert.False(objForm.BellSchedulingTimer.Enabled)
            Assert.DoesNotContain("* Error: The alarm: Earthquake is not set up.", StatusLines(objForm))
        Finally
            objForm.Quit()
        End Try
    End Sub

    <Fact>
    Public Sub TheDaysDrillPausesTheTimetableRunsItsAlarmAndItsAllClear()
        Relay.Start()
        Dim strRoot As String = Controller.NewRootWithDatabase()
        Controller.ShortenBellAlarms(strRoot)
        ' The drill starts three seconds after now and ends six seconds later, so the whole drill
        ' fits inside the waits below.
        Dim dtDrill As Date = Now.AddSeconds(3)
        Controller.AddDrillDay(strRoot, dtDrill, dtDrill.AddSeconds(6))
        Dim objForm As Controller = Controller.Open(strRoot)
        Try
            ' At start-up the form logs the drill time in long time format and enables the drill
            ' timer.
            Assert.Contains("Fire alarm drill start time: " & dtDrill.ToLongTimeString, StatusLines(objForm))
            Assert.True(objForm.DrillSchedulingTimer.Enabled)
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains(" The drill Fire alarm started..."), 10000))
            Assert.Contains("* The bell timetable is paused for running an alarm drill.", StatusLines(objForm))
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("Fire drill alarm finished."), 10000))
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("All Clear finished."), 15000))
            ' The relay must have received the FF0101FF0100 pair at some point during the drill.
            Assert.True(Relay.Commands().Contains("FF0101FF0100"))
            Assert.True(WaitFor(Function() objForm.btnPauseOrResumeTimetable.Text = "Pause Bell Timetable", 15000))
            ' Once finished, the drill row is marked adopted; Sql returns the single value read.
            Assert.Equal(True, Controller.Sql(strRoot, "SELECT Settings_Adopted FROM AlarmDrills"))
        Finally
            objForm.Quit()
            Relay.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub PausingTheDrillScheduleAsksForALoginAndResumingReloadsTodaysDrills()
        Dim strRoot As String = Controller.NewRootWithDatabase()
        ' The drill sits two minutes ahead, so it stays scheduled while the schedule is paused and
        ' resumed.
        Dim dtDrill As Date = Now.AddMinutes(2)
        Controller.AddDrillDay(strRoot, dtDrill, dtDrill.AddMinutes(1))
        Dim objForm As Controller = Controller.Open(strRoot)
        Try
            ' No login is queued, so the pause fails and the drill timer keeps running.
            objForm.btnPauseOrResumeDrillSchedule.PerformClick()
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("Login to pause the drill schedule failed or cancelled.")))
            Assert.True(objForm.DrillSchedulingTimer.Enabled)

            ' The queued name and password let the pause go through, and the status names the
            ' user.
            Logins.Enqueue({"teacher", "teacher"})
            objForm.btnPauseOrResumeDrillSchedule.PerformClick()
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("* The drill schedule is paused by teacher")))
            Assert.False(objForm.DrillSchedulingTimer.Enabled)

            ' Resuming asks for no login. It reloads today's drills and re-enables the drill
            ' timer.
            objForm.btnPauseOrResumeDrillSchedule.PerformClick()
            Assert.Contains("Reloading drill schedule on " & Today.ToShortDateString & " and restarting Drill scheduling timer", StatusLines(objForm))
            Assert.Contains("The drill schedule is resumed.", StatusLines(objForm))
            Assert.True(objForm.DrillSchedulingTimer.Enabled)
        Finally
            objForm.Quit()
        End Try
    End Sub

End Class
