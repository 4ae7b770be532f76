''' <summary>
''' Pairs a bell start time with a duration in whole seconds, both readable and writable after
''' construction.
''' </summary>
Public Class BellStartAndDuration
    ''' <summary>
    ''' Assigning Nothing to a DateTime gives DateTime.MinValue, so an unset start reads as midnight
    ''' on 1 January of year 1.
    ''' </summary>
    Private dtStart As DateTime = Nothing
    Private intSecond As Integer = 0

    Public Sub New()
    End Sub
    Public Sub New(ByVal Start As DateTime, ByVal Sec As Integer)
        dtStart = Start
        intSecond = Sec
    End Sub
    Public Property StartTime() As DateTime
        Get
            Return dtStart
        End Get
        Set(ByVal value As DateTime)
            dtStart = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored seconds unchanged, with no conversion to milliseconds.
    ''' </summary>
    Public Property BellDuration() As Integer
        Get
            Return intSecond
        End Get
        Set(ByVal value As Integer)
            intSecond = value
        End Set
    End Property
End Class
