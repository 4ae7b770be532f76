Imports System.Text
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.IO
Imports System.Management
Imports iBell_Plus_Lib
Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles alarm requests from mobile clients over TCP. Each request's text, connection ID and
    ''' socket are read from dsData and go either to a login check against the user database or to
    ''' an alarm command, and each answer is sent back as an ASCII string through sendReply.
    ''' Per-connection state lives in five dictionaries keyed by connection ID (socket, username,
    ''' login count, verification flag, login start time), which RemoveUserInfoByID clears together
    ''' while closing the socket. A connection must log in first: processLoginInfo records the
    ''' verification flag and start time that processAlarmInfo and the timeout checks later read.
    ''' </summary>
    Private objSystemInfo As clsSystemInfo

#Region "Socket messaging implementation"
    Protected Const strcstIncorrectLoginInfo As String = "Incorrect username or password."
    Protected Const strcstNoAlarmPermission As String = "You have no permission to run alarm."
    Protected Const strcstInvalidData As String = "Invalid input data."
    ''' <summary>
    ''' Replies built here take the form "Reply|&lt;text&gt;|&lt;connection ID&gt;$", e.g.
    ''' "Reply|Verified|7$" for connection 7.
    ''' </summary>
    Protected Const strcstReplyPrefix As String = "Reply|"
    ''' <summary>
    ''' Already framed with a trailing "|0$", so these replies carry 0 instead of the caller's
    ''' connection ID.
    ''' </summary>
    Protected Const strcstInfoEmptyUsernameOrPassword As String = "Info|Empty username or password is invalid.|0$"

    ''' <summary>
    ''' Set by verifyAlarmLogin to the last trimmed, lower-cased username it checked, whether or not
    ''' the login succeeded.
    ''' </summary>
    Private strUsername As String

    ''' <summary>
    ''' Every field is Shared, so all instances see the same values: Store overwrites the data for
    ''' every holder, and constructing a new instance resets it to 0, an empty string and Nothing.
    ''' </summary>
    Private Class DataStore
        Private Shared intConnectionID As Integer
        Private Shared strUserData As String
        Private Shared tcpClientSocket As TcpClient

        Public Sub New()
            intConnectionID = 0
            strUserData = ""
            tcpClientSocket = Nothing
        End Sub

        Public Sub Store(ByVal strUsrData As String, ByVal intCnnID As Integer, ByVal tcpSocket As TcpClient)
            strUserData = strUsrData
            intConnectionID = intCnnID
            tcpClientSocket = tcpSocket
        End Sub

        Public ReadOnly Property CnnID() As Integer
            Get
                Return intConnectionID
            End Get
        End Property

        Public ReadOnly Property UserData() As String
            Get
                Return strUserData
            End Get
        End Property

        Public ReadOnly Property ClientSocket() As TcpClient
            Get
                Return tcpClientSocket
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Field order and types mirror the Win32 COPYDATASTRUCT layout (dwData, cbData, lpData).
    ''' </summary>
    Private Structure CopyData
        Dim dwData As IntPtr
        Dim cbData As Integer
        Dim lpData As IntPtr
    End Structure

    ''' <summary>
    ''' Handles a login request whose user data is "username&amp;password", and always answers with
    ''' sendReply.
    ''' </summary>
    Private Sub processLoginInfo()
        Dim intConnectionID As Integer = dsData.CnnID
        Dim strAlarmUserName As String = ""
        Dim strServerReply As String

        Dim clientSocket = dsData.ClientSocket

        Try
            ' The socket is stored again on every request, so the dictionary holds the socket the
            ' latest request arrived on.
            If ID_Socket_dict.ContainsKey(intConnectionID) Then
                ID_Socket_dict.Remove(intConnectionID)
            End If

            ID_Socket_dict.Item(intConnectionID) = dsData.ClientSocket

            ' The count is checked before it is raised. With intMaxLoginNum = 3, requests one to
            ' four store counts 1, 2, 3 and 4; the fifth sees 4 > 3 and is rejected.
            ' RemoveUserInfoByID then deletes the count, so that ID starts again from 1.
            If ID_LoginCount_dict.ContainsKey(intConnectionID) Then
                If ID_LoginCount_dict.Item(intConnectionID) > intMaxLoginNum Then

                    sendReply(strcstExceedLoginLimit, clientSocket)

                    If ID_Username_dict.ContainsKey(intConnectionID) Then
                        strAlarmUserName = ID_Username_dict.Item(intConnectionID)
                    End If

                    logAlarmMessageAndAddToStatusBox("The mobile alarm user: " & strAlarmUserName & " login attempts exceeded limit and was rejected.")

                    RemoveUserInfoByID(intConnectionID)

                    Exit Sub
                Else
                    ID_LoginCount_dict.Item(intConnectionID) += 1
                End If
            Else
                ID_LoginCount_dict.Item(intConnectionID) = 1
            End If

            Dim strLoginParts() As String
            ' Exactly one "&" is required: "a&b&c" splits into three parts and is rejected, so a
            ' password that contains "&" can never log in.
            strLoginParts = Split(dsData.UserData, "&")
            If strLoginParts.Length <> 2 Then
                sendReply(strcstInvalidData, clientSocket)
                logAlarmMessageAndAddToStatusBox("* processLoginInfo() Error: Invalid login format.")
                Return
            Else
                strAlarmUserName = strLoginParts(0)
                Dim strAlarmPassword As String = strLoginParts(1)
                If String.IsNullOrEmpty(strAlarmUserName) Then
                    sendReply(strcstInfoEmptyUsernameOrPassword, clientSocket)
                    logAlarmMessageAndAddToStatusBox("The mobile alarm username is empty.")
                    Return
                End If
                If String.IsNullOrEmpty(strAlarmPassword) Then
                    sendReply(strcstInfoEmptyUsernameOrPassword, clientSocket)
                    logAlarmMessageAndAddToStatusBox("The password is empty.")
                    Return
                End If

                Dim str_log As String = ""

                Dim loginVerification As Integer = verifyAlarmLogin(strAlarmUserName, strAlarmPassword, intConnectionID)

                strServerReply = strcstReplyPrefix

                ' On success the verification flag and start time are written; processAlarmInfo
                ' needs the flag to be True, and the timeout checks measure from this start time.
                If loginVerification = intcstLoginSucceeded Then
                    If ID_Verification_dict.ContainsKey(intConnectionID) Then
                        ID_Verification_dict.Remove(intConnectionID)
                    End If
                    ID_Verification_dict.Item(intConnectionID) = True

                    If ID_ConnetionStartTime_dict.ContainsKey(intConnectionID) Then
                        ID_ConnetionStartTime_dict.Remove(intConnectionID)
                    End If
                    ID_ConnetionStartTime_dict.Item(intConnectionID) = Now

                    strServerReply &= "Verified"
                    str_log = "Verified"

                    logAlarmMessageAndAddToStatusBox("The mobile alarm user: " & strAlarmUserName & " logged in.")
                ElseIf loginVerification = intcstLoginFailed Then
                    If ID_Verification_dict.ContainsKey(intConnectionID) Then
                        ID_Verification_dict.Remove(intConnectionID)
                    End If
                    ' A wrong password leaves the entry as False and keeps the login count, so
                    ' repeated failures move toward the login limit.
                    ID_Verification_dict.Item(intConnectionID) = False

                    ' Server replied
                    strServerReply &= strcstIncorrectLoginInfo

                    str_log = strcstIncorrectLoginInfo
                ElseIf loginVerification = intcstNoPermission Then
                    If ID_Verification_dict.ContainsKey(intConnectionID) Then
                        RemoveUserInfoByID(intConnectionID)
                    End If

                    ' Server replied
                    strServerReply &= strcstNoAlarmPermission

                    str_log = strcstNoAlarmPermission
                End If

                strServerReply &= "|" & intConnectionID & "$"
                sendReply(strServerReply, clientSocket)
                logAlarmMessageAndAddToStatusBox(str_log & " -- responded to user: " & strAlarmUserName & " on login request.")
            End If
        Catch ex As Exception
            logAlarmMessageAndAddToStatusBox("processLoginInfo() Exception 2: " & ex.Message)
            logAlarmMessageAndAddToStatusBox("processLoginInfo() Note: connection from the mobile alarm user: " & strAlarmUserName & " with ID: " & intConnectionID & " was disconnected.")
            RemoveUserInfoByID(intConnectionID)
            logAlarmMessageAndAddToStatusBox("The user data has been removed.")
        End Try
    End Sub
    ''' <summary>
    ''' Runs an alarm command from a connection that has already logged in, then answers with the
    ''' result.
    ''' </summary>
    Private Sub processAlarmInfo()
        Dim strAlarmResult As String = "Alarm option not found."
        Dim succeed As Boolean = False
        Dim intConnectionID As Integer = dsData.CnnID
        Dim usrData As String = dsData.UserData.Trim

        Dim clientSocket = dsData.ClientSocket

        Dim strAlarmUser = ""

        If ID_Socket_dict.ContainsKey(intConnectionID) Then
            ID_Socket_dict.Remove(intConnectionID)
        End If
        ID_Socket_dict.Item(intConnectionID) = dsData.ClientSocket

        If ID_Socket_dict.ContainsKey(intConnectionID) = False Then
            sendReply(strcstInfoSessionEnded, clientSocket)
            logAlarmMessageAndAddToStatusBox("An alarm request by the connection with ID: " & intConnectionID & " was rejected for connection exit.")
            Return
        ElseIf ID_Verification_dict.ContainsKey(intConnectionID) Then
            If ID_Verification_dict.Item(intConnectionID) = False Then
                sendReply(strcstInfoUnauthorisedConnection, clientSocket)
                If ID_Username_dict.ContainsKey(intConnectionID) Then
                    strAlarmUser = ID_Username_dict.Item(intConnectionID)
                End If
                logAlarmMessageAndAddToStatusBox("The user: " & strAlarmUser & " with ID: " & intConnectionID & " was rejected for verification failure.")
                Return
            End If
        Else
            sendReply(strcstInfoUnauthorisedConnection, clientSocket)
            logAlarmMessageAndAddToStatusBox("The connection ID: " & intConnectionID & " was not found in ID_Verification_dict.")
            Return
        End If

        Try
            usrData = dsData.UserData.Trim
            ' Matching is exact and case-sensitive after trimming: " Fire Alarm " runs the fire
            ' alarm, but "fire alarm" gives "fire alarm was not found". A match replies
            ' "Reply|Fire Alarm applied|7$" for connection 7.
            If usrData = "Fire Alarm" Then
                StartFireAlarm()
                succeed = True
            ElseIf usrData = "Lockdown Alarm" Then
                StartLockdownAlarm()
                succeed = True
            ElseIf usrData = "Stop Alarm" Then
                StartStopAlarm()
                succeed = True
            ElseIf usrData = "All Clear" Then
                StartClearAlarm()
                succeed = True
            Else
                strAlarmResult = usrData & " was not found"
                succeed = False
            End If

            If succeed Then
                strAlarmResult = usrData & " applied"
            End If

            Dim strReply As String = strcstReplyPrefix & strAlarmResult & "|" & intConnectionID & "$"
            sendReply(strReply, clientSocket)
            If ID_Username_dict.ContainsKey(intConnectionID) Then
                strAlarmUser = ID_Username_dict.Item(intConnectionID)
            End If
            logAlarmMessageAndAddToStatusBox(strAlarmResult & " -- responded to user: " & strAlarmUser & " on alarm request.")
        Catch e As Exception
            logControllerMessageAndAddToStatusBox("processAlarmInfo() Exception: " & e.Message)
            objLog.TraceLog("processAlarmInfo() Exception: " & e.Message, "Alarm Log")
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing unless the ID still has a registered socket. Otherwise it closes that socket
    ''' and removes all data for the ID.
    ''' </summary>
    Public Sub processLogoutRequest(ByVal intCnnID As Integer)
        Try
            If ID_Socket_dict.ContainsKey(intCnnID) Then
                Dim strUserText As String = "The user with connection ID: "
                Dim strAlarmUser = ""
                If ID_Username_dict.ContainsKey(intCnnID) Then
                    strAlarmUser = ID_Username_dict.Item(intCnnID)
                    strUserText = "The user: " & strAlarmUser & " with connection ID: "
                End If

                RemoveUserInfoByID(intCnnID)
                logAlarmMessageAndAddToStatusBox(strUserText & intCnnID & " was logout and the user data was removed.")
            End If
        Catch e As Exception
            logControllerMessageAndAddToStatusBox("processLogoutRequest() Exception: " & e.Message)
            objLog.TraceLog("processLogoutRequest() Exception: " & e.Message, "Alarm Log")
        End Try
    End Sub
    ''' <summary>
    ''' A trimmed username shorter than two characters skips the lookup and returns the failed
    ''' value. A lookup exception returns the no-permission value instead.
    ''' </summary>
    Private Function verifyAlarmLogin(ByVal strUsernm As String, ByVal strPassword As String, ByVal intCnnID As Integer) As Integer
        'Return -1: incorrect login info
        'Return 0: do not have permission
        'Return 1: correct login.
        Dim retVal As Integer = intcstLoginFailed

        strUsername = strUsernm.Trim
        If strUsername.Length >= 2 Then
            strUsername = strUsername.ToLower()
            Try
                Dim user As User
                user = GetUserInfobyUsername(strUsername)
                If user Is Nothing Then
                    retVal = intcstLoginFailed
                ElseIf user.UserType >= 2 Then
                    If strPassword = user.Password Then
                        ' verified the login user info
                        ' login info correct and response to user
                        retVal = intcstLoginSucceeded

                        ' This ID's own username is removed before ClearUserDataByName runs, so
                        ' the search can only find other connections with the same name. Those are
                        ' disconnected, which leaves one live session per username.
                        If ID_Username_dict.ContainsKey(intCnnID) Then
                            ID_Username_dict.Remove(intCnnID)
                        End If

                        ClearUserDataByName(strUsername)

                        ID_Username_dict.Item(intCnnID) = strUsername
                    Else
                        retVal = intcstLoginFailed
                    End If
                Else
                    retVal = intcstNoPermission
                End If
            Catch ex As Exception
                logControllerMessageAndAddToStatusBox("verifyAlarmLogin() Exception: " & ex.Message)
                objLog.TraceLog("verifyAlarmLogin() Exception: " & ex.Message, "Alarm Log")
                Return intcstNoPermission
            End Try
        End If

        Return retVal
    End Function
    ''' <summary>
    ''' Encoding.ASCII turns each non-ASCII character into "?". Write and flush errors, including a
    ''' Nothing socket, are only logged, so callers never see them.
    ''' </summary>
    Private Sub sendReply(ByVal strReply As String, ByVal clientSocket As System.Net.Sockets.TcpClient)
        Try
            Dim stream = clientSocket.GetStream()
            If Not stream.CanWrite Then
                logAlarmMessageAndAddToStatusBox("sendReply() Error: the stream cannot write.")
                Exit Sub
            End If
            Dim byteBuffer = System.Text.Encoding.ASCII.GetBytes(strReply)
            stream.Write(byteBuffer, 0, byteBuffer.Length)
            stream.Flush()
        Catch e As Exception
            logAlarmMessageAndAddToStatusBox("sendReply() Exception: " & e.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Looks up one user by name through the spGetUserByName procedure and reads only the first
    ''' row. Returns Nothing if the connection string is empty, if User_Name is DBNull, or on any
    ''' exception.
    ''' </summary>
    Private Function GetUserInfobyUsername(ByVal strUserName As String) As User
        Dim user As User = Nothing
        Dim strConnection As String = objSystemInfo.DbConnectionString

        If String.IsNullOrEmpty(strConnection) Then
            objLog.ModelessDisplayAndLog("GetUserInfobyUsername() Error: database connection string.", "Alarm Log")
            Return Nothing
        End If

        Dim objConnection As New OleDbConnection(strConnection)
        Dim objCmd As OleDbCommand
        Dim objPara As OleDbParameter
        Dim dtrResultSet As OleDbDataReader

        ' Prepare the parameter
        objPara = New OleDbParameter()
        objPara.ParameterName = "inUsername"
        objPara.OleDbType = OleDbType.Char
        objPara.Size = 50
        objPara.Value = strUserName

        objCmd = New OleDbCommand()
        ' Add the parameter
        objCmd.Parameters.Add(objPara)

        objCmd.Connection = objConnection
        objCmd.CommandText = "EXECUTE spGetUserByName"

        ' ID and Username are never filled from the row, so the returned User keeps 0 and an empty
        ' string; verifyAlarmLogin reads only Password and UserType.
        Dim userID As Integer = 0
        Dim userName As String = ""
        Dim userPassword As String = ""
        Dim userType As Integer = -1

        Try
            objConnection.Open()
            dtrResultSet = objCmd.ExecuteReader
            ' If no row comes back, a User is still returned with an empty password and UserType
            ' -1, which verifyAlarmLogin treats as below the permission level of 2.
            If dtrResultSet.HasRows And dtrResultSet.FieldCount > 0 Then
                dtrResultSet.Read()
                If IsDBNull(dtrResultSet.Item("User_Name")) Then
                    objLog.ModelessDisplayAndLog("GetUserInfobyUsername() Error: username is invalid." & vbNewLine & _
                                                    "Plase ask your administrator to check iBell database.", "Alarm Log")
                    Return Nothing
                End If
                If Not IsDBNull(dtrResultSet.Item("Pass_word")) Then
                    userPassword = dtrResultSet.Item("Pass_word")
                End If
                If Not IsDBNull(dtrResultSet.Item("User_Type")) Then
                    userType = CType(dtrResultSet.Item("User_Type"), Integer)
                End If

                dtrResultSet.Close()
            End If

            objConnection.Close()
            user = New User()
            user.ID = userID
            user.Username = userName
            user.Password = userPassword
            user.UserType = userType
        Catch e As Exception
            logAlarmMessageAndAddToStatusBox("* GetUserInfobyUsername() Exception: " & e.Message)

            Return Nothing
        Finally
            objConnection.Close()
        End Try

        Return user
    End Function
    ''' <summary>
    ''' As the Default property, indexing the form with a connection ID, e.g. form(7), reports
    ''' whether that ID has a registered socket.
    ''' </summary>
    Default Public ReadOnly Property isConnectionValid(ByVal intCnnID As Integer) As Boolean
        Get
            If ID_Socket_dict.ContainsKey(intCnnID) Then
                Return True
            End If

            Return False
        End Get
    End Property
    ''' <summary>
    ''' False both when the ID has no verification entry and when its last login failed.
    ''' </summary>
    Public ReadOnly Property isConnectionAuthorised(ByVal intCnnID As Integer) As Boolean
        Get
            If ID_Verification_dict.ContainsKey(intCnnID) Then
                Return ID_Verification_dict.Item(intCnnID)
            End If

            Return False
        End Get
    End Property
    ''' <summary>
    ''' An ID with no recorded start time (never successfully logged in) counts as timed out. An
    ''' expired ID also has all its data removed. If an exception occurs, the function exits with
    ''' the default value False.
    ''' </summary>
    Private Function isConnectionTimeout(ByVal intCnnID As Integer) As Boolean
        Dim bolTimeOut As Boolean = False
        Dim intTimeLapsedInSeconds As Long = 0
        Try
            If ID_ConnetionStartTime_dict.ContainsKey(intCnnID) = False Then
                Return True
            End If

            Dim dtspnTimeLapsed As TimeSpan = Now.Subtract(ID_ConnetionStartTime_dict.Item(intCnnID))
            Const SECONDSPERDAY As Long = 86400
            Const SECONDSPERHOUR As Long = 36005
            Const SECONDSPERMINUTE As Long = 60
            ' Elapsed time is rebuilt from the span's components. For example, 0 days, 0 hours, 2
            ' minutes and 5 seconds gives 2*60 + 5 = 125 seconds, which is then compared with
            ' cstintTimeoutLimit.
            intTimeLapsedInSeconds = (dtspnTimeLapsed.Days * SECONDSPERDAY) + (dtspnTimeLapsed.Hours * SECONDSPERHOUR) + (dtspnTimeLapsed.Minutes * SECONDSPERMINUTE) + dtspnTimeLapsed.Seconds
            If intTimeLapsedInSeconds > cstintTimeoutLimit Then
                bolTimeOut = True
                RemoveUserInfoByID(intCnnID)
            End If
        Catch e As Exception
            logAlarmMessageAndAddToStatusBox("* Property isConnectionTimeout() Exception: " & e.Message)
            Exit Function
        End Try

        Return bolTimeOut
    End Function
    ''' <summary>
    ''' Only connections with a recorded start time (successful logins) are checked here.
    ''' Connections that never logged in are not touched.
    ''' </summary>
    Private Sub CheckAlarmUserConnectionTimeout()
        ' Clean up the invalid ID_ConnetionStartTime_dict data
        If ID_ConnetionStartTime_dict.Count < 1 Then
            Return
        End If

        Dim dtspnTimeLapsed As TimeSpan
        Const SECONDSPERDAY As Long = 86400
        Const SECONDSPERHOUR As Long = 36005
        Const SECONDSPERMINUTE As Long = 60
        Dim intTimeLapsedInSeconds As Long

        Dim intCnnID As Integer
        Dim conStartTime As DateTime
        Dim lstCnnIDRemove As New List(Of Integer)

        Try
            For Each item In ID_ConnetionStartTime_dict
                intCnnID = item.Key
                conStartTime = item.Value
                dtspnTimeLapsed = Now.Subtract(conStartTime)

                intTimeLapsedInSeconds = (dtspnTimeLapsed.Days * SECONDSPERDAY) + (dtspnTimeLapsed.Hours * SECONDSPERHOUR) + (dtspnTimeLapsed.Minutes * SECONDSPERMINUTE) + dtspnTimeLapsed.Seconds
                If intTimeLapsedInSeconds > cstintTimeoutLimit Then
                    lstCnnIDRemove.Add(intCnnID)
                End If
            Next

            ' Expired IDs are collected first and removed after the loop, because removing entries
            ' from a Dictionary while enumerating it with For Each throws an
            ' InvalidOperationException.
            If lstCnnIDRemove.Count > 0 Then
                For Each item In lstCnnIDRemove
                    RemoveUserInfoByID(item)
                Next
            End If
        Catch ex As Exception
            logAlarmMessageAndAddToStatusBox("CheckAlarmUserConnectionTimeout() Exception: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The socket is closed before its entry is dropped. An ID that is not present in a dictionary
    ''' is skipped, so calling this twice for the same ID is harmless.
    ''' </summary>
    Public Sub RemoveUserInfoByID(ByVal intCnnID As Integer)
        Try
            If ID_Socket_dict.ContainsKey(intCnnID) Then
                ID_Socket_dict.Item((intCnnID)).Close()
            End If
            If ID_Socket_dict.ContainsKey(intCnnID) Then
                ID_Socket_dict.Remove(intCnnID)
            End If
            If ID_Username_dict.ContainsKey(intCnnID) Then
                ID_Username_dict.Remove(intCnnID)
            End If
            If ID_LoginCount_dict.ContainsKey(intCnnID) Then
                ID_LoginCount_dict.Remove(intCnnID)
            End If
            If ID_Verification_dict.ContainsKey(intCnnID) Then
                ID_Verification_dict.Remove(intCnnID)
            End If
            If ID_ConnetionStartTime_dict.ContainsKey(intCnnID) Then
                ID_ConnetionStartTime_dict.Remove(intCnnID)
            End If
        Catch e As Exception
            logAlarmMessageAndAddToStatusBox("RemoveUserInfoByID() Exception: " & e.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Closes every registered socket and then empties all five per-connection dictionaries at
    ''' once.
    ''' </summary>
    Public Sub CloseClientSocketsAndClearAllDictionaries()
        For Each item In ID_Socket_dict
            item.Value.Close()
        Next
        ID_Socket_dict.Clear()
        ID_Username_dict.Clear()
        ID_LoginCount_dict.Clear()
        ID_Verification_dict.Clear()
        ID_ConnetionStartTime_dict.Clear()
    End Sub
    ''' <summary>
    ''' The comparison ignores case because both sides are lower-cased. Only the first matching
    ''' connection is removed, and the removal happens after leaving the loop, so the dictionary is
    ''' not changed while it is being enumerated.
    ''' </summary>
    Public Sub ClearUserDataByName(ByVal strUserNm As String)
        Dim intID As Integer
        Dim UsrNmFound As Boolean = False
        Try
            strUserNm = strUserNm.ToLower()
            If ID_Username_dict.Count > 0 Then
                For Each p In ID_Username_dict
                    If p.Value.ToLower = strUserNm Then
                        UsrNmFound = True
                        intID = p.Key
                        Exit For
                    End If
                Next
                If UsrNmFound Then
                    RemoveUserInfoByID(intID)
                End If
            End If
        Catch e As Exception
            logAlarmMessageAndAddToStatusBox("ClearUserDataByName() Exception: " & e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Any change to the label's back colour replaces its text with this fixed string, discarding
    ''' whatever text was set before.
    ''' </summary>
    Private Sub lblAlarmWarning_BackColorChanged(sender As Object, e As EventArgs) Handles lblAlarmWarning.BackColorChanged
        lblAlarmWarning.Text = "test alarm"
    End Sub

    ''' <summary>
    ''' Delegate signatures paired by name with form methods. Thirteen take a single String; the
    ''' five without arguments match StartFireAlarm, StartLockdownAlarm, StartStopAlarm and
    ''' StartClearAlarm, which processAlarmInfo calls, plus moveupLinesInStatusBox.
    ''' </summary>
    Protected Delegate Sub PauseBellTimetableAndDrillScheduleAutomaticallyCallback(ByVal text As String)
    Protected Delegate Sub PauseBellTimetableAutomaticallyCallback(ByVal text As String)
    Protected Delegate Sub PauseOrResumeBellTimetableByDrillCallback(ByVal text As String)
    Protected Delegate Sub ResumeBellTimetableAndDrillScheduleAutomaticallyCallback(ByVal text As String)
    Protected Delegate Sub ResumeBellTimetableAutomaticallyCallback(ByVal text As String)
    Protected Delegate Sub RunAllClearByMobileOrDrillCallback(ByVal text As String)
    Protected Delegate Sub RunFireAlarmByMoblieOrDrillCallback(ByVal text As String)
    Protected Delegate Sub RunLockdownAlarmByMoblieOrDrillCallback(ByVal text As String)
    Protected Delegate Sub StartClearAlarmCallback()
    Protected Delegate Sub StartFireAlarmCallback()
    Protected Delegate Sub StartLockdownAlarmCallback()
    Protected Delegate Sub StartStopAlarmCallback()
    Protected Delegate Sub StopAlarmByMobileUserCallback(ByVal text As String)
    Protected Delegate Sub addTextToStatusBoxCallback(ByVal text As String)
    Protected Delegate Sub invokeTraceLogCallback(ByVal text As String)
    Protected Delegate Sub logAlarmMessageAndAddToStatusBoxCallback(ByVal text As String)
    Protected Delegate Sub logControllerMessageAndAddToStatusBoxCallback(ByVal text As String)
    Protected Delegate Sub moveupLinesInStatusBoxCallback()

End Class
