

''' <summary>
''' Parses a day's drill setting string into an ordered list of alarm and clear events, then steps
''' through them one at a time. The parameterized constructor runs the parser once, which fills
''' ltDrills and intDrillNum. Every reader then works off intIndex, which starts at -1. NextDrill
''' advances that index and sets AllDone when it runs past the end. CurrentDrill, CurrentIsAlarm and
''' CurrentItem read the entry at the index without moving it, so they need NextDrill to have
''' returned an item first. DrillTypeNameTime carries each event, and AlarmDrillInfo hands out the
''' same type from its own cursor.
''' </summary>
Public Class DayDrillSettings
    ''Member variables
    Private blnIsBellMode As Boolean
    Private strDrillString As String
    Private ltDrills As List(Of DrillTypeNameTime)
    ''' <summary>
    ''' Counts events, not setting entries: each parsed entry adds two, so after a successful parse
    ''' this is even.
    ''' </summary>
    Private intDrillNum As Integer '' Total number of Drills included in this DayDrill
    ''' <summary>
    ''' -1 means before the first drill; NextDrill pre-increments, so its first read returns element
    ''' 0.
    ''' </summary>
    Private intIndex As Integer
    Private blnAllDone As Boolean
    Private objLog As clsMessageLog

    '' 'DrillString' contains one or more Drill Name(s) and Time(s) pair(s).
    Sub New()
        blnIsBellMode = True
        strDrillString = ""
        ltDrills = New List(Of DrillTypeNameTime)
        intDrillNum = 0
        intIndex = -1
        blnAllDone = False
    End Sub
    Sub New(blnMode As Boolean, DrillString As String)
        blnIsBellMode = blnMode
        strDrillString = DrillString
        intDrillNum = 0
        ltDrills = New List(Of DrillTypeNameTime)
        ' Parse errors are caught inside, so a malformed string gives an object with DrillNum 0
        ' instead of a failing constructor.
        ExtractNameTimePairsFromDayDrillSettings(strDrillString)
        intIndex = -1
        blnAllDone = False
    End Sub

#Region "Properties"
    Public Property IsBellMode As Integer
        Get
            Return blnIsBellMode
        End Get
        Set(value As Integer)
            blnIsBellMode = value
        End Set
    End Property

    Public ReadOnly Property DrillNum As Integer
        Get
            Return intDrillNum
        End Get
    End Property

    ''' <summary>
    ''' Resets only the position; AllDone keeps whatever NextDrill last set.
    ''' </summary>
    Public Sub ResetIndex()
        intIndex = -1
    End Sub

    Public ReadOnly Property CurrentIndex As Integer
        Get
            Return intIndex
        End Get
    End Property

    Public Property AllDone As Boolean
        Get
            Return blnAllDone
        End Get
        Set(value As Boolean)
            blnAllDone = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this property moves the cursor. With two drills, successive reads return items 0 and
    ''' 1, then Nothing with AllDone set, and a fourth read starts over at item 0 because the index
    ''' went back to -1.
    ''' </summary>
    Public ReadOnly Property NextDrill As DrillTypeNameTime
        Get
            intIndex += 1
            If intIndex <= (intDrillNum - 1) Then
                Return ltDrills(intIndex)
            Else
                intIndex = -1
                blnAllDone = True
                Return Nothing ' Reached the end ot drill list.
            End If
        End Get
    End Property

    Public ReadOnly Property CurrentDrill() As DrillTypeNameTime
        Get
            ' Only the upper bound is tested, so this needs intIndex of 0 or more, which holds
            ' only after NextDrill has returned an item.
            If intIndex <= (intDrillNum - 1) Then
                Return ltDrills(intIndex)
            Else
                Return Nothing ' Reached the end ot drill list.
            End If
        End Get
    End Property

    Public ReadOnly Property CurrentIsAlarm() As Boolean
        Get
            ' Same precondition as CurrentDrill, with no bound test at all.
            Return ltDrills(intIndex).IsAlarm
        End Get
    End Property

    Public ReadOnly Property CurrentItem() As DrillTypeNameTime
        Get
            Return ltDrills(intIndex)
        End Get
    End Property

    Public ReadOnly Property GetDrillList() As List(Of DrillTypeNameTime)
        Get
            ' Returns the live list, so items the caller adds or removes show up in later reads by
            ' index.
            Return ltDrills
        End Get
    End Property
#End Region

    Private Function ExtractNameTimePairsFromDayDrillSettings(strDayDrillString As String) As Integer
        Try
            intDrillNum = 0
            If String.IsNullOrEmpty(strDayDrillString) Then Return intDrillNum
            ' The loop skips the first field and the trailing empty one; for
            ' "X|F^A@08:00~C@08:05|" the fields are "X", "F^A@08:00~C@08:05" and "", so only index
            ' 1 is parsed.
            Dim infofield As String() = Split(strDayDrillString, "|") '' Get every drills. Array has one more empty string on the end
            For ii = 1 To infofield.Length - 2
                ' Only the text after the first '^' is used; '~' splits the alarm half from the
                ' clear half, each written as name@time, giving A at 08:00 with IsAlarm True, then
                ' C at 08:05 with IsAlarm False.
                Dim sections As String() = Split(Split(infofield(ii), "^")(1), "~") '' Split the Alarm and Clear datas
                Dim startdata As String() = Split(sections(0), "@") '' Get the Alarm datas
                ' CDate parses by the current culture; a bad time or a missing '^', '~' or '@'
                ' throws and ends the loop in the Catch.
                ltDrills.Add(New DrillTypeNameTime(startdata(0), CDate(startdata(1)), True))
                Dim cleardata As String() = Split(sections(1), "@") '' Get the Clear datas
                ltDrills.Add(New DrillTypeNameTime(cleardata(0), CDate(cleardata(1)), False))
            Next
            ' Set only after every entry parses, so on an exception DrillNum stays 0 and NextDrill
            ' yields nothing even if ltDrills already holds some events.
            intDrillNum = ltDrills.Count
        Catch ex As Exception
            If objLog IsNot Nothing Then objLog.TraceLog("DayDrillSettings::ExtractDrillPairs() Exception: " & ex.Message, "Controller Plus Log")
        End Try
        Return intDrillNum
    End Function
End Class

''' <summary>
''' Holds one named event, flagged as an alarm start or its clear; its values cannot change after
''' construction.
''' </summary>
Public Class DrillTypeNameTime
    '' Member variables
    Private blnIsAlarm As Boolean
    Private strName As String
    Private dtTime As Date

    '' Constructors
    Sub New()
        blnIsAlarm = True
        strName = ""
        ' Today already has a zero time part, so this is midnight of the current day.
        dtTime = Today.Date
    End Sub
    ''' <summary>
    ''' IsAlarm defaults to False here, while the parameterless constructor uses True.
    ''' </summary>
    Sub New(Name As String, Time As Date, Optional IsAlarm As Boolean = False)
        blnIsAlarm = IsAlarm
        strName = Name
        dtTime = Time
    End Sub

    '' Properties
    Public ReadOnly Property IsAlarm As Boolean
        Get
            Return blnIsAlarm
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return strName
        End Get
    End Property

    Public ReadOnly Property Time As Date
        Get
            Return dtTime
        End Get
    End Property

End Class

'''
''' Class to hold one or more alarm drill(s)
''' where each alarm drill has alarm name along with pairs of start and clear time
'''
Public Class AlarmDrillInfo
    ''Member variables
    Private ltDrillData As clsLinkedList
    Private intDrillNum As Integer
    Private intNameTimePairNum As Integer '' Total number of Name-Time Pairs in this Data set
    ''' <summary>
    ''' -1 means nothing read yet; both reader properties pre-increment it.
    ''' </summary>
    Private intIndex As Integer
    Private objLog As clsMessageLog

    Sub New()
        intDrillNum = 0 '' Total number of Drills included in this data set
        intNameTimePairNum = 0
        intIndex = -1
    End Sub
    Sub New(DrillString As String)
        intDrillNum = 0 '' Total number of Drills included in this data set
        intNameTimePairNum = 0
        ltDrillData = New clsLinkedList
        intDrillNum = ProcessDrillSettings(DrillString)
        intIndex = -1
    End Sub

#Region "Properties"
    Public ReadOnly Property DrillNum As Integer
        Get
            Return intDrillNum
        End Get
    End Property

    Public ReadOnly Property NameTimePairNum As Integer
        Get
            Return intNameTimePairNum
        End Get
    End Property

    ''' <summary>
    ''' Reads from the current node of ltDrillData; past the end it steps back and returns Nothing,
    ''' so the index stays on the last item instead of wrapping. NextDrillNameTimePair behaves the
    ''' same and shares intIndex, so mixing the two still advances one cursor.
    ''' </summary>
    Public ReadOnly Property GetRecentDrillNameTimePair As DrillTypeNameTime
        Get
            Dim objNameTimePair As DrillTypeNameTime

            intIndex += 1
            If intIndex < intNameTimePairNum Then
                objNameTimePair = ltDrillData.GetCurrent()(intIndex)
            Else
                intIndex -= 1
                objNameTimePair = Nothing
            End If
            Return objNameTimePair
        End Get
    End Property

    Public ReadOnly Property NextDrillNameTimePair As DrillTypeNameTime
        Get
            Dim objNameTimePair As DrillTypeNameTime

            intIndex += 1
            If intIndex <= intNameTimePairNum - 1 Then
                objNameTimePair = ltDrillData.GetCurrent()(intIndex)
            Else
                intIndex -= 1
                objNameTimePair = Nothing
            End If
            Return objNameTimePair
        End Get
    End Property
#End Region

    Private Function ProcessDrillSettings(strDrillString As String) As Integer
        Try
            intDrillNum = 0
            intNameTimePairNum = 0
            If String.IsNullOrEmpty(strDrillString) Then
                ' An empty or missing string clears earlier data and leaves both counts at 0.
                If ltDrillData IsNot Nothing Then ltDrillData.Clear()
            Else
                Dim nfields As String() = Split(strDrillString, "|") '' Get every drills. Array has one more empty string on the end
                ' Fields minus the trailing empty one; for "a^x|b^y|" this is 2.
                intDrillNum = nfields.Length - 1
                If intDrillNum > 0 Then
                    ltDrillData = New clsLinkedList

                    ' Runs to intDrillNum inclusive, so it also visits the trailing empty field,
                    ' which the empty subfield(0) test passes over.
                    For ii = 0 To intDrillNum
                        Dim subfield As String() = Split(nfields(ii), "^") '' Get drill type
                        If Not String.IsNullOrEmpty(subfield(0)) Then '' bell type name
                            Dim datafield = Split(subfield(1), "@")
                        End If
                    Next
                    intNameTimePairNum = ltDrillData.Count()
                End If
            End If
        Catch ex As Exception
            If objLog IsNot Nothing Then objLog.TraceLog("ProcessDrillSettings() Exception: " & ex.Message, "Controller Plus Log")
        End Try
        Return intDrillNum
    End Function
End Class

''' <summary>
''' Plain holder; no member checks or converts the values, so callers decide what the Integer
''' durations measure.
''' </summary>
Public Class AlarmStartDurationGap
    Private dtStart As Date
    Private intRingSec As Integer
    Private intGapSec As Integer

    Sub New()
        ' New Date gives Date.MinValue.
        dtStart = New Date
        intRingSec = 0
        intGapSec = 0
    End Sub
    Sub New(Start As Date, RngSec As Integer, GpSec As Integer)
        dtStart = Start
        intRingSec = RngSec
        intGapSec = GpSec
    End Sub

#Region "Properties"
    Property StartTime As Date
        Get
            Return dtStart
        End Get
        Set(value As Date)
            dtStart = value
        End Set
    End Property

    Property BellDuration As Integer
        Get
            Return intRingSec
        End Get
        Set(value As Integer)
            intRingSec = value
        End Set
    End Property

    Property Gap As Integer
        Get
            Return intGapSec
        End Get
        Set(value As Integer)
            intGapSec = value
        End Set
    End Property
#End Region
End Class

Public Class AlarmDrillData
    Private strAlarmName As String
    Private strClearName As String
    Private dtStart As Date
    Private dtClear As Date

    Sub New()
        strAlarmName = ""
        strClearName = ""
        dtStart = New Date()
        dtClear = New Date()
    End Sub
    ''' <summary>
    ''' strClearName is not set here, so ClearName returns Nothing, while the parameterless
    ''' constructor gives an empty string.
    ''' </summary>
    Sub New(Name As String, Start As Date, Clear As Date)
        strAlarmName = Name
        dtStart = Start
        dtClear = Clear
    End Sub

#Region "Properties"
    Public ReadOnly Property AlarmName As String
        Get
            Return strAlarmName
        End Get
    End Property

    Public ReadOnly Property ClearName As String
        Get
            Return strClearName
        End Get
    End Property

    Property StartTime As Date
        Get
            Return dtStart
        End Get
        Set(value As Date)
            dtStart = value
        End Set
    End Property

    Property ClearTime As Date
        Get
            Return dtClear
        End Get
        Set(value As Date)
            dtClear = value
        End Set
    End Property
#End Region
End Class
