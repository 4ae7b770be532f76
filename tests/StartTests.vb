''' <summary>
''' Starts the program without Controller.Open's shortcuts to see where it stops. The first test
''' runs the form's Load in the test host's folder, with and without a database. The second launches
''' the built program twice and counts start lines in its log. The third shows the device fields
''' Open fills from the database.
''' </summary>
Public Class StartTests

    ' The program's own start, through the form's Load, in its own folder (in a test, the test host's).
    <Fact>
    Public Sub StartStopsWithoutADatabaseAndAtTheLicenceRefusalWithOne()
        ' Load looks for Database and Log Files under the startup folder, so the test makes them
        ' there and Finally deletes them.
        Dim strRoot As String = Application.StartupPath
        Dim strDatabase As String = Path.Combine(strRoot, "Database")
        Dim strLogs As String = Path.Combine(strRoot, "Log Files")
        Try
            Ui.Reset()
            Dim objForm As New fenlaLio()
            objForm.Show()
            ' Without a database the form closes itself after its message box, which the answering
            ' timer confirms with OK.
            Assert.True(WaitFor(Function() objForm.IsDisposed OrElse Not objForm.Visible))
            Assert.Contains("Database not found. iBell Controller Plus is exiting.", Messages)

            Directory.CreateDirectory(strDatabase)
            ' A database built from the shipped SQL is copied in under the name the program opens.
            File.Copy(Path.Combine(Controller.NewRootWithDatabase(), "Database", "drameLioPlusDB.accdb"), Path.Combine(strDatabase, "drameLioPlusDB.accdb"))
            Ui.Reset()
            objForm = New fenlaLio()
            objForm.Show()
            Assert.True(WaitFor(Function() objForm.IsDisposed OrElse Not objForm.Visible))
            Assert.Equal({"The application is closing.", "ValidateLicenseAndActivation failed."}, Messages)
            Dim strLog As String = File.ReadAllText(Directory.GetFiles(Path.Combine(strLogs, "Controller Plus Log"))(0))
            Assert.Contains("ValidateLicenseAndActivation failed.", strLog)
            ' The log still holds the first run's database error, as both runs write to the same
            ' Log Files folder.
            Assert.Contains("CheckDatabase() Error: Database folder " & strRoot & "/Database was not found.", strLog)
            ' The licence refusal stops the start before its banner is written.
            Assert.DoesNotContain("------ iBell Controller Plus starting ------", strLog)
        Finally
            If Directory.Exists(strDatabase) Then Directory.Delete(strDatabase, True)
            If Directory.Exists(strLogs) Then Directory.Delete(strLogs, True)
        End Try
    End Sub

    ' The README's start, twice: the second copy is refused before it logs its start.
    <Fact>
    Public Sub ASecondCopyIsRefusedWhileOneRuns()
        Dim strProgram As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/bin/Debug/net48"))
        Dim strLogs As String = Path.Combine(strProgram, "Log Files")
        Dim strLog As String = Path.Combine(strLogs, "Controller Plus Log")
        Dim objInfo As New ProcessStartInfo(Path.Combine(strProgram, "fenlaLio"), "fenlaLio.exe") With {.WorkingDirectory = strProgram, .UseShellExecute = False}
        ' Counts start lines over all log files, or gives 0 while the folder does not exist yet.
        Dim fnStarts As Func(Of Integer) = Function() If(Directory.Exists(strLog), Directory.GetFiles(strLog).Sum(Function(f) Text.RegularExpressions.Regex.Matches(File.ReadAllText(f), "Start of iBell").Count), 0)
        If Directory.Exists(strLogs) Then Directory.Delete(strLogs, True)
        Dim objFirst As Process = Process.Start(objInfo), objSecond As Process = Nothing
        Try
            Dim objWatch As Stopwatch = Stopwatch.StartNew()
            Assert.True(WaitFor(Function() fnStarts() = 1, 30000))
            objSecond = Process.Start(objInfo)
            ' The second copy gets at least 5 s, or three times the first copy's start; a 4000 ms
            ' first start gives 12000 ms.
            Pump(Math.Max(5000, 3 * CInt(objWatch.ElapsedMilliseconds)))
            Assert.Equal(1, fnStarts())
        Finally
            For Each objProcess As Process In {objFirst, objSecond}
                ' Either copy still running is killed, so no process outlives the test.
                If objProcess IsNot Nothing AndAlso Not objProcess.HasExited Then objProcess.Kill()
            Next
            If Directory.Exists(strLogs) Then Directory.Delete(strLogs, True)
        End Try
    End Sub

    <Fact>
    Public Sub SystemDataIsShownBehindTheLicence()
        Dim strRoot As String = Controller.NewRootWithDatabase()
        ' Bell device 2 is the speaker alone, so Open skips the relay check and no relay needs to
        ' run.
        Controller.Sql(strRoot, "UPDATE SystemInfo SET Bell_Device_Type = 2, Alarm_Device_Type = 3")
        Dim objForm As Controller = Controller.Open(strRoot)
        Try
            Assert.Equal("Audio Speaker", objForm.txtboxBellDevice.Text)
            Assert.Equal("Bell & Speaker", objForm.txtboxAlarmDevice.Text)
            Assert.Equal("No", objForm.txtboxMobileAlarmNote.Text)
            Assert.Contains("Audio bell Is operational.", StatusLines(objForm))
        Finally
            objForm.Quit()
        End Try
    End Sub

End Class
