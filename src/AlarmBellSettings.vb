' Parses a bell alarm or all-clear pattern into a list of ring/pause duration pairs plus a repeat
' count, then steps through the pairs one at a time. A pattern reads ring+pause|ring+pause|…#loops
' and comes either from a string or from a DataRow whose IsBell_Alarm column is true. Callers read
' NextBellItem until it returns Nothing, which also rewinds the index, then call
' ResetAlarmItemIndex to use up one remaining loop. PresetLoopNum keeps the parsed count and
' LoopNumLeft the countdown. Parse errors are logged, never thrown, and leave zero pairs.
Imports System.Collections.Generic
Imports System.Linq


Public Class AlarmBellSettings

    Private strAlarmOrAllClearName As String
    Private strAlarmPattern As String
    ''' <summary>
    ''' Repeat count parsed from the part after #; it stays 0 when no pattern was parsed.
    ''' </summary>
    Private intLoopNum As Integer
    Private intLoopNumLeft As Integer   'interitance case hidden bug. Introduced on 05/06/2016
    Private ltRingAndPausePeriod As List(Of AlarmBellRingAndPauseDuration)    'ringperiod|pausingperiod|ring...#loop
    ''' <summary>
    ''' Position of the pair last returned by NextBellItem; -1 means before the first pair.
    ''' </summary>
    Private intIndex As Integer
    ''' <summary>
    ''' Number of parsed pairs; NextBellItem and CurrentBellItem use it as the upper bound rather
    ''' than the list's Count.
    ''' </summary>
    Private intPairNum As Integer
    Private objLog As New clsMessageLog
    Public Sub New()
        intPairNum = 0
        strAlarmOrAllClearName = ""
        strAlarmPattern = ""
        intIndex = -1
        intLoopNum = 0
        intLoopNumLeft = 0
        ltRingAndPausePeriod = New List(Of AlarmBellRingAndPauseDuration)()
    End Sub

    Public Sub New(ByVal strName As String, ByVal strPattern As String)
        intPairNum = 0
        strAlarmOrAllClearName = strName
        strAlarmPattern = strPattern
        intIndex = -1
        intLoopNum = 0
        intLoopNumLeft = 0
        Try
            ltRingAndPausePeriod = New List(Of AlarmBellRingAndPauseDuration)()
            intPairNum = ExtractRingAndPausePairsFromPatternString(strPattern)
        Catch ex As Exception
            objLog.TraceLog("AlarmBellSettings::New() Exception: " & ex.Message, "Alarm Log")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the string constructor, this one leaves AlarmPattern empty; the name and the pairs
    ''' come from the row.
    ''' </summary>
    Public Sub New(ByVal rwRow As DataRow)
        intPairNum = 0
        intIndex = -1
        intLoopNum = 0
        intLoopNumLeft = 0
        strAlarmOrAllClearName = ""
        strAlarmPattern = ""

        Try
            ltRingAndPausePeriod = New List(Of AlarmBellRingAndPauseDuration)()
            intPairNum = ExtractRingAndPausePairsFromDataRow(rwRow)
        Catch ex As Exception
            objLog.TraceLog("AlarmBellSettings::New() Exception: " & ex.Message, "Alarm Log")
        End Try
    End Sub

    Private Function ExtractRingAndPausePairsFromPatternString(ByVal strAlarmPattern As String) As Integer
        ' Builds into a local list that shadows the field, and the local intPairNum shadows the
        ' field too. A failure midway therefore leaves the constructor's empty list and a returned
        ' count of 0, although both loop counts may already be set.
        Dim ltRingAndPausePeriod As New List(Of AlarmBellRingAndPauseDuration)()    'ringperiod|pausingperiod|ring...#loop
        Dim intPairNum As Integer = 0

        Try

            If Not String.IsNullOrEmpty(strAlarmPattern) Then

                ' Example: 3+2|1+1|#4 splits on # into 3+2|1+1| and 4, so both loop counts become
                ' 4; splitting the first part on | gives 3+2, 1+1 and a trailing empty string.
                Dim strTmp1() As String = Split(strAlarmPattern, "#")
                intLoopNum = CInt(strTmp1(1))
                intLoopNumLeft = intLoopNum
                Dim strTmp2() As String = Split(strTmp1(0), "|")
                If strTmp2.Length > 1 Then
                    ' The last | segment is skipped, which in the example is the empty one, giving
                    ' the pairs (3,2) and (1,1) and a pair count of 2. Each kept segment must hold
                    ' two + separated numbers, or the Catch ends the parse.
                    For i As Integer = 0 To strTmp2.Length - 2
                        Dim strTmp() As String = Split(strTmp2(i), "+")
                        ltRingAndPausePeriod.Add(New AlarmBellRingAndPauseDuration(CLng(strTmp(0)), CLng(strTmp(1))))
                    Next

                    Me.ltRingAndPausePeriod = ltRingAndPausePeriod
                    intPairNum = Me.ltRingAndPausePeriod.Count
                Else
                    objLog.TraceLog("AlarmBellSettings::ConvertBellAlarmRowIntoDayBellSettings() Error: The alarm or all-clear settings are empty.", "Alarm Log")
                End If
            Else
                objLog.TraceLog("AlarmBellSettings::ExtractRingAndPausePairsFromPatternString() Error: The alarm pattern string is empty.", "Alarm Log")
            End If
        Catch ex As Exception
            objLog.TraceLog("AlarmClearBellSettings::ExtractRingAndPausePairs() Exception: " & ex.Message, "Alarm Log")
        End Try

        Return intPairNum
    End Function

    Private Function ExtractRingAndPausePairsFromDataRow(ByVal rwRow As DataRow) As Integer
        Dim ltRingAndPausePeriod As New List(Of AlarmBellRingAndPauseDuration)()    'ringperiod|pausingperiod|ring...#loop
        Dim intPairNum As Integer = 0

        Try
            ' A Nothing row or a non-Boolean IsBell_Alarm value throws here and is logged by the
            ' Catch, so 0 pairs are returned.
            If CBool(rwRow("IsBell_Alarm")) Then
                strAlarmOrAllClearName = rwRow("Alarm_Name")
                ' Uses the same # then | then + parsing as the string version, applied to the
                ' Alarm_Pattern column.
                Dim strTmp1() As String = Split(rwRow("Alarm_Pattern"), "#")
                intLoopNum = CInt(strTmp1(1))
                intLoopNumLeft = intLoopNum
                Dim strTmp2() As String = Split(strTmp1(0), "|")
                If strTmp2.Length > 1 Then
                    For i As Integer = 0 To strTmp2.Length - 2
                        Dim strTmp() As String = Split(strTmp2(i), "+")
                        ltRingAndPausePeriod.Add(New AlarmBellRingAndPauseDuration(CLng(strTmp(0)), CLng(strTmp(1))))
                    Next

                    Me.ltRingAndPausePeriod = ltRingAndPausePeriod
                    intPairNum = Me.ltRingAndPausePeriod.Count
                Else
                    objLog.TraceLog("AlarmBellSettings::ConvertBellAlarmRowIntoDayBellSettings() Error: The alarm or all-clear settings are empty.", "Alarm Log")
                End If
            Else
                objLog.TraceLog("AlarmBellSettings::ConvertBellAlarmRowIntoDayBellSettings() Error: The alarm or all-clear settings is not in bell mode.", "Alarm Log")
            End If
        Catch ex As Exception
            objLog.TraceLog("AlarmBellSettings::ExtractRingAndPausePairsFromDataRow() Exception: " & ex.Message, "Alarm Log")
        End Try

        Return intPairNum
    End Function

    Public Property ListofRingPausePairs() As List(Of AlarmBellRingAndPauseDuration)
        Get
            Return ltRingAndPausePeriod
        End Get
        Set(ByVal value As List(Of AlarmBellRingAndPauseDuration))
            ltRingAndPausePeriod = value
        End Set
    End Property
    Public ReadOnly Property AlarmPattern() As String
        Get
            Return strAlarmPattern
        End Get
    End Property

    Public ReadOnly Property NextBellItem() As AlarmBellRingAndPauseDuration
        Get
            ' The index advances inside the getter, so every read moves on. With two pairs,
            ' successive reads give the first pair, the second pair, Nothing, and then the first
            ' pair again, because the out-of-range read rewinds the index to -1.
            intIndex += 1
            If intIndex >= 0 And intIndex <= (intPairNum - 1) Then
                Return ltRingAndPausePeriod(intIndex)
            Else
                intIndex = -1
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property CurrentBellItem() As AlarmBellRingAndPauseDuration
        Get
            ' Reads without advancing. Before the first NextBellItem read, or right after one
            ' returned Nothing, the index is -1 and this returns Nothing.
            If intIndex >= 0 And intIndex <= (intPairNum - 1) Then
                Return ltRingAndPausePeriod(intIndex)
            Else
                intIndex = -1
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property AlarmItemIndex() As Integer
        Get
            Return intIndex
        End Get
    End Property

    ''' <summary>
    ''' Call once per finished pass through the pairs: it rewinds the index and counts down
    ''' LoopNumLeft, floored at -1. With a preset of 2, successive calls give 1, 0, -1, -1.
    ''' </summary>
    Public Sub ResetAlarmItemIndex()
        intIndex = -1
        intLoopNumLeft -= 1  'inheritance hidden logic error. Reset the value after each calling.
        If intLoopNumLeft < 0 Then
            intLoopNumLeft = -1
        End If
    End Sub
    Public ReadOnly Property RingPausePairNum() As Integer
        Get
            Return intPairNum
        End Get
    End Property
    Public ReadOnly Property PresetLoopNum() As Integer
        Get
            Return intLoopNum
        End Get
    End Property

    ''' <summary>
    ''' Starts equal to PresetLoopNum, and only ResetAlarmItemIndex lowers it.
    ''' </summary>
    Public ReadOnly Property LoopNumLeft() As Integer
        Get
            Return intLoopNumLeft
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return strAlarmOrAllClearName
        End Get
    End Property


End Class
