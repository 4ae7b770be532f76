Public Class DayBellSettings
    Private intDayNo As Integer
    Private strBellString As String
    Private blnBellAdopted As Boolean
    Private intBellNum As Integer
    Private intIndex As Integer
    Private ltBells As List(Of BellStartAndDuration)
    Private objLog As New clsMessageLog

    Public Sub New()
        intDayNo = -1
        strBellString = ""
        blnBellAdopted = False
        ltBells = New List(Of BellStartAndDuration)
        intBellNum = 0
        intIndex = -1
    End Sub

    Public Sub New(ByVal DayNo As Integer, ByVal BellString As String, ByVal BellAdopted As Boolean)
        intDayNo = DayNo
        strBellString = BellString
        blnBellAdopted = BellAdopted
        ltBells = New List(Of BellStartAndDuration)

        If blnBellAdopted = False Then
            'Process the Bell-string and copy the info(Start and Durationpairs)into the List
            Call ProcessBellStrings(strBellString)
        End If

        intIndex = -1
    End Sub

    Public Property DayNo() As Integer
        Get
            Return intDayNo
        End Get
        Set(ByVal value As Integer)
            intDayNo = value
        End Set
    End Property

    Public ReadOnly Property NumOfBells() As Integer
        Get
            Return intBellNum
        End Get
    End Property

    Public Property StartFlag() As Boolean
        Get
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Public Property BellAdopted() As Boolean
        Get
            Return blnBellAdopted
        End Get
        Set(ByVal value As Boolean)
            blnBellAdopted = value
        End Set
    End Property

    'this sub make intIndex to the virginal value(-1), i.e. becoming the value that before start to read from begining
    Public Sub ResetIndex()
        intIndex = -1
    End Sub
    Public ReadOnly Property NextBell() As BellStartAndDuration
        Get
            'Increase the bell index and check if still have bells in the List
            'if yes, return the next bell object 
            intIndex += 1
            If intIndex <= intBellNum - 1 Then
                Return ltBells.Item(intIndex)
            Else
                'setback current intIndex to the last valid one( i.e. the last one)
                'incase further being increased
                intIndex -= 1
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property CurrentBell() As BellStartAndDuration
        Get
            If (intIndex >= 0 And intIndex <= intBellNum - 1) Then
                Return ltBells.Item(intIndex)
            Else
                Return Nothing
            End If

        End Get
    End Property


    Public Property BellString() As String
        Get
            Return strBellString
        End Get
        Set(ByVal value As String)
            strBellString = value
            If (String.IsNullOrEmpty(value)) Then
                intBellNum = 0
                ltBells.Clear()
            Else
                intIndex = -1
                Call ProcessBellStrings(value)
            End If
        End Set
    End Property

    Private Function ProcessBellStrings(ByVal strBellString As String) As Integer
        Try
            If (String.IsNullOrEmpty(strBellString)) = True Then
                intBellNum = 0
                Return intBellNum
            End If

            Dim strSplitOnPipe As String() = Split(strBellString, "|") 'Splits the string sent with a pipe
            intBellNum = strSplitOnPipe.Length - 1

            'if there are actual bell events should be populated ?
            If intBellNum > 0 Then
                Dim strSplitOnAt As String() 'Holds the string to be split with @
                Dim strSplitOnHat As String()
                ltBells = New List(Of BellStartAndDuration)
                ltBells.Clear()
                'Extract the start times and durations from the collection
                For index As Integer = 0 To intBellNum
                    strSplitOnAt = Split(strSplitOnPipe(index), "@")

                    If String.IsNullOrEmpty(strSplitOnAt(0)) = False Then
                        strSplitOnHat = Split(strSplitOnAt(1), "^")
                        ltBells.Add(New BellStartAndDuration(CType(strSplitOnHat(0), Date), CType(strSplitOnHat(1), Integer)))
                    End If

                Next

                intBellNum = ltBells.Count

            End If
        Catch ex As Exception
            ' Only the bells read before the bad piece are kept and counted.
            intBellNum = ltBells.Count
            objLog.TraceLog("DayBellSettings::ProcessBellStrings() Exception: " & ex.Message, "Controller Plus Log")
        End Try
        Return intBellNum
    End Function

End Class
