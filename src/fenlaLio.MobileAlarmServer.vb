Imports System.Data.OleDb
Imports System.Net.Sockets
Imports System.Threading

Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form

#Region " Variables and constants "

    'Mobile alarm

    ' objects to hold data of most recent request
    Private ltBellAlarmNamePattern As List(Of BellAlarmNamePattern)
    Private ltAlarmAudioSettings As List(Of AlarmAudioSettings)

    'All parameters for checking the settings of alarms
    Private blnFireAlarmIsSetup As Boolean
    Private blnLockdownAlarmIsSetup As Boolean

    Private ltBellAlarmNames As List(Of String)
    Private ltAudioAlarmNames As List(Of String)

    ''' <summary>
    ''' This value represents the startup message when the server is starting up.
    ''' </summary>
    ''' <remarks></remarks>
    Private Const strcstStartServerNote As String = ">> Mobile Alarm Server started..."

    ''' <summary>
    ''' This value represents the port number to listen to when waiting for a connection. Using the testing port: 1954 for this application.
    ''' </summary>
    ''' <remarks></remarks>
    Private Const intcstPort As Integer = 1954

    ''' 
    ''' These values are some constants including:
    ''' the name for the server messageing
    ''' a  message and information in a format to be sent to a client
    '''     
    Protected Const strcstAlarmOption As String = "AlarmOption"
    Protected Const strcstLogoutText As String = "Logout"
    Protected Const strcstInfoUnauthorisedConnection As String = "Info|Unauthorised connection.|0$"
    Protected Const strcstConnectionTimeout As String = "Info|Session timeout.|0$"
    Protected Const strcstInfoSessionEnded As String = "Info|Session ended.|0$"
    Protected Const strcstInfoServerStopped As String = "Info|Alarm server was stopped.|0$"
    Protected Const strcstInvalidRequest As String = "Info|Invalid request|iBell@l@rmServer2o14$"

    Private localAddr As System.Net.IPAddress
    Private ntwkStream As NetworkStream

    Private Shared dsData As DataStore

#End Region

#Region " Form Events "

    Private Sub btnLockdown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLockdown.Click
        Try
            Dim intResult As Integer = MessageBox.Show("Are you sure you want to run Lockdown alarm?", "Confirm Lockdown Alarm", MessageBoxButtons.YesNo)
            If intResult <> System.Windows.Forms.DialogResult.Yes Then
                Exit Sub
            Else
                StopAlarm()
                blnIsMobileAlarmUser = False
                blnDrillIsRunning = False
                blnAlarmIsRunning = True

                PauseBellTimetableAndDrillScheduleAutomatically()
                If StartEmergencyAlarmOrAllClear("Lockdown Alarm") Then
                    logControllerMessageAndAddToStatusBox("* Lockdown alarm applied by a local user.")
                Else
                    ' A failed start leaves no alarm running.
                    blnAlarmIsRunning = False
                End If
            End If
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* btnLockdown_Click() Exception: " & ex.Message)
            objLog.TraceLog("btnLockdown_Click() Exception: " & ex.Message, "Alarm Log")
        End Try
    End Sub

    Private Function LoadAlarmDataByDeviceTypeAndSetNameList(Optional ByVal blnReloadAlarmNameList As Boolean = False) As Boolean
        Static blnIsFirstTimeLoadedAlarmFormData As Boolean = True
        Const blnBellAlarmYes As Boolean = True
        Const blnBellAlarmNO As Boolean = False

        Dim blnResult As Boolean = False

        Try
            ''get the data
            Dim myConn As OleDb.OleDbConnection = New OleDbConnection(strDbConnectionString)
            Dim myComm As OleDb.OleDbCommand = New OleDb.OleDbCommand
            myComm.Connection = myConn
            myComm.CommandText = "EXECUTE spGetAllAlarms"

            Dim blnIsBellAlarmDevice As Boolean = False

            Try
                myConn.Open()
                blnDatabaseIsAccessible = True

                'setting the type of devices
                Select Case intAlarmDeviceType
                    Case eAlarmDeviceType.BellType
                        blnIsBellAlarmDevice = blnBellAlarmYes

                        ltBellAlarmNames = New List(Of String)
                        ltBellAlarmNamePattern = New List(Of BellAlarmNamePattern)

                        lblSelectOtherAlarm.Text = "Click to select other bell alarm below:"

                    Case eAlarmDeviceType.AudioType
                        blnIsBellAlarmDevice = blnBellAlarmNO

                        ltAudioAlarmNames = New List(Of String)
                        ltAlarmAudioSettings = New List(Of AlarmAudioSettings)

                        lblSelectOtherAlarm.Text = "Click to select other audio alarm below:"

                    Case eAlarmDeviceType.AudioAndBellType
                        blnIsBellAlarmDevice = blnBellAlarmNO

                        ltBellAlarmNames = New List(Of String)
                        ltAudioAlarmNames = New List(Of String)

                        ltBellAlarmNamePattern = New List(Of BellAlarmNamePattern)
                        ltAlarmAudioSettings = New List(Of AlarmAudioSettings)

                        lblSelectOtherAlarm.Text = "Click to select other alarm below:"

                End Select

                'Reseting the "if fire or all clear is set" tags
                blnFireAlarmIsSetup = False
                blnLockdownAlarmIsSetup = False
                blnAllClearIsSetup = False

                ' Stays True only while every row read is adopted.
                Dim blnAlarmSettingAdopted As Boolean = True

                'execute the query
                Dim rMyReader As OleDbDataReader = myComm.ExecuteReader

                If rMyReader.HasRows And rMyReader.FieldCount > 0 Then
                    ' create name and pattern elements' variables
                    Dim strAlarmName As String = ""
                    Dim strAlarmPattern As String = ""

                    Const blnIsBellDeviceConst As Boolean = True

                    'get and store data
                    While rMyReader.Read()

                        If Not IsDBNull(rMyReader("IsBell_Alarm")) Then

                            strAlarmName = rMyReader("Alarm_Name")
                            blnAlarmSettingAdopted = blnAlarmSettingAdopted And rMyReader("Settings_Adopted")

                            strAlarmPattern = rMyReader("Alarm_Pattern")

                            If intAlarmDeviceType = eAlarmDeviceType.BellType Then
                                If rMyReader("IsBell_Alarm") = blnIsBellDeviceConst Then
                                    ltBellAlarmNamePattern.Add(New BellAlarmNamePattern(strAlarmName, strAlarmPattern))

                                    If strAlarmName = "Fire" Then
                                        blnFireAlarmIsSetup = True
                                    ElseIf strAlarmName = "Lockdown" Then
                                        blnLockdownAlarmIsSetup = True
                                    ElseIf strAlarmName = "All Clear" Then
                                        blnAllClearIsSetup = True
                                    Else
                                        ltBellAlarmNames.Add(strAlarmName)
                                    End If
                                End If
                            ElseIf intAlarmDeviceType = eAlarmDeviceType.AudioType Then
                                If rMyReader("IsBell_Alarm") <> blnIsBellDeviceConst Then
                                    ltAlarmAudioSettings.Add(New AlarmAudioSettings(strAlarmName, strAlarmPattern))

                                    If strAlarmName = "Fire" Then
                                        blnFireAlarmIsSetup = True
                                    ElseIf strAlarmName = "Lockdown" Then
                                        blnLockdownAlarmIsSetup = True
                                    ElseIf strAlarmName = "All Clear" Then
                                        blnAllClearIsSetup = True
                                    Else
                                        ltAudioAlarmNames.Add(strAlarmName)
                                    End If
                                End If
                            ElseIf intAlarmDeviceType = eAlarmDeviceType.AudioAndBellType Then
                                If rMyReader("IsBell_Alarm") = blnIsBellDeviceConst Then
                                    ltBellAlarmNamePattern.Add(New BellAlarmNamePattern(strAlarmName, strAlarmPattern))

                                    If strAlarmName <> "Fire" And strAlarmName <> "Lockdown" And strAlarmName <> "All Clear" Then
                                        ltBellAlarmNames.Add(strAlarmName)
                                    End If
                                Else
                                    ltAlarmAudioSettings.Add(New AlarmAudioSettings(strAlarmName, strAlarmPattern))

                                    If strAlarmName = "Fire" Then
                                        blnFireAlarmIsSetup = True
                                    ElseIf strAlarmName = "Lockdown" Then
                                        blnLockdownAlarmIsSetup = True
                                    ElseIf strAlarmName = "All Clear" Then
                                        blnAllClearIsSetup = True
                                    Else
                                        ltAudioAlarmNames.Add(strAlarmName)
                                    End If
                                End If
                            End If
                        End If
                    End While

                    rMyReader.Close()
                    myConn.Close()

                    'Change alarmNameList items in the listbox if the setting of any alarm is changed
                    If blnIsFirstTimeLoadedAlarmFormData Or blnReloadAlarmNameList Or Not blnAlarmSettingAdopted Then
                        lstboxAlarmNames.Items.Clear()

                        Dim ltAlarmNameList As List(Of String)
                        If intAlarmDeviceType = eAlarmDeviceType.BellType Then
                            ltAlarmNameList = ltBellAlarmNames
                        Else
                            ltAlarmNameList = ltAudioAlarmNames
                        End If

                        If ltAlarmNameList.Count > 0 Then
                            For Each strAlarmName In ltAlarmNameList
                                lstboxAlarmNames.Items.Add(strAlarmName)
                                lstboxAlarmNames.Sorted = True
                            Next
                        End If
                    End If

                    'Readying the Start Alarm button
                    If lstboxAlarmNames.Items.Count > 0 Then
                        btnStartAlarm.Enabled = True
                    Else
                        btnStartAlarm.Enabled = False
                    End If

                    If blnFireAlarmIsSetup Then
                        btnFire.Text = "Fire"
                        btnFire.Enabled = True
                    Else
                        btnFire.Text = "X Fire"
                        btnFire.Enabled = False
                    End If

                    'Lockdown
                    If blnLockdownAlarmIsSetup Then
                        btnLockdown.Text = "Lockdown"
                        btnLockdown.Enabled = True
                    Else
                        btnLockdown.Text = "X Lockdown"
                        btnLockdown.Enabled = False
                    End If

                    If blnIsFirstTimeLoadedAlarmFormData Then
                        blnIsFirstTimeLoadedAlarmFormData = False
                        logControllerMessageAndAddToStatusBox("Alarm data is updated.")
                    End If

                    grpboxAlarmOptions.Visible = True
                    txtboxWarningOnAlarmAndDrill.Visible = False
                    blnResult = True
                Else
                    myConn.Close()
                    strMessage = "No alarm settings are available."
                    lblSelectOtherAlarm.Text = strMessage
                    logControllerMessageAndAddToStatusBox(strMessage)
                    objLog.TraceLog(strMessage, "Alarm Log")
                    txtboxWarningOnAlarmAndDrill.Visible = True
                    grpboxAlarmOptions.Visible = False

                    If lstboxAlarmNames.Items.Count <= 0 Then
                        btnStartAlarm.Enabled = False
                    End If

                    Return False
                End If

            Catch ex As Exception
                blnDatabaseIsAccessible = False
                logControllerMessageAndAddToStatusBox("LoadAlarmDataByDeviceTypeAndSetNameList() Exception: " & ex.Message)
                Return False
            Finally
                myConn.Close()
            End Try

            If intAlarmDeviceType <> eAlarmDeviceType.AudioAndBellType Then
                blnResult = ResetAlarmSettingsAdoptedInDB(blnIsBellAlarmDevice)
            Else
                blnResult = ResetAlarmSettingsAdoptedInDB(blnBellAlarmYes)
                blnResult = ResetAlarmSettingsAdoptedInDB(blnBellAlarmNO) And blnResult
            End If

            ''show the updated status
            DisplayAndLogStatus()

        Catch ex As Exception
            'Code for handling the error.
            logControllerMessageAndAddToStatusBox("* LoadAlarmDataByDeviceTypeAndSetNameList() Exception: " & ex.Message)
        End Try

        Return blnResult
    End Function

    Private Function ResetAlarmSettingsAdoptedInDB(ByVal blnIsBellAlarmDevice As Boolean) As Boolean
        Dim objAlarmConn As OleDbConnection

        Dim strCommand As String

        objAlarmConn = New OleDbConnection(strDbConnectionString)
        Dim objCommand As OleDbCommand = New OleDbCommand
        objCommand.Connection = objAlarmConn

        'Ready to set the IsBell_Alarm reading
        'Updating the Settings_Adopted to reset it to 0
        objCommand = New OleDbCommand
        objCommand.Connection = objAlarmConn

        'Execute a proc here: 
        strCommand = "EXECUTE spUpdateAlarmAdoptedByType"

        objCommand.CommandText = strCommand

        'add parameters to the procName for the tblAlarmTemp: inIsBellAlarm is used to select the type of alarms to update, inSettingsAdopted is the new value to update and inUpdateDate is the updating time
        Dim myParam1 = New OleDb.OleDbParameter
        myParam1.ParameterName = "inIsBellAlarm"
        myParam1.OleDbType = System.Data.OleDb.OleDbType.Boolean
        myParam1.Size = 10
        myParam1.Value = blnIsBellAlarmDevice

        objCommand.Parameters.Add(myParam1)

        'add parameters to the procName: True or false based on the given index
        Dim myParam2 = New OleDb.OleDbParameter
        myParam2.ParameterName = "inSettingsAdopted"
        myParam2.OleDbType = System.Data.OleDb.OleDbType.Boolean
        myParam2.Size = 10
        myParam2.Value = True

        objCommand.Parameters.Add(myParam2)

        'add parameters to the procName: Today date and time is updated
        Dim myParam3 = New OleDb.OleDbParameter
        myParam3.ParameterName = "inUpdateDate"
        myParam3.OleDbType = System.Data.OleDb.OleDbType.Date
        myParam3.Size = 20
        myParam3.Value = DateAndTime.Today.Date

        objCommand.Parameters.Add(myParam3)

        Try
            objAlarmConn.Open()
            objCommand.ExecuteNonQuery()
            objAlarmConn.Close()
        Catch ex As Exception
            'Code for handling the error.
            lstboxStatus.Items.Add("* Error: updating Settings_Adopted failed.")
            lstboxStatus.Items.Add("Please ensure Alarm datatable is closed.")
            logControllerMessageAndAddToStatusBox("* UpdateAlarmAdoptedInDB() Exception: " & ex.Message & " when open Alarm datatable for updating Settings_Adopted.")
            Return False
        Finally
            objAlarmConn.Close()
        End Try

        Return True
    End Function

    'Get the settings of an alarm in a alarmAudioSettings object based on a alarm name given
    Private Function GetAudioAlarmSettingsByName(ByVal strName As String) As Object
        Dim objAlarmSettings As Object = New Object

        Try
            For Each itemSettings In ltAlarmAudioSettings
                'compare the settings name with the given name, ignoring case
                If itemSettings.Name.ToLower = strName.ToLower Then
                    objAlarmSettings = itemSettings
                End If
            Next
        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* GetAudioAlarmSettingsByName() Exception: " & ex.Message)
        End Try

        Return objAlarmSettings
    End Function

#End Region

#Region " Controller Methods "

    Protected Sub addTextToStatusBox(ByVal strMessage As String)
        If blnControllerIsClosing Then Exit Sub

        'InvokeRequired required compares the thread ID of the
        'calling thread to the thread ID of the creating thread.
        'If these threads are different, it returns true.
        If lstboxStatus.InvokeRequired Then
            Dim d As New addTextToStatusBoxCallback(AddressOf addTextToStatusBox)
            Me.Invoke(d, New Object() {strMessage})
        Else
            'Adding first line:
            lstboxStatus.Items.Add(strMessage)
            'Adding second line as a split line to distinguish each sub status box in the main box accordingly:
            lstboxStatus.Items.Add("---------------------------------------------------------------------------------")

            moveupLinesInStatusBox()
        End If
    End Sub

    Protected Sub logControllerMessageAndAddToStatusBox(ByVal strMessage As String)
        If blnControllerIsClosing Then Exit Sub
        If lstboxStatus.InvokeRequired Then
            Dim d As New logControllerMessageAndAddToStatusBoxCallback(AddressOf logControllerMessageAndAddToStatusBox)
            Me.Invoke(d, New Object() {strMessage})
        Else
            If String.IsNullOrEmpty(strMessage) Then
                Exit Sub
            End If
            lstboxStatus.Items.Add(strMessage)
            'Adding second line as a split line to distinguish each sub status box in the main box accordingly:
            lstboxStatus.Items.Add("---------------------------------------------------------------------------------")

            moveupLinesInStatusBox()

            objLog.TraceLog(strMessage, "Controller Plus Log")
        End If
    End Sub

    Protected Sub logAlarmMessageAndAddToStatusBox(ByVal strMessage As String)
        If blnControllerIsClosing Then Exit Sub
        If lstboxStatus.InvokeRequired Then
            Dim d As New logAlarmMessageAndAddToStatusBoxCallback(AddressOf logAlarmMessageAndAddToStatusBox)
            Me.Invoke(d, New Object() {strMessage})
        Else
            lstboxStatus.Items.Add(strMessage)
            'Adding second line as a split line to distinguish each sub status box in the main box accordingly:
            lstboxStatus.Items.Add("---------------------------------------------------------------------------------")

            moveupLinesInStatusBox()

            objLog.TraceLog(strMessage, "Alarm Log")
        End If
    End Sub

    Protected Sub moveupLinesInStatusBox()
        If lstboxStatus.InvokeRequired Then
            Dim d As New moveupLinesInStatusBoxCallback(AddressOf moveupLinesInStatusBox)
            Me.Invoke(d)
        Else
            Try
                'Remove the oldest lines when the status box holds too many lines
                If lstboxStatus.Items.Count > 120 Then
                    Dim intIndex As Integer = lstboxStatus.Items.Count - 1

                    Dim [continue] As Boolean = True
                    While [continue]
                        lstboxStatus.Items.Remove(lstboxStatus.Items.Item(0))
                        intIndex = intIndex - 1

                        If intIndex < 60 Then
                            [continue] = False
                        End If
                    End While

                End If

                'Scroll down to display the latest status
                If lstboxStatus.Items.Count > 10 Then
                    lstboxStatus.TopIndex = lstboxStatus.Items.Count - 3
                End If

            Catch ex As Exception
                objLog.TraceLog("moveupLinesInStatusBox() Exception: " & ex.Message, "Controller Plus Log")
            End Try
        End If
    End Sub

    Protected Sub invokeTraceLog(ByVal strMessage As String)
        If lstboxStatus.InvokeRequired Then
            Dim d As New invokeTraceLogCallback(AddressOf invokeTraceLog)
            Me.Invoke(d, New Object() {strMessage})
        Else
            objLog.TraceLog(strMessage, "Alarm Log")
        End If
    End Sub

#End Region

#Region " Mobile Alarm "

    ''' <summary>
    ''' StartFireAlarm - This function is called from a thread of the mobile alarm server: start the Fire Alarm
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub StartFireAlarm()
        blnIsMobileAlarmUser = True

        RunFireAlarmByMoblieOrDrill()
    End Sub

    ''' <summary>
    ''' StartLockdownAlarm - This function is called from a thread of the mobile alarm server: start the Lockdown Alarm
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub StartLockdownAlarm()
        blnIsMobileAlarmUser = True

        RunLockdownAlarmByMoblieOrDrill()
    End Sub

    ''' <summary>
    ''' StartStopAlarm - This function is called from a thread of the mobile alarm server: stop a running alarm
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub StartStopAlarm()
        blnIsMobileAlarmUser = True

        StopAlarmByMobileUser()
    End Sub

    ''' <summary>
    ''' StartClearAlarm - This function is called from a thread of the mobile alarm server: start the All Clear Alarm
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub StartClearAlarm()
        blnIsMobileAlarmUser = True

        blnIsMobileAllClearRequest = True

        RunAllClearByMobileOrDrill()
    End Sub

    Private Sub bgwWorkerOnServer_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgwWorkerOnServer.DoWork
        StartMobileAlarmServer()
    End Sub

    Private Sub StartMobileAlarmServer()
        Dim objTcpListener As TcpListener = New TcpListener(localAddr, intcstPort)

        'TcpClient object provides client connections. A TcpListener can also provide client connections when you call AcceptTcpClient()
        Dim objSocket As TcpClient

        Dim intCurrentConnectionId As Integer = 0
        Dim strNewConnMessage As String = ""
        Dim strClientCommand As String = ""
        Dim strClientMessage As String = ""
        Dim intConnectionIdWhenLoggingOut As Integer = -1

        Dim strLoginInfo() As String
        Dim strUsername As String = ""

        dsData = New DataStore

        ' Start listening for client requests.
        objTcpListener.Start()
        logAlarmMessageAndAddToStatusBox(strcstStartServerNote)
        objLog.TraceLog(strcstStartServerNote, "Controller Plus Log")

        Do
            Try
                ' If isMobileAlarmSet is set to No then close the server
                If Not blnIsMobileAlarmSet Then
                    objTcpListener.Stop()
                    objTcpListener = Nothing
                    CloseClientSocketsAndClearAllDictionaries()
                    logAlarmMessageAndAddToStatusBox(">> Mobile Alarm Server is exited.")
                    Exit Do
                End If

                Dim bytes(10024) As Byte

                'Reset the id of the current connection
                intCurrentConnectionId = 0

                ' Reset the id of the client that is loging out:
                intConnectionIdWhenLoggingOut = -1

                ' AcceptTcpClient will block until someone connects.
                objSocket = objTcpListener.AcceptTcpClient()

                'Get out of this loop and close this server:  The shutdown method still makes one last connection
                If Not blnIsMobileAlarmSet Then
                    SendMessage(objSocket, strcstInfoServerStopped)
                    logAlarmMessageAndAddToStatusBox(">> Mobile Alarm Server is exited...")
                    objTcpListener.Stop()
                    objTcpListener = Nothing
                    CloseClientSocketsAndClearAllDictionaries()
                    Exit Do
                End If

                ' Get the stream object for reading and writing.
                ntwkStream = objSocket.GetStream()

                If Not ntwkStream.CanRead Then
                    logAlarmMessageAndAddToStatusBox("* StartMobileAlarmServer() Error: the client stream is not readable.")
                    Continue Do
                End If

                ' A client that sends nothing must not hold up the others: the read gives up after 5 s.
                objSocket.ReceiveTimeout = 5000
                ' Read the data stream from the client.  Set the read pointer to the beginning of the stream.
                Dim intBytesRead As Integer = ntwkStream.Read(bytes, 0, Math.Min(bytes.Length, objSocket.ReceiveBufferSize))
                ' Translate data bytes to a ASCII string.
                strClientMessage = System.Text.Encoding.ASCII.GetString(bytes, 0, intBytesRead)

                If String.IsNullOrEmpty(strClientMessage) Then
                    Continue Do
                End If

                Dim intEndIndex As Integer = strClientMessage.IndexOf("$")
                If intEndIndex < 0 Then
                    SendMessage(objSocket, strcstInvalidRequest)
                    logAlarmMessageAndAddToStatusBox("StartMobileAlarmServer() Error: Invalid client message format.")
                    Continue Do
                End If

                'The client message format is: Command|User|$ or Command|0|X&Y$
                strNewConnMessage = strClientMessage.Substring(0, intEndIndex)
                Dim strParts() As String = Split(strNewConnMessage, "|")

                If strParts.Length = 3 Then
                    strClientCommand = strParts(0)
                    '-------------------------------------
                    If String.IsNullOrEmpty(strClientCommand) Then
                        SendMessage(objSocket, strcstInvalidRequest)
                        logAlarmMessageAndAddToStatusBox("Invalid client message: " & strNewConnMessage)
                        Continue Do
                    End If

                    'INFO is the message content for each type of action
                    strClientMessage = strParts(1)
                    If String.IsNullOrEmpty(strClientMessage) Then
                        SendMessage(objSocket, strcstInvalidRequest)
                        logAlarmMessageAndAddToStatusBox("Invalid client message: " & strNewConnMessage)
                        Continue Do
                    End If

                    Select Case strClientCommand

                        '-- Begin setting up the method to handle the connection type in the server for the Login menu item

                        'strClientMessage = Command|Username&Datetime$
                        Case "Login"

                            ' Split the client request message: Username&Datetime$
                            strLoginInfo = Split(strClientMessage, "&")

                            If Not strLoginInfo.Length = 2 Then
                                SendMessage(objSocket, strcstInvalidRequest)
                                logAlarmMessageAndAddToStatusBox("* StartMobileAlarmServer() Error: Invalid login format.")
                                Continue Do
                            End If
                            strUsername = strLoginInfo(0)

                            'Create a random index for storing the client socket and the login info to the dictionary for reusing
                            'Add 1 to the randomed number to prevent the number to be 0
                            Dim bytRandom(3) As Byte
                            Using objRng As New System.Security.Cryptography.RNGCryptoServiceProvider
                                objRng.GetBytes(bytRandom)
                            End Using
                            intCurrentConnectionId = CInt(BitConverter.ToUInt32(bytRandom, 0) Mod 9999UI) + 1

                            'Add the second value to the first value to prevent duplicating the random number
                            intCurrentConnectionId = intCurrentConnectionId + DateAndTime.Now.Second

                            addTextToStatusBox(">> Processing login request from user: " & strUsername & "  with ID: " & intCurrentConnectionId)

                            ' Adding the login data to the dictionary to prepare for processing
                            dsData.Store(strClientMessage, intCurrentConnectionId, objSocket)

                            'Start a new thread to process the data
                            Dim thdLoginInfo As New Thread(AddressOf processLoginInfo)
                            thdLoginInfo.Start()

                        '-- End

                        'strClientMessage = AlarmOption|ID$
                        Case Is = strcstAlarmOption
                            'Process the data
                            ' This is to start an alarm option: does the existent login user actually request an approriate alarm

                            intCurrentConnectionId = strParts(2)

                            Try
                                ' Verify if the id is acceptable if the connection id is authenticated
                                If Not isConnectionValid(intCurrentConnectionId) Then
                                    ' Sending an error to the client
                                    SendMessage(objSocket, strcstInfoSessionEnded)
                                    logAlarmMessageAndAddToStatusBox("An alarm request was rejected for connection exit of the connection with ID: " & intCurrentConnectionId)
                                    Continue Do
                                End If

                                ' Check the user message sent from the right one as browsing the id of the user in the keyvalue collection
                                If Not isConnectionAuthorised(intCurrentConnectionId) Then
                                    ' Sending an error to the client
                                    SendMessage(objSocket, strcstInfoUnauthorisedConnection)
                                    logAlarmMessageAndAddToStatusBox("An alarm request was rejected for verification failure of the connection with ID: " & intCurrentConnectionId)
                                    Continue Do
                                End If

                                ' Check if the session is authenticated and still valid: not time out
                                If isConnectionTimeout(intCurrentConnectionId) Then
                                    ' Sending an error to the client
                                    SendMessage(objSocket, strcstConnectionTimeout)
                                    logAlarmMessageAndAddToStatusBox("An alarm request was rejected for session timeout of the connection with ID: " & intCurrentConnectionId)
                                    Continue Do
                                End If

                                ' Adding the alarm data to the dictionary to prepare for processing
                                dsData.Store(strClientMessage, intCurrentConnectionId, objSocket)

                                'Start a new thread to process the data
                                Dim thdAlarmInfo As New Thread(AddressOf processAlarmInfo)
                                thdAlarmInfo.Start()
                            Catch ex As Exception
                                logAlarmMessageAndAddToStatusBox("StartMobileAlarmServer(): Exception 1: " & ex.Message)
                                Continue Do
                            End Try

                        'strClientMessage = Logout|ID$
                        '-- Begin setting for handling the Logout option in the main menu
                        Case Is = strcstLogoutText
                            intConnectionIdWhenLoggingOut = strParts(2)

                            Try
                                processLogoutRequest(intConnectionIdWhenLoggingOut)
                            Catch ex As Exception
                                logAlarmMessageAndAddToStatusBox("StartMobileAlarmServer() Exception 2: " & ex.Message)
                                Continue Do
                            End Try
                        '-- End

                        Case Else
                            SendMessage(objSocket, strcstInvalidRequest)
                            logAlarmMessageAndAddToStatusBox("StartMobileAlarmServer() Error: invalid data type: " & strClientCommand)

                    End Select
                Else
                    SendMessage(objSocket, strcstInvalidRequest)
                    logAlarmMessageAndAddToStatusBox("StartMobileAlarmServer() Error: Invalid client message: " & strNewConnMessage)
                End If

            Catch ex As Exception
                'Code for handling the error.
                objLog.TraceLog("StartMobileAlarmServer(): Exception 2: " & ex.Message, "Alarm Log")
                logAlarmMessageAndAddToStatusBox("StartMobileAlarmServer() Exception 3: " & ex.Message)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' SendMessage - This subroutine is to send a message to a client socket
    ''' </summary>
    ''' <param name="objSocket"></param>
    ''' <param name="strMessage"></param>
    ''' <remarks></remarks>
    Private Sub SendMessage(ByVal objSocket As TcpClient, ByVal strMessage As String)
        ' First, check the socket connection
        If Not objSocket.Connected Then
            logAlarmMessageAndAddToStatusBox("SendMessage() Error: the socket is not connected.")
            Exit Sub
        End If

        ' Get the stream object for reading and writing.
        Dim ntwkStream As NetworkStream = objSocket.GetStream()

        If Not ntwkStream.CanWrite Then
            logAlarmMessageAndAddToStatusBox("SendMessage() Error: the stream cannot write.")
            Exit Sub
        End If

        Try
            Dim byteStr() As Byte = System.Text.Encoding.ASCII.GetBytes(strMessage)
            ntwkStream.Write(byteStr, 0, byteStr.Length)
            ntwkStream.Flush()
        Catch ex As Exception
            logAlarmMessageAndAddToStatusBox("SendMessage() Exception: " & ex.Message)
        End Try
    End Sub

#End Region

End Class
