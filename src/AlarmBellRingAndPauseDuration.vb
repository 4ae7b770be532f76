''' <summary>
''' Stores a ring length and a pause length in seconds and reports each in milliseconds; the
''' parameterless constructor leaves both at zero.
''' </summary>
Public Class AlarmBellRingAndPauseDuration
    Private lngRingSec As Long = 0 '(in second)
    Private lngPauseSec As Long = 0 '(in second)

    Public Sub New()
    End Sub

    Public Sub New(ByVal lngRing As Long, ByVal lngPause As Long)
        lngRingSec = lngRing
        lngPauseSec = lngPause
    End Sub

    '(Return Milli-second)
    Public ReadOnly Property RingDurationMilliSec() As Long
        Get
            ' Multiplies seconds by 1000, so a 5-second ring gives 5000; no range check is made,
            ' so negative input gives a negative duration.
            Return lngRingSec * 1000
        End Get
    End Property

    '(Return Milli-second)
    Public ReadOnly Property PauseDurationMilliSec() As Long
        Get
            Return lngPauseSec * 1000
        End Get
    End Property
End Class
