Namespace Global.iBell_Plus_Lib

    ''' <summary>
    ''' A row of UserAccount: User_Name, Pass_word and User_Type. The mobile alarm server accepts a
    ''' User_Type of 2 or more.
    ''' </summary>
    Public Class User
        Public Property ID As Integer
        Public Property Username As String
        Public Property Password As String
        Public Property UserType As Integer
    End Class

    ''' <summary>
    ''' SystemInfo.Alarm_Device_Type: 1 Electric Bell, 2 Audio Speaker, 3 Bell &amp; Speaker.
    ''' </summary>
    Public Enum eAlarmDeviceType
        BellType = 1
        AudioType = 2
        AudioAndBellType = 3
    End Enum

    ''' <summary>
    ''' SystemInfo.Bell_Device_Type: 2 is the Audio Speaker.
    ''' </summary>
    Public Enum eBellDeviceType
        AudioBellType = 2
    End Enum

End Namespace
