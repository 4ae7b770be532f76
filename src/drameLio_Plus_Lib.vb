Namespace drameLio_Plus_Lib

    ''' <summary>
    ''' The SystemInfo row that clsSystemInfo.RetrieveSystemData reads.
    ''' </summary>
    Public Class SystemData
        ''' <summary>
        ''' Until they are assigned, the Integer properties start at 0 and the Boolean properties
        ''' start at False.
        ''' </summary>
        Public Property BellDeviceType As Integer
        Public Property AlarmDeviceType As Integer
        ''' <summary>
        ''' RelayPort starts as an empty string rather than Nothing, so string members can be called
        ''' on it before it is assigned.
        ''' </summary>
        Public Property RelayPort As String = ""
        Public Property VerifyingUser As Boolean
        Public Property SetMobileAlarm As Boolean
        Public Property DefaultTermYear As Integer
        Public Property DefaultTermNo As Integer
    End Class

End Namespace
