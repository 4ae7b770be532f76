Imports System.Runtime.InteropServices

Public Class UpdateAndExitTests

    ''' <summary>
    ''' Mirrors the Win32 COPYDATASTRUCT field order (dwData, cbData, lpData), which StructureToPtr
    ''' relies on when laying the fields out in unmanaged memory.
    ''' </summary>
    Private Structure CopyDataStruct
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    ' Plays the setup program's part: WM_COPYDATA with the request code in cbData, as Windows hands it on.
    Private Shared Sub RequestUpdate(ByVal objForm As Controller, ByVal intCode As Integer)
        ' The block is sized from the structure itself, and the Finally below frees it even if
        ' HandleMessage throws.
        Dim ptrData As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(GetType(CopyDataStruct)))
        Try
            ' Only cbData is set, so dwData and lpData stay zero; False is passed because the
            ' fresh block holds no old structure to release.
            Marshal.StructureToPtr(New CopyDataStruct With {.cbData = intCode}, ptrData, False)
            ' WParam is zero and LParam points at the unmanaged copy, the shape a WM_COPYDATA
            ' message has when it arrives.
            Dim objMessage As Message = Message.Create(objForm.Handle, WM_COPYDATA, IntPtr.Zero, ptrData)
            ' The message is handled synchronously here, so the structure is still allocated while
            ' the form reads it.
            objForm.HandleMessage(objMessage)
        Finally
            Marshal.FreeHGlobal(ptrData)
        End Try
    End Sub

    <Fact>
    Public Sub UpdateRequestsReloadWhatChangedOrWaitForThePause()
        Dim strRoot As String = Controller.NewRootWithDatabase()
        Dim objForm As Controller = Controller.Open(strRoot)
        Try
            ' Two minutes ahead keeps the bell in the future when the timetable is reloaded during
            ' the test.
            Dim dtBell As Date = Now.AddMinutes(2)
            Controller.AddBellDay(strRoot, "1@" & dtBell.ToString("HH:mm:ss") & "^5|")
            Logins.Enqueue({"teacher", "teacher"})
            ' Pausing asks for a login, which takes the queued teacher credentials; the wait ends
            ' once the button text shows the paused state.
            objForm.btnPauseOrResumeTimetable.PerformClick()
            Assert.True(WaitFor(Function() objForm.btnPauseOrResumeTimetable.Text = "Resume Bell Timetable"))
            ' Request code 1 arrives while paused, so the update is only postponed; resuming on
            ' the next click applies it.
            RequestUpdate(objForm, 1)
            Assert.Contains("Class bell timetable is paused. Updating today's bell timetable is postponed.", StatusLines(objForm))
            objForm.btnPauseOrResumeTimetable.PerformClick()
            Assert.Contains("Today's bell timetable is updated as requested", StatusLines(objForm))
            Assert.True(objForm.BellSchedulingTimer.Enabled)

            Controller.Sql(strRoot, "INSERT INTO Alarm (Alarm_Name, Alarm_Pattern, IsBell_Alarm) VALUES ('Earthquake', '1+1|#1', 1)")
            RequestUpdate(objForm, 3)
            Assert.Contains("Alarm settings are updated as requested.", StatusLines(objForm))
            ' The new alarm is listed first, ahead of the one the fresh database already holds.
            Assert.Equal({"Earthquake", "Evacuation"}, objForm.lstboxAlarmNames.Items.Cast(Of String)())

            Controller.AddDrillDay(strRoot, dtBell, dtBell.AddMinutes(1))
            RequestUpdate(objForm, 4)
            Assert.Contains("Drill data is updated as requested.", StatusLines(objForm))
            Assert.True(objForm.DrillSchedulingTimer.Enabled)

            ' Bell device type 7 has no known name, so the next request must report an error while
            ' still applying the port and alarm device.
            Controller.Sql(strRoot, "UPDATE SystemInfo SET Relay_Port = '/dev/ttyUSB7', Bell_Device_Type = 7, Alarm_Device_Type = 2")
            RequestUpdate(objForm, 5)
            Assert.Contains("System info is updated as requested.", StatusLines(objForm))
            Assert.Equal("/dev/ttyUSB7", objForm.spRelaySerialPort.PortName)
            Assert.Contains("* Error: Unknown bell device type: 7" & vbCrLf & "Please ask your system administrator to check the database.", StatusLines(objForm))
            Assert.Equal("Unknow bell device", objForm.txtboxBellDevice.Text)
            Assert.Equal("Audio Speaker", objForm.txtboxAlarmDevice.Text)
            ' After the reload with alarm device type 2, the list is expected to drop the
            ' Earthquake alarm added earlier.
            Assert.Equal({"Evacuation"}, objForm.lstboxAlarmNames.Items.Cast(Of String)())
        Finally
            ' Quit runs in Finally so a failed assertion still closes the form.
            objForm.Quit()
        End Try
    End Sub

    <Fact>
    Public Sub TimedChecksApplyChangesAndFollowTheDatabase()
        Dim strRoot As String = Controller.NewRootWithDatabase()
        ' Set before Open, so the form starts with this bell device type.
        Controller.Sql(strRoot, "UPDATE SystemInfo SET Bell_Device_Type = 2")
        Dim objForm As Controller = Controller.Open(strRoot)
        ' Pixel (1,1) of the indicator image is read as the indicator light's colour.
        Dim fnLight As Func(Of Color) = Function() CType(objForm.pctrboxIndictorRGY.Image, Bitmap).GetPixel(1, 1)
        Try
            Controller.AddBellDay(strRoot, "1@" & Now.AddMinutes(2).ToString("HH:mm:ss") & "^5|")
            Controller.Sql(strRoot, "INSERT INTO Alarm (Alarm_Name, Alarm_Pattern, IsBell_Alarm) VALUES ('Earthquake', '1+1|#1', 1)")
            Controller.Sql(strRoot, "UPDATE SystemInfo SET Set_Mobile_Alarm = 1")
            ' The timer handler is called directly by name rather than by waiting for the timer to
            ' fire.
            CallMethod(objForm, "CheckUpdateTimer_Tick", objForm, EventArgs.Empty)
            Assert.Contains("Today's bell timetable is auto-updated.", StatusLines(objForm))
            Assert.True(objForm.BellSchedulingTimer.Enabled)
            Assert.Contains("Earthquake", objForm.lstboxAlarmNames.Items.Cast(Of String)())
            Assert.Equal("Yes", objForm.txtboxMobileAlarmNote.Text)

            Dim strDatabase As String = Path.Combine(strRoot, "Database")
            ' A first tick while the folder is present sets up the accessible state that the
            ' following ticks change.
            CallMethod(objForm, "DatabaseCheckingTimer_Tick", objForm, EventArgs.Empty)
            ' Renaming the folder makes the database unreachable without deleting it, so it can be
            ' moved back below.
            Directory.Move(strDatabase, strDatabase & ".away")
            CallMethod(objForm, "DatabaseCheckingTimer_Tick", objForm, EventArgs.Empty)
            Assert.Contains("* Warning: Database is Not accessible.", StatusLines(objForm))
            ' While the database is unreachable, the check interval is expected to be 5000 ms.
            Assert.Equal(5000, objForm.DatabaseCheckingTimer.Interval)
            Assert.Equal(Color.FromArgb(230, 200, 0), fnLight())
            Directory.Move(strDatabase & ".away", strDatabase)
            CallMethod(objForm, "DatabaseCheckingTimer_Tick", objForm, EventArgs.Empty)
            ' Last is taken because the status log still holds the earlier warning line.
            Assert.Equal("Database is accessible.", StatusLines(objForm).Last(Function(l) l.StartsWith("Database") OrElse l.StartsWith("* Warning: Database")))
            Assert.Equal(Color.FromArgb(0, 180, 0), fnLight())

            ' A day without its midnight load arms the midnight timer for 2 s before 23:59:59.
            SetField(objForm, "dtMidnightOperationDate", Today.AddDays(-1))
            CallMethod(objForm, "CheckUpdateTimer_Tick", objForm, EventArgs.Empty)
            ' Two seconds before 23:59:59 is 23:59:57, which is tomorrow's midnight minus 3 s; the
            ' range allows 4 s of elapsed time below and 1 s above.
            Dim dtLoad As Date = Today.AddDays(1).AddSeconds(-3)
            Assert.InRange(objForm.MidnightOperationTimer.Interval, (dtLoad - Now).TotalMilliseconds - 4000, (dtLoad - Now).TotalMilliseconds + 1000)

            ' Before the last seconds of the day the midnight timer only re-arms itself for them.
            CallMethod(objForm, "MidnightOperationTimer_Tick", objForm, EventArgs.Empty)
            Dim dtTarget As Date = Today.AddDays(1).AddSeconds(-1)
            ' The upper bound is the exact time left, because Now only moves forward between
            ' arming the timer and this check.
            Assert.InRange(objForm.MidnightOperationTimer.Interval, (dtTarget - Now).TotalMilliseconds - 4000, (dtTarget - Now).TotalMilliseconds)
            Assert.True(objForm.MidnightOperationTimer.Enabled)
        Finally
            objForm.Quit()
        End Try
    End Sub

    <Fact>
    Public Sub HideGoesToTheTrayAndADoubleClickBringsItBack()
        Dim objForm As Controller = Controller.Open(Controller.NewRootWithDatabase())
        Try
            objForm.btnHide.PerformClick()
            Assert.False(objForm.Visible)
            Assert.True(objForm.iBellControllerIcon.Visible)
            ' A left-button double-click on the tray icon is simulated, with a click count of 2.
            CallMethod(objForm, "fenlaLioIcon_MouseDoubleClick", objForm, New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0))
            Assert.True(objForm.Visible)
            ' The form must come back restored, not minimized.
            Assert.Equal(FormWindowState.Normal, objForm.WindowState)
        Finally
            objForm.Quit()
        End Try
    End Sub

    <Fact>
    Public Sub ExitNeedsTheAdministratorAndOtherClosesAreRefused()
        ' The relay is started before the form opens, and the commands it records are checked
        ' after exit.
        Relay.Start()
        Dim strRoot As String = Controller.NewRootWithDatabase()
        Dim objForm As Controller = Controller.Open(strRoot)
        Try
            ' A plain Close is refused with a message and the form stays visible.
            objForm.Close()
            ' The message list is polled until exactly one message has appeared.
            Assert.True(WaitFor(Function() Messages.Count = 1))
            Assert.Equal("Please select the exit Controller button if you are going to exit the program.", Messages(0))
            Assert.True(objForm.Visible)

            ' The queued answer confirms the exit prompt, and the login that follows is an
            ' ordinary user, so the exit is refused.
            Answers.Enqueue("Yes")
            Logins.Enqueue({"teacher", "teacher"})
            objForm.btnExitController.PerformClick()
            Assert.Contains("This operation needs administrator to sign up.", Messages)
            Assert.True(objForm.Visible)

            ' The fifth try of an ordinary user ends the login as refused.
            Answers.Enqueue("Yes")
            ' Five ordinary logins are queued, one for each try before the refusal.
            For i As Integer = 1 To 5
                Logins.Enqueue({"teacher", "teacher"})
            Next
            objForm.btnExitController.PerformClick()
            Assert.Contains("You do not have permission to exit the iBell Controller Plus program.", Messages)
            Assert.True(objForm.Visible)

            Answers.Enqueue("Yes")
            Logins.Enqueue({"administrator", "admin"})
            objForm.btnExitController.PerformClick()
            ' A successful exit may dispose the form or only hide it, so either state is accepted.
            Assert.True(WaitFor(Function() objForm.IsDisposed OrElse Not objForm.Visible))
            Assert.Contains("iBell Controller Plus is exited by Administrator.", Messages)
            ' All four timers must be stopped after exit.
            Assert.False(objForm.BellSchedulingTimer.Enabled OrElse objForm.CheckUpdateTimer.Enabled OrElse objForm.RelayCheckingTimer.Enabled OrElse objForm.DatabaseCheckingTimer.Enabled)
            ' Only the end of the recorded relay command string is checked.
            Assert.EndsWith("FF0100", Relay.Commands())
            ' The exit is also written to the first file in the Alarm Log folder.
            Assert.Contains("iBell Controller Plus is exited by Administrator.", File.ReadAllText(Directory.GetFiles(Path.Combine(strRoot, "Log Files", "Alarm Log"))(0)))
        Finally
            ' The form is quit here only if the successful exit has not already disposed it.
            If Not objForm.IsDisposed Then objForm.Quit()
            Relay.Stop()
        End Try
    End Sub

End Class
