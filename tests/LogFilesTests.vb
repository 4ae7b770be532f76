<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class LogFilesTests

    <Fact>
    Public Sub TracesLandInTheirDatedFilesAndOldLogsArePurged()
        ' Logging needs only a folder, so no database is made.
        Dim strRoot As String = Controller.NewRoot()
        Dim objLog As New clsMessageLog(strRoot)
        objLog.ManageSystemLogfiles(Today)
        objLog.TraceLog("controller trace", "Controller Plus Log")
        objLog.TraceLog("alarm trace", "Alarm Log")

        ' Month and year are unpadded, so the third month's file ends in "-3-", then the year and
        ' ".txt".
        Dim strPostfix As String = "-" & Today.Month & "-" & Today.Year & ".txt"
        Dim strControllerFile As String = Path.Combine(strRoot, "Log Files", "Controller Plus Log", "ControllerPlusLog" & strPostfix)
        Dim strAlarmFile As String = Path.Combine(strRoot, "Log Files", "Alarm Log", "AlarmLog" & strPostfix)
        Assert.StartsWith("controller trace - ", File.ReadAllText(strControllerFile))
        Assert.StartsWith("alarm trace - ", File.ReadAllText(strAlarmFile))
        ' Each trace goes only to the file its second argument names.
        Assert.DoesNotContain("alarm trace", File.ReadAllText(strControllerFile))

        ' A file named in the same pattern, but for an old month.
        Dim strOld As String = Path.Combine(strRoot, "Log Files", "Alarm Log", "AlarmLog-1-2000.txt")
        File.WriteAllText(strOld, "old")
        ' Mono takes a file's creation time as the oldest of its times.
        File.SetLastWriteTime(strOld, Today.AddMonths(-14))
        File.SetLastAccessTime(strOld, Today.AddMonths(-14))
        ' At two months old the current alarm log is kept, while the second call purges the
        ' fourteen-month-old file.
        File.SetLastWriteTime(strAlarmFile, Today.AddMonths(-2))
        File.SetLastAccessTime(strAlarmFile, Today.AddMonths(-2))
        objLog.ManageSystemLogfiles(Today)
        Assert.False(File.Exists(strOld))
        Assert.True(File.Exists(strAlarmFile))
    End Sub

End Class
