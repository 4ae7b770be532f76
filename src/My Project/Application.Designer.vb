Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.fenlaLio.fenlaLio
        End Sub
    End Class
End Namespace
