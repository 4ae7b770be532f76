' Holds one alarm or all-clear audio setting: a name, an audio file name and a loop count, parsed
' from a pattern string or from a DataRow's Alarm_Name and Alarm_Pattern columns. Each constructor
' starts from empty strings and a loop count of -1. Parse failures are logged through
' clsMessageLog, not thrown, so the caller gets whatever fields were set before the failure. After
' construction, DecrementLoopNum counts the loop down while LoopNum is read.
Imports System.IO


Public Class AlarmAudioSettings
    Private strAlarmOrAllClearName As String
    Private intLoopNum As Integer
    Private strAudioFileName As String
    Private objLog As New clsMessageLog

    Public Sub New()
        strAlarmOrAllClearName = ""
        intLoopNum = -1
        strAudioFileName = ""
    End Sub

    Public Sub New(ByVal strName As String, ByVal strPattern As String)
        strAlarmOrAllClearName = strName
        intLoopNum = -1
        strAudioFileName = ""

        Try
            If Not String.IsNullOrEmpty(strPattern) Then
                ' For "alarm.wav|#3" the first split gives alarm.wav and #3, and splitting #3 on #
                ' gives an empty string and 3, so the loop count becomes 3. With no | or no # an
                ' index error reaches the Catch, and the file name may already be set while the
                ' loop count stays -1.
                Dim strTmp1() As String = Split(strPattern, "|")
                strAudioFileName = strTmp1(0)                               'audio file name

                Dim strTmp2() As String = Split(strTmp1(1), "#")            'loop no.
                intLoopNum = CInt(strTmp2(1))
            Else
                objLog.TraceLog("AlarmAudioSettings::New() Error: the alarm pattern string is empty.", "Alarm Log")
            End If
        Catch ex As Exception
            objLog.TraceLog("AlarmAudioSettings::New() Exception: " & ex.Message, "Alarm Log")
        End Try
    End Sub

    Public Sub New(ByVal rwRow As DataRow)
        strAlarmOrAllClearName = ""
        intLoopNum = -1
        strAudioFileName = ""

        Try
            If rwRow IsNot Nothing Then
                ' Same parsing as the string constructor, applied to the Alarm_Pattern column; a
                ' DBNull value or a missing column also ends in the logged Catch.
                strAlarmOrAllClearName = rwRow("Alarm_Name")

                Dim strTmp1() As String = Split(rwRow("Alarm_Pattern"), "|")
                strAudioFileName = strTmp1(0)                               'audio file name

                Dim strTmp2() As String = Split(strTmp1(1), "#")
                intLoopNum = CInt(strTmp2(1))
            Else
                objLog.TraceLog("AlarmAudioSettings::New() Error: the Alarm/AllClear DataRow is nothing.", "Alarm Log")
            End If
        Catch ex As Exception
            objLog.TraceLog("AlarmAudioSettings::New() Exception: " & ex.Message, "Alarm Log")
        End Try
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return strAlarmOrAllClearName
        End Get
    End Property

    Public ReadOnly Property LoopNum() As Integer
        Get
            Return intLoopNum
        End Get
    End Property

    ''' <summary>
    ''' There is no lower bound, so repeated calls go below zero and callers must check LoopNum
    ''' themselves.
    ''' </summary>
    Public Sub DecrementLoopNum()
        intLoopNum -= 1
    End Sub

    Public ReadOnly Property AudioFileName() As String
        Get
            Return strAudioFileName
        End Get
    End Property
End Class
