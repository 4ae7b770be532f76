Public Class SettingsTests

    ' A piece of the day's bell string without its duration: the bells before it are kept.
    <Fact>
    Public Sub ABadPieceOfTheBellStringKeepsTheBellsBeforeIt()
        Dim objLog As New clsMessageLog(Controller.NewRoot())
        Dim objBells As New DayBellSettings(1, "1@08:00:00^5|2@09:00:00|", False)
        Assert.Equal(1, objBells.NumOfBells)
        Assert.Equal(5, objBells.NextBell.BellDuration)
        Assert.Null(objBells.NextBell)
    End Sub

    ' Alarm patterns without a loop count or with a bad pair keep their defaults.
    <Fact>
    Public Sub BadAlarmPatternsKeepTheirDefaults()
        Dim objLog As New clsMessageLog(Controller.NewRoot())
        Dim objAudio As New AlarmAudioSettings("Fire", "Fire-Alarm.wav")
        Assert.Equal("Fire-Alarm.wav", objAudio.AudioFileName)
        Assert.Equal(-1, objAudio.LoopNum)
        Dim objBell As New AlarmBellSettings("Fire", "3+1|x|#2")
        Assert.Equal(0, objBell.RingPausePairNum)
        Assert.Null(objBell.NextBellItem)
    End Sub

    ' The drill data's list: the node inserted last is the current one, and Clear empties it.
    <Fact>
    Public Sub TheLinkedListFollowsItsLastInsertAndItsClear()
        Dim objList As New clsLinkedList()
        objList.InsertNode("a")
        objList.InsertNode("b")
        Assert.Equal(-1L, objList.GetNext())
        objList.RemoveCurrentNode()
        Assert.Equal("a", objList.GetCurrent())
        objList.Clear()
        Assert.Equal(0, objList.Count())
    End Sub

End Class
