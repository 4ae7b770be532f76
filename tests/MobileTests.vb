Imports System.Net.Sockets
Imports System.Threading.Tasks

Public Class MobileTests

    ' The mobile app's part: one message on a new connection, and the reply up to its "$".
    Private Shared Function Ask(ByVal strMessage As String, Optional ByVal blnWaitForReply As Boolean = True) As String
        ' The client runs on a pool thread, so WaitFor can keep pumping the form's messages while
        ' the controller answers.
        Dim objTask = Task.Run(Function()
                                   Using objClient As New TcpClient("127.0.0.1", 1954)
                                       Dim objStream = objClient.GetStream()
                                       Dim bytMessage() As Byte = Text.Encoding.ASCII.GetBytes(strMessage)
                                       objStream.Write(bytMessage, 0, bytMessage.Length)
                                       ' Without a wait the call returns right after sending, for
                                       ' requests such as Logout that the test does not read back.
                                       If Not blnWaitForReply Then Return ""
                                       ' A reply that never comes makes the read throw after 10 s,
                                       ' which faults the task and makes Result rethrow; the 15 s
                                       ' WaitFor outlasts it.
                                       objClient.ReceiveTimeout = 10000
                                       Dim strReply As String = ""
                                       While Not strReply.EndsWith("$")
                                           Dim intByte As Integer = objStream.ReadByte()
                                           If intByte < 0 Then Exit While
                                           strReply &= ChrW(intByte)
                                       End While
                                       Return strReply
                                   End Using
                               End Function)
        Assert.True(WaitFor(Function() objTask.IsCompleted, 15000))
        Return objTask.Result
    End Function

    Private Shared Function LogIn(ByVal strUser As String, ByVal strPassword As String) As String
        Dim strReply As String = Ask("Login|" & strUser & "&" & strPassword & "|0$")
        ' The session ID is the third field: "Reply|Verified|7$" gives "7".
        Return strReply.Split("|"c)(2).TrimEnd("$"c)
    End Function

    Private Shared Function OpenWithServer() As Controller
        Dim strRoot As String = Controller.NewRootWithDatabase()
        ' The setting must be on in the database before Open, which starts the server from it.
        Controller.Sql(strRoot, "UPDATE SystemInfo SET Set_Mobile_Alarm = 1")
        Dim objForm As Controller = Controller.Open(strRoot)
        Assert.True(WaitFor(Function() StatusLines(objForm).Contains(">> Mobile Alarm Server started...")))
        Return objForm
    End Function

    <Fact>
    Public Sub AVerifiedUserRunsFireStopAndAllClear()
        Relay.Start()
        Dim objForm As Controller = OpenWithServer()
        Try
            Assert.Equal("Yes", objForm.txtboxMobileAlarmNote.Text)
            Dim strReply As String = Ask("Login|administrator&admin|0$")
            Assert.Matches("^Reply\|Verified\|\d+\$$", strReply)
            Dim strID As String = strReply.Split("|"c)(2).TrimEnd("$"c)

            ' Alarm requests carry the session ID, and each reply names the applied option and
            ' echoes that ID.
            Assert.Equal("Reply|Fire Alarm applied|" & strID & "$", Ask("AlarmOption|Fire Alarm|" & strID & "$"))
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("* Fire alarm applied by a mobile alarm user.")))
            Assert.True(CBool(Field(objForm, "blnAlarmIsRunning")))
            ' This database has no bell day, so the timer is on here because of the alarm; the
            ' refused test sees it off.
            Assert.True(objForm.BellSchedulingTimer.Enabled)

            Assert.Equal("Reply|Stop Alarm applied|" & strID & "$", Ask("AlarmOption|Stop Alarm|" & strID & "$"))
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("The alarm is stopped by a mobile alarm user.")))
            Assert.False(CBool(Field(objForm, "blnAlarmIsRunning")))
            ' Counting the bytes now lets the All Clear check look only at commands sent after the
            ' stop.
            Dim intStopped As Integer = Relay.Commands().Length

            Assert.Equal("Reply|All Clear applied|" & strID & "$", Ask("AlarmOption|All Clear|" & strID & "$"))
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("All-Clear is run by a mobile alarm user.")))
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("All Clear started.")))
            ' All Clear runs its pattern to the end, so it gets the longer wait.
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains("All Clear finished."), 15000))
            Assert.Contains("FF0101", Relay.Commands().Substring(intStopped))
            ' The alarm log is read from the form's own root, as the first file in its Alarm Log
            ' folder.
            Dim strAlarmLog As String = File.ReadAllText(Directory.GetFiles(Path.Combine(CStr(Field(objForm, "str_iBellRoot")), "Log Files", "Alarm Log"))(0))
            Assert.Contains("* Fire alarm applied by a mobile alarm user.", strAlarmLog)
        Finally
            objForm.Quit()
            Relay.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub RefusedRequestsGetTheirReplyAndRunNothing()
        Dim objForm As Controller = OpenWithServer()
        Try
            ' A refused login still gets a numeric ID in its Reply, while an empty field gets an
            ' Info reply with 0.
            Assert.Matches("^Reply\|Incorrect username or password\.\|\d+\$$", Ask("Login|administrator&wrong|0$"))
            Assert.Matches("^Reply\|You have no permission to run alarm\.\|\d+\$$", Ask("Login|teacher&teacher|0$"))
            Assert.Equal("Info|Empty username or password is invalid.|0$", Ask("Login|administrator&|0$"))
            ' An ID that was never issued reads as an ended session.
            Assert.Equal("Info|Session ended.|0$", Ask("AlarmOption|Fire Alarm|12345$"))
            ' Without its closing $ the message is refused as invalid.
            Assert.Equal("Info|Invalid request|iBell@l@rmServer2o14$", Ask("Login|administrator&admin|0"))
            ' A client that sends nothing holds up the next one only for a while.
            Using objSilent As New TcpClient("127.0.0.1", 1954)
                ' The login is answered while the silent client's connection is still open.
                Assert.Matches("^Reply\|Verified\|\d+\$$", Ask("Login|administrator&admin|0$"))
            End Using

            Dim strID As String = LogIn("administrator", "admin")
            Ask("Logout|0|" & strID & "$", False)
            ' The logout is confirmed only by the status line, which names the removed ID.
            Assert.True(WaitFor(Function() StatusLines(objForm).Any(Function(l) l.EndsWith(strID & " was logout and the user data was removed."))))
            Assert.Equal("Info|Session ended.|0$", Ask("AlarmOption|Fire Alarm|" & strID & "$"))

            strID = LogIn("administrator", "admin")
            Dim dicStart = CType(Field(objForm, "ID_ConnetionStartTime_dict"), Dictionary(Of Integer, Date))
            ' Backdating the session's start by four minutes makes the next request time out.
            dicStart(CInt(strID)) = Now.AddMinutes(-4)
            Assert.Equal("Info|Session timeout.|0$", Ask("AlarmOption|Fire Alarm|" & strID & "$"))

            Assert.False(CBool(Field(objForm, "blnAlarmIsRunning")))
            Assert.False(objForm.BellSchedulingTimer.Enabled)
        Finally
            objForm.Quit()
        End Try
    End Sub

    <Fact>
    Public Sub TurningTheSettingOffStopsTheServer()
        Dim objForm As Controller = OpenWithServer()
        Try
            ' Logging in first leaves a session entry that switching off must clear.
            LogIn("administrator", "admin")
            ' The flag is cleared before ProcessMobileAlarmSetting(False), the same order Quit
            ' uses.
            SetField(objForm, "blnIsMobileAlarmSet", False)
            CallMethod(objForm, "ProcessMobileAlarmSetting", False)
            Assert.Equal("No", objForm.txtboxMobileAlarmNote.Text)
            Assert.Empty(CType(Field(objForm, "ID_Socket_dict"), IDictionary))
            Assert.True(WaitFor(Function() StatusLines(objForm).Contains(">> Mobile Alarm Server is exited...")))
            ' Once the server is down nothing listens on 1954, so connecting throws.
            Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", 1954).Close())
        Finally
            objForm.Quit()
        End Try
    End Sub

End Class
