Imports iBell_Plus_Lib
''' <summary>
''' Shows a login dialog that checks a typed username and password against a user record fetched
''' from a database through an OleDb stored-procedure call. The Login button, or Enter in either
''' text box, runs VerifyUser, which looks up the record through GetUserInfobyUsername and compares
''' passwords. The dialog reports its outcome through DialogResult: OK on success, No when attempts
''' run out after a failed check, Abort when the connection string is empty or when admin-only mode
''' turns away a non-administrator, and Cancel from the Cancel button. Failed attempts are counted
''' separately for the "administrator" name and for other names. After the dialog closes, the caller
''' can read the lower-cased login name from Username.
''' </summary>
Public Class fclsLoginControllerPlus
    Private objLog As clsMessageLog
    Private objSystemInfo As clsSystemInfo
    Private Const gcstrUserAccountTblName As String = "UserAccount" 'The login info database table name
    Private Const gcspGetUser As String = "spGetUser" 'Stored Procedure to get existing user info based upon user name and password
    Private Const gcEXECUTE_ As String = "EXECUTE "
    Private Const gcintMiniUsernameSize As Integer = 2 'minimum character length of username
    Private Const gcintMaxAdminLoginAttempts As Integer = 3 'Max allowed login attempts for administrator
    Private Const gcintMaxLoginAttempts As Integer = 5 'max allowed login attempts for non-administrator

    Private ltUserList As List(Of User)
    Private strLoginName As String = ""
    ''' <summary>
    ''' blnIsAdminLogin starts from the constructor argument, but VerifyUser overwrites it on every
    ''' attempt based on the typed name. blnAllowAdminOnly makes VerifyUser turn away any other name
    ''' before the database is queried.
    ''' </summary>
    Private blnIsAdminLogin, blnAllowAdminOnly As Boolean

    Public Sub New(Optional ByVal blnIsController As Boolean = False, Optional ByVal blnAdminOnly As Boolean = False)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        objSystemInfo = New clsSystemInfo
        blnIsAdminLogin = blnIsController
        blnAllowAdminOnly = blnAdminOnly
        objLog = New clsMessageLog
    End Sub

    Private Sub fclsLogin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtboxPassword.PasswordChar = Chr(149)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the connection string is empty, no row comes back, User_Name is null,
    ''' or an exception is logged. Password and UserType keep their defaults when their columns are
    ''' null.
    ''' </summary>
    Private Function GetUserInfobyUsername(ByVal strUserName As String) As User
        GetUserInfobyUsername = Nothing
        Dim cnUserAccount As OleDb.OleDbConnection
        Dim cmdGetUserByName As OleDb.OleDbCommand
        Dim prmParameter As OleDb.OleDbParameter
        Dim rdrUser As OleDb.OleDbDataReader

        Dim strConnection As String = objSystemInfo.DbConnectionString

        ' The form is closed with Abort here, and the caller still receives Nothing.
        If (String.IsNullOrEmpty(strConnection)) Then
            objLog.ModelessDisplayAndLog("GetUserInfobyUsername() Error: Database connection string is null.", "Controller Plus Log")
            Me.DialogResult = DialogResult.Abort
            Me.Close()
            Exit Function
        End If

        cnUserAccount = New OleDb.OleDbConnection(strConnection)
        cmdGetUserByName = New OleDb.OleDbCommand()

        prmParameter = New OleDb.OleDbParameter()
        prmParameter.ParameterName = "inUsername"
        prmParameter.OleDbType = OleDb.OleDbType.Char
        prmParameter.Size = 50
        prmParameter.Value = strUserName
        cmdGetUserByName.Parameters.Add(prmParameter)

        cmdGetUserByName.Connection = cnUserAccount
        ' The username travels as a single parameter of type Char with size 50, not inside the
        ' command text.
        cmdGetUserByName.CommandText = gcEXECUTE_ & "spGetUserByName"

        Try
            cnUserAccount.Open()

            rdrUser = cmdGetUserByName.ExecuteReader()

            ' Only the first returned row is read, so if several rows come back, the first one
            ' wins.
            If (rdrUser.HasRows = True And rdrUser.FieldCount > 0) Then
                rdrUser.Read()
                GetUserInfobyUsername = New User
                If (IsDBNull(rdrUser.Item("User_Name")) = True) Then
                    MsgBox("GetUserInfobyUsername() Error: username is invalid." & vbCrLf & "Plase ask your administrator to check iBell database.")
                    Return Nothing
                Else
                    GetUserInfobyUsername.Username = CStr(rdrUser.Item("User_Name"))
                End If
                If (IsDBNull(rdrUser.Item("Pass_word")) = False) Then
                    GetUserInfobyUsername.Password = CStr(rdrUser.Item("Pass_word"))
                End If
                If (IsDBNull(rdrUser.Item("User_Type")) = False) Then
                    GetUserInfobyUsername.UserType = CInt(rdrUser.Item("User_Type"))
                End If
                rdrUser.Close()
            End If

            ' Closing here and again in Finally also releases the connection when the reader or a
            ' field conversion throws.
            cnUserAccount.Close()
        Catch ex As Exception
            objLog.ModelessDisplayAndLog("GetUserInfobyUsername() Exception: " & ex.Message, "Controller Plus Log")
        Finally
            cnUserAccount.Close()
        End Try
    End Function

    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogin.Click

        VerifyUser()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub txtboxUsername_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtboxUsername.TextChanged
        ' Keeps Login disabled while the username is empty or only whitespace.
        If String.IsNullOrEmpty(txtboxUsername.Text.Trim) Then
            btnLogin.Enabled = False
        Else
            btnLogin.Enabled = True
        End If
    End Sub

    Private Sub txtboxUsername_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtboxUsername.KeyPress
        ' Key code 13 is Enter, so pressing Enter submits the form the same way a Login click
        ' does.
        If (String.IsNullOrEmpty(txtboxUsername.Text.Trim) = False) And (Asc(e.KeyChar) = 13) Then
            VerifyUser()
        End If
    End Sub

    Private Sub txtboxPassword_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtboxPassword.KeyPress
        ' Enter in the password box submits only when the username box holds non-blank text.
        If (String.IsNullOrEmpty(txtboxUsername.Text.Trim) = False) And (Asc(e.KeyChar) = 13) Then
            VerifyUser()
        End If
    End Sub

    Private Sub VerifyUser()
        ' Static locals keep their counts across calls for this form instance. Each counter goes
        ' up before the password is checked, so every attempt counts, including one that later
        ' succeeds.
        Static intControllerFailedLoginAttempts As Integer = 0 'Controller failed login Attempts Count
        Static intUserFailedLoginAttempts As Integer = 0 'User failed login attempts count
        'if login user is controller, and the whehter controller only operation is required.
        If String.IsNullOrEmpty(txtboxUsername.Text) Then
            MsgBox("Empty username is invalid.")
            btnLogin.Enabled = False
            Exit Sub
        End If

        strLoginName = txtboxUsername.Text.Trim
        ' Lower-casing lets "Administrator" match the administrator branch, and the same
        ' lower-cased name is sent to the database.
        strLoginName = strLoginName.ToLower

        If strLoginName = "administrator" Then
            blnIsAdminLogin = True
            intControllerFailedLoginAttempts = intControllerFailedLoginAttempts + 1
        Else
            blnIsAdminLogin = False
            intUserFailedLoginAttempts = intUserFailedLoginAttempts + 1
            'login using username other than administrator.
            'if required is for administrator use only
            If blnAllowAdminOnly Then
                'check user attempt
                If intUserFailedLoginAttempts >= gcintMaxLoginAttempts Then
                    'This invalid user already attempted 5 times, return failure
                    Me.DialogResult = DialogResult.Abort
                    Me.Close()
                    Exit Sub
                Else
                    MsgBox("This operation needs administrator to sign up.")
                    Exit Sub
                End If

            End If
        End If

        Dim strPassword As String = txtboxPassword.Text.Trim

        Dim blnValidUser As Boolean = False


        Try
            Dim objUser As User
            objUser = GetUserInfobyUsername(strLoginName)

            If Not (objUser Is Nothing) Then
                ' The stored password is compared with the trimmed text from the password box, and
                ' the comparison is case-sensitive.
                If (strPassword = objUser.Password) Then
                    blnValidUser = True
                End If
            End If

            If blnValidUser Then
                Me.DialogResult = DialogResult.OK
                Me.Close()
            Else
                ' Trace for the administrator: failed attempts one and two only show a message. On
                ' the third, the counter reaches 3, which is not below gcintMaxAdminLoginAttempts,
                ' so the dialog closes with No.
                If (blnIsAdminLogin) Then
                    If (intControllerFailedLoginAttempts < gcintMaxAdminLoginAttempts) Then
                        MsgBox("Invalid username or password.")
                    Else
                        MsgBox("Invalid username or password. " & vbCrLf & "Login attempts failed.")
                        Me.DialogResult = DialogResult.No
                        Me.Close()
                    End If
                ElseIf (intUserFailedLoginAttempts < gcintMaxLoginAttempts) Then
                    MsgBox("Invalid username or password.")
                Else

                    MsgBox("Invalid username or password. " & vbCrLf & "Login attempts failed.")
                    Me.DialogResult = DialogResult.No
                    Me.Close()
                End If

            End If
        Catch ex As Exception
            ' An exception is only logged; the dialog stays open so the user can try again.
            objLog.ModelessDisplayAndLog("* VerifyUser() Error: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    Public ReadOnly Property Username() As String
        Get
            ' Holds the trimmed, lower-cased name from the most recent attempt, or an empty string
            ' if Login was never attempted.
            Return strLoginName
        End Get
    End Property
End Class
