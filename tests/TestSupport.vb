Imports System.Reflection
Imports System.Threading
Imports Mono.Data.Sqlite

''' <summary>
''' Answers the program's dialogs as a person would (message boxes and the login dialog), pumps the
''' message loop so that its timers run, and reaches the form's private members by name.
''' </summary>
Public Module Ui
    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Answers As New Queue(Of String)
    Public ReadOnly Logins As New Queue(Of String())
    Private WithEvents tmrAnswer As System.Windows.Forms.Timer
    Private Const Flags As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

    Public Sub Reset()
        Messages.Clear()
        Answers.Clear()
        Logins.Clear()
        If tmrAnswer IsNot Nothing Then tmrAnswer.Dispose()
        tmrAnswer = New System.Windows.Forms.Timer With {.Interval = 50}
        tmrAnswer.Start()
    End Sub

    ' A message box gets the next queued answer (else OK, or No); the login dialog the next queued
    ' user name and password (else Cancel).
    Private Sub tmrAnswer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrAnswer.Tick
        Dim ltForms = Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible).ToList()
        Dim objBox As Form = ltForms.FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
        Dim objLogin As Form = ltForms.FirstOrDefault(Function(f) TypeOf f Is fclsLoginControllerPlus)
        Dim objButton As Button
        If objBox IsNot Nothing Then
            Messages.Add(CStr(objBox.GetType().GetField("msgbox_text", Flags).GetValue(objBox)))
            Dim strAnswer As String = If(Answers.Count > 0, Answers.Dequeue(), "OK")
            Dim ltButtons = objBox.Controls.OfType(Of Button)().ToList()
            objButton = If(ltButtons.FirstOrDefault(Function(b) b.Text = strAnswer), ltButtons.Last())
        ElseIf objLogin IsNot Nothing Then
            Dim strLogin() As String = If(Logins.Count > 0, Logins.Dequeue(), Nothing)
            objButton = DirectCast(objLogin.Controls("btnCancel"), Button)
            If strLogin IsNot Nothing Then
                objLogin.Controls("txtboxUsername").Text = strLogin(0)
                objLogin.Controls("txtboxPassword").Text = strLogin(1)
                objButton = DirectCast(objLogin.Controls("btnLogin"), Button)
            End If
        Else
            Return
        End If
        ' Clicked after this tick, so that a message box the click raises is answered too.
        tmrAnswer.Stop()
        objButton.BeginInvoke(New MethodInvoker(Sub()
                                                    tmrAnswer.Start()
                                                    objButton.PerformClick()
                                                End Sub))
    End Sub

    Public Sub Pump(ByVal intMilliSec As Integer)
        Dim objWatch As Stopwatch = Stopwatch.StartNew()
        While objWatch.ElapsedMilliseconds < intMilliSec
            Application.DoEvents()
            Thread.Sleep(5)
        End While
    End Sub

    Public Function WaitFor(ByVal fnCondition As Func(Of Boolean), Optional ByVal intMilliSec As Integer = 10000) As Boolean
        Dim objWatch As Stopwatch = Stopwatch.StartNew()
        While Not fnCondition()
            If objWatch.ElapsedMilliseconds > intMilliSec Then Return False
            Application.DoEvents()
            Thread.Sleep(5)
        End While
        Return True
    End Function

    Public Function Field(ByVal objTarget As Object, ByVal strName As String) As Object
        Return GetType(fenlaLio).GetField(strName, Flags).GetValue(objTarget)
    End Function

    Public Sub SetField(ByVal objTarget As Object, ByVal strName As String, ByVal objValue As Object)
        GetType(fenlaLio).GetField(strName, Flags).SetValue(objTarget, objValue)
    End Sub

    Public Function CallMethod(ByVal objTarget As Object, ByVal strName As String, ByVal ParamArray objArgs() As Object) As Object
        Return GetType(fenlaLio).GetMethod(strName, Flags).Invoke(objTarget, objArgs)
    End Function

    Public Function Control(ByVal objForm As Form, ByVal strName As String) As Control
        Return objForm.Controls.Find(strName, True)(0)
    End Function

    Public Function StatusLines(ByVal objForm As Form) As List(Of String)
        Return CType(Control(objForm, "lstboxStatus"), ListBox).Items.Cast(Of Object)().Select(Function(o) CStr(o)).ToList()
    End Function
End Module

''' <summary>
''' The controller as a test runs it: a root folder of the test's own, with the program's Audio Files
''' and Image Files and a fresh database made from the shipped SQL, and the form taken behind the
''' licence check.
''' </summary>
Public Class Controller
    Inherits fenlaLio

    ' fenlaLioPlus_Load ends at the licence check, so Open runs its steps on the form instead.
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
    End Sub

    Public Shared Function NewRoot() As String
        Dim strRoot As String = Path.Combine(Path.GetTempPath(), "fenlaLio-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strRoot)
        Return strRoot
    End Function

    Public Shared Function NewRootWithDatabase() As String
        Dim strRoot As String = NewRoot()
        Dim strBase As String = AppDomain.CurrentDomain.BaseDirectory
        For Each strFolder As String In {"Audio Files", "Image Files", "Database"}
            Directory.CreateDirectory(Path.Combine(strRoot, strFolder))
        Next
        For Each strFolder As String In {"Audio Files", "Image Files"}
            For Each strFile As String In Directory.GetFiles(Path.Combine(strBase, strFolder))
                File.Copy(strFile, Path.Combine(strRoot, strFolder, Path.GetFileName(strFile)))
            Next
        Next
        Sql(strRoot, File.ReadAllText(Path.Combine(strBase, "Database", "drameLioPlusDB.sql")))
        Return strRoot
    End Function

    ' Plays the setup program's part: edits the database directly.
    Public Shared Function Sql(ByVal strRoot As String, ByVal strSql As String, ByVal ParamArray objValues() As Object) As Object
        Using objConn As New SqliteConnection("Data Source=" & Path.Combine(strRoot, "Database", "drameLioPlusDB.accdb"))
            objConn.Open()
            Using objCmd As New SqliteCommand(strSql, objConn)
                For i As Integer = 0 To objValues.Length - 1
                    objCmd.Parameters.Add(New SqliteParameter(CStr(i + 1), objValues(i)))
                Next
                Return objCmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ' Today's drill row for bell alarms: the alarm at one time and its All Clear at another.
    Public Shared Sub AddDrillDay(ByVal strRoot As String, ByVal dtAlarm As Date, ByVal dtClear As Date)
        Sql(strRoot, "INSERT INTO AlarmDrills (Drill_Date, IsBell_Alarm, Drill_Settings) VALUES (?1, 1, ?2)", Today.ToString("yyyy-MM-dd"),
            "D|1^Fire@" & dtAlarm.ToString("HH:mm:ss") & "~All Clear@" & dtClear.ToString("HH:mm:ss") & "|")
    End Sub

    ' Short bell patterns for Fire and All Clear, so that a test sees them loop and end.
    Public Shared Sub ShortenBellAlarms(ByVal strRoot As String)
        Sql(strRoot, "UPDATE Alarm SET Alarm_Pattern = '1+1|#1' WHERE Alarm_Name = 'Fire' AND IsBell_Alarm = 1")
        Sql(strRoot, "UPDATE Alarm SET Alarm_Pattern = '1+0|#1' WHERE Alarm_Name = 'All Clear' AND IsBell_Alarm = 1")
    End Sub

    ' Today's row of the bell timetable, in the table of this year's parity.
    Public Shared Sub AddBellDay(ByVal strRoot As String, ByVal strBellSettings As String)
        Sql(strRoot, "INSERT INTO " & If(Today.Year Mod 2 = 1, "SpecificDayOdd", "SpecificDayEven") & " (Day_No, Bell_Date, Bell_Settings) VALUES (?1, ?2, ?3)", Today.DayOfYear, Today.ToString("yyyy-MM-dd"), strBellSettings)
    End Sub

    ''' <summary>
    ''' Builds the form and runs the steps of fenlaLioPlus_Load on strRoot, skipping only
    ''' ValidateLicenseAndActivation.
    ''' </summary>
    Public Shared Function Open(ByVal strRoot As String) As Controller
        Ui.Reset()
        Dim f As New Controller()
        f.Show()
        SetField(f, "str_iBellRoot", strRoot)
        SetField(f, "intOperationStatus", -1)
        SetField(f, "strTrafficLightImageFolderPath", strRoot & "/Image Files")
        Dim objLog As New clsMessageLog(strRoot)
        SetField(f, "objLog", objLog)
        objLog.ManageSystemLogfiles(Today)
        Dim objSystemInfo As New clsSystemInfo(strRoot)
        SetField(f, "objSystemInfo", objSystemInfo)
        If Not (objSystemInfo.CheckDatabase() AndAlso objSystemInfo.RetrieveSystemData()) Then
            Throw New InvalidOperationException("The test database could not be read.")
        End If
        SetField(f, "blnDatabaseIsAccessible", True)
        ' The steps after ValidateLicenseAndActivation.
        Dim objData = objSystemInfo.SystemData
        If objData.VerifyingUser AndAlso Not CallMethod(f, "VerifyUser") Then
            SetField(f, "blnControllerIsClosing", True)
            f.Close()
            Return f
        End If
        f.spRelaySerialPort.PortName = objData.RelayPort
        SetField(f, "strDbConnectionString", objSystemInfo.DbConnectionString)
        SetField(f, "objBellSettings", New DayBellSettings())
        SetField(f, "dtMidnightOperationDate", Today)
        SetField(f, "strMidnightAutoLoadingTime", " 11:59:50 PM")
        CallMethod(f, "SetupIntervalForMidnightOperationTimer")
        Dim strDevices() As String = {"Electric Bell", "Audio Speaker", "Bell & Speaker"}
        SetField(f, "intBellDeviceType", objData.BellDeviceType)
        SetField(f, "intAlarmDeviceType", objData.AlarmDeviceType)
        If objData.BellDeviceType < 1 OrElse objData.BellDeviceType > 3 OrElse objData.AlarmDeviceType < 1 OrElse objData.AlarmDeviceType > 3 Then
            SetField(f, "blnControllerIsClosing", True)
            f.Close()
            Return f
        End If
        f.txtboxBellDevice.Text = strDevices(objData.BellDeviceType - 1)
        f.txtboxAlarmDevice.Text = strDevices(objData.AlarmDeviceType - 1)
        SetField(f, "blnIsMobileAlarmSet", objData.SetMobileAlarm)
        If objData.BellDeviceType <> 2 Then
            CallMethod(f, "CheckRelayConnection")
            f.RelayCheckingTimer.Interval = 2000
            f.RelayCheckingTimer.Start()
        End If
        f.DatabaseCheckingTimer.Interval = 5000
        f.DatabaseCheckingTimer.Start()
        CallMethod(f, "ConfigureAlarmAndDrill")
        CallMethod(f, "SetupBellTimetableAndTimer", Today)
        f.CheckUpdateTimer.Interval = 50000
        f.CheckUpdateTimer.Start()
        CallMethod(f, "ProcessMobileAlarmSetting", objData.SetMobileAlarm)
        Return f
    End Function

    ' A window message, as Windows hands it to the form.
    Public Sub HandleMessage(ByRef m As Message)
        WndProc(m)
    End Sub

    ' Closes the form as the Exit button does, without asking.
    Public Sub Quit()
        CallMethod(Me, "StopAllTimersAndAudioPlayersForCloseController")
        SetField(Me, "blnIsMobileAlarmSet", False)
        CallMethod(Me, "ProcessMobileAlarmSetting", False)
        WaitFor(Function() Not bgwWorkerOnServer.IsBusy)
        SetField(Me, "blnControllerIsClosing", True)
        Close()
        Dispose()
    End Sub
End Class

''' <summary>
''' The USB relay stand-in (stubs/relay.sh) and the relay commands it has received, in hex.
''' </summary>
Public Module Relay
    Public ReadOnly LogFile As String = Path.Combine(Path.GetTempPath(), "fenlaLio-relay.log")

    Public Sub Start()
        File.Delete(LogFile)
        Run("start """ & LogFile & """")
    End Sub

    Public Sub [Stop]()
        Run("stop")
    End Sub

    Private Sub Run(ByVal strArgs As String)
        Dim strScript As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "relay.sh")
        Process.Start(New ProcessStartInfo("bash", """" & strScript & """ " & strArgs) With {.UseShellExecute = False}).WaitForExit()
    End Sub

    Public Function Commands() As String
        Return If(File.Exists(LogFile), BitConverter.ToString(File.ReadAllBytes(LogFile)).Replace("-", ""), "")
    End Function
End Module
