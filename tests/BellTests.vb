''' <summary>
''' Runs the controller form through its day's bell timetable, the manual ring button, pausing and
''' resuming, and the relay check. Each test fills a fresh root's database before Controller.Open.
''' It then asserts on the status list, timers, controls and the bytes the relay received. Tests
''' that use the relay start it first and stop it in Finally, and every test ends with Quit.
''' </summary>
Public Class BellTests

    ''' <summary>
    ''' Gives one piece of the bell string as number@time^seconds|; BellAt(1, a time of 08:00:03, 1)
    ''' gives "1@08:00:03^1|", and pieces are joined for several bells.
    ''' </summary>
    Private Shared Function BellAt(ByVal intNo As Integer, ByVal dtTime As Date, ByVal intSeconds As Integer) As String
        Return intNo & "@" & dtTime.ToString("HH:mm:ss") & "^" & intSeconds & "|"
    End Function

    <Fact>
    Public Sub TodaysTimetableRingsEachBellOnTheRelayAndTheSpeaker()
        Relay.Start()
        Dim strRoot As String = Controller.NewRootWithDatabase()
        ' Type 3 shows as Bell & Speaker, and any type but 2 makes Open check the relay and start
        ' its timer.
        Controller.Sql(strRoot, "UPDATE SystemInfo SET Bell_Device_Type = 3")
        ' The first bell is three seconds out, so Open has loaded the timetable before it rings;
        ' the second comes two seconds later, and each lasts one second.
        Dim dtFirst As Date = Now.AddSeconds(3)
        Controller.AddBellDay(strRoot, BellAt(1, dtFirst, 1) & BellAt(2, dtFirst.AddSeconds(2), 1))
        Dim objForm As Controller = Controller.Open(strRoot)
        Try
            Dim ltLines As List(Of String) = StatusLines(objForm)
            Assert.Contains("The bell timetable on " & Today.ToShortDateString & " was loaded.", ltLines)
            Assert.Contains("Next bell time: " & dtFirst.ToLongTimeString & " " & Today.ToString("d"), ltLines)

            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("No more bells in the timetable."), 15000))
            ' Each bell adds the same pair that one manual ring and stop produce, so two bells
            ' give that pair twice.
            Assert.True(WaitFor(Function() Relay.Commands() = "FF0101FF0100FF0101FF0100"))
            ltLines = StatusLines(objForm)
            Assert.Equal(2, ltLines.Where(Function(l) l = "Bell rington started.").Count())
            Assert.Equal(2, ltLines.Where(Function(l) l = "Bell rington stopped.").Count())
            ' The union covers both parity tables, as AddBellDay picks one by the year;
            ' ExecuteScalar returns only the first row's Settings_Adopted.
            Assert.Equal(True, Controller.Sql(strRoot, "SELECT Settings_Adopted FROM SpecificDayOdd UNION ALL SELECT Settings_Adopted FROM SpecificDayEven"))

            ' A ring cut short by a bell of no length switches the relay off too.
            CallMethod(objForm, "RunBell", 1000L)
            CallMethod(objForm, "RunBell", 0L)
            ' Together the two calls add exactly one more pair.
            Assert.True(WaitFor(Function() Relay.Commands() = "FF0101FF0100FF0101FF0100FF0101FF0100"))
        Finally
            objForm.Quit()
            Relay.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ADayWithoutBellsSaysSo()
        Dim strRoot As String = Controller.NewRootWithDatabase()
        Dim objForm As Controller = Controller.Open(strRoot)
        Try
            ' A fresh database has no row for today, so Open reports the timetable as not found.
            Assert.Contains("* The bell timetable on " & Today.ToShortDateString & " was not found.", StatusLines(objForm))
            ' An empty bell string gives today a row with no bells, which is reported as not set
            ' rather than not found, and the scheduling timer stays off.
            Controller.AddBellDay(strRoot, "")
            Assert.True(CallMethod(objForm, "SetupBellTimetableAndTimer", Today))
            Assert.Contains("The bell timetable on " & Today.ToShortDateString & " was not set.", StatusLines(objForm))
            Assert.Contains("No class bell settings on " & Today.ToString("d"), StatusLines(objForm))
            Assert.False(objForm.BellSchedulingTimer.Enabled)
        Finally
            objForm.Quit()
        End Try
    End Sub

    <Fact>
    Public Sub RingBellButtonRingsAndStopsTheRelay()
        Relay.Start()
        Dim objForm As Controller = Controller.Open(Controller.NewRootWithDatabase())
        Try
            ' The one button toggles: the first click rings and relabels it, the second stops.
            objForm.btnRingOrStopBell.PerformClick()
            Assert.Equal("Stop Bell", objForm.btnRingOrStopBell.Text)
            objForm.btnRingOrStopBell.PerformClick()
            Assert.Equal("Ring Bell", objForm.btnRingOrStopBell.Text)
            Assert.True(WaitFor(Function() Relay.Commands() = "FF0101FF0100"))
            Dim ltLines As List(Of String) = StatusLines(objForm)
            Assert.Contains("User rang bell manually.", ltLines)
            Assert.Contains("User stopped bell manually.", ltLines)

            ' With the relay stopped the click fails at once, so the error line is there without
            ' waiting.
            Relay.Stop()
            objForm.btnRingOrStopBell.PerformClick()
            Assert.Contains("* Starting Bell Error: USB Relay is not connected.", StatusLines(objForm))
        Finally
            objForm.Quit()
            Relay.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub PausingTheTimetableAsksForALoginAndResumingReschedules()
        Dim strRoot As String = Controller.NewRootWithDatabase()
        ' Two minutes out, the bell cannot ring during the test but keeps the scheduling timer on.
        Dim dtBell As Date = Now.AddMinutes(2)
        Controller.AddBellDay(strRoot, BellAt(1, dtBell, 5))
        Dim objForm As Controller = Controller.Open(strRoot)
        Try
            Assert.True(objForm.BellSchedulingTimer.Enabled)
            ' No login is queued, so the answering timer cancels the dialog and the timetable
            ' keeps running.
            objForm.btnPauseOrResumeTimetable.PerformClick()
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("Login to pause the bell timetable is cancelled or failed.")))
            Assert.True(objForm.BellSchedulingTimer.Enabled)

            Logins.Enqueue({"teacher", "teacher"})
            objForm.btnPauseOrResumeTimetable.PerformClick()
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("* The bell timetable is paused by teacher")))
            Assert.False(objForm.BellSchedulingTimer.Enabled)
            Assert.Equal("Resume Bell Timetable", objForm.btnPauseOrResumeTimetable.Text)

            ' Resuming asks for no login, and its lines are there when the click returns.
            objForm.btnPauseOrResumeTimetable.PerformClick()
            Assert.Contains("Class bell timetable is resumed.", StatusLines(objForm))
            Assert.True(objForm.BellSchedulingTimer.Enabled)
            Assert.Equal("Next bell time: " & dtBell.ToLongTimeString & " " & Today.ToString("d"), StatusLines(objForm).Last(Function(l) l.StartsWith("Next bell time")))
        Finally
            objForm.Quit()
        End Try
    End Sub

    <Fact>
    Public Sub RelayCheckFollowsTheRelay()
        Relay.Start()
        Dim objForm As Controller = Controller.Open(Controller.NewRootWithDatabase())
        Try
            Assert.Contains("USB relay is connnected.", StatusLines(objForm))
            ' Pixel (1,1) of the indicator image shows its colour: green while connected, red
            ' after the fault.
            Assert.Equal(Color.FromArgb(0, 180, 0), CType(objForm.pctrboxIndictorRGY.Image, Bitmap).GetPixel(1, 1))
            Assert.True(objForm.btnRingOrStopBell.Enabled)

            Relay.Stop()
            ' Calling the tick handler directly avoids waiting out the 2000 ms interval Open set;
            ' a fault leaves it at 10000.
            CallMethod(objForm, "RelayCheckingTimer_Tick", objForm, EventArgs.Empty)
            Assert.Contains("* USB relay is Not connnected.", StatusLines(objForm))
            Assert.Equal(Color.FromArgb(220, 0, 0), CType(objForm.pctrboxIndictorRGY.Image, Bitmap).GetPixel(1, 1))
            Assert.False(objForm.btnRingOrStopBell.Enabled)
            Assert.Equal("Bell Alarm Fault", objForm.lblAlarmWarning.Text)
            Assert.Equal(10000, objForm.RelayCheckingTimer.Interval)

            Relay.Start()
            CallMethod(objForm, "RelayCheckingTimer_Tick", objForm, EventArgs.Empty)
            Assert.True(objForm.btnRingOrStopBell.Enabled)
            ' One connected line came from Open and one from this reconnecting tick.
            Assert.Equal(2, StatusLines(objForm).Where(Function(l) l = "USB relay is connnected.").Count())
        Finally
            objForm.Quit()
            Relay.Stop()
        End Try
    End Sub

End Class
