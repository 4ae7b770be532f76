''' <summary>
''' Checks the login dialog's verdicts. A valid user passes, while a wrong password, an empty name
''' or a non-administrator on an administrator-only login each cancel with one message.
''' </summary>
Public Class LoginTests

    ''' <summary>
    ''' Reset empties Messages, so each check sees only this attempt's boxes.
    ''' </summary>
    Private Shared Function LogIn(ByVal blnAdminOnly As Boolean, ByVal strUser As String, ByVal strPassword As String) As DialogResult
        Ui.Reset()
        Logins.Enqueue({strUser, strPassword})
        Using objLogin As New fclsLoginControllerPlus(True, blnAdminOnly)
            Return objLogin.ShowDialog()
        End Using
    End Function

    <Fact>
    Public Sub LoginChecksTheUserAccount()
        Dim objSystemInfo As New clsSystemInfo(Controller.NewRootWithDatabase())
        Assert.True(objSystemInfo.CheckDatabase())

        ' The capitalised name still matches, so user names are not case-sensitive here.
        Assert.Equal(DialogResult.OK, LogIn(False, "Teacher", "teacher"))
        Assert.Empty(Messages)

        Assert.Equal(DialogResult.Cancel, LogIn(False, "teacher", "wrong"))
        Assert.Equal({"Invalid username or password."}, Messages)

        Assert.Equal(DialogResult.Cancel, LogIn(False, "", "teacher"))
        Assert.Equal({"Empty username is invalid."}, Messages)

        Assert.Equal(DialogResult.Cancel, LogIn(True, "teacher", "teacher"))
        Assert.Equal({"This operation needs administrator to sign up."}, Messages)

        Assert.Equal(DialogResult.OK, LogIn(True, "administrator", "admin"))
    End Sub

End Class
