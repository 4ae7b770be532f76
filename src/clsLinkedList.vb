Public Class clsLinkedList
    Private FirstNode As clsLinkedList, LastNode As clsLinkedList, CurrentNode As clsLinkedList, NextNode As clsLinkedList, PreviousNode As clsLinkedList
    Private objData As Object = Nothing
    Private intIndex As Integer = 0, blnNoMore As Boolean, intNodeCount As Integer = 0, intPosition As Integer = intIndex, intForwardCount As Integer = 0, intBackwardCount As Integer = 0

    ' Gets the number of nodes.
    Public Function Count() As Integer
        Return intNodeCount
    End Function

    ' Returns the position of CurrentNode.
    Public Function Index() As Integer
        Return intPosition
    End Function

    ' Returns the position of CurrentNode to determine how many times GetPrevious() has been successfully completed.
    Public Function GetListForwardCount() As Integer
        Return intPosition
    End Function

    ' Returns intNodeCount minus intPosition minus 1 to determine how many times GetNext() has been successfully completed.
    Public Function GetListBackwardCount() As Integer
        Return intNodeCount - intPosition - 1
    End Function

    ' Inserts an object as a node.
    Public Sub InsertNode(ByVal inData As Object)
        CurrentNode = New clsLinkedList()
        CurrentNode.objData = inData

        ' Checks if this is the first node.
        If FirstNode Is Nothing Then
            intIndex = 0
            intPosition = intIndex
            CurrentNode.intIndex = 0
            intNodeCount = 1
            CurrentNode.NextNode = Nothing
            CurrentNode.PreviousNode = Nothing
            FirstNode = CurrentNode
            LastNode = FirstNode
        Else
            CurrentNode.intIndex = intNodeCount
            intNodeCount += 1
            LastNode.NextNode = CurrentNode
            CurrentNode.PreviousNode = LastNode
            LastNode = CurrentNode
            intPosition = CurrentNode.intIndex
        End If
    End Sub

    ' Replaces the object in CurrentNode with a new object.
    Public Sub ReplaceDataInCurrentNode(ByVal inData As Object)
        CurrentNode.objData = inData
    End Sub

    ' Removes CurrentNode from the object list.
    Public Sub RemoveCurrentNode()
        If CurrentNode IsNot Nothing Then
            ' Checks if CurrentNode is node zero or the last node.
            If intPosition < intNodeCount - 1 Then

                ' Resets the first node.
                If intPosition = 0 Then
                    FirstNode = CurrentNode.NextNode
                    FirstNode.PreviousNode = Nothing
                    CurrentNode = FirstNode
                Else
                    CurrentNode.NextNode.PreviousNode = CurrentNode.PreviousNode
                    CurrentNode.PreviousNode.NextNode = CurrentNode.NextNode
                    CurrentNode = CurrentNode.NextNode
                End If

                Dim NodeChangeIndex As clsLinkedList = CurrentNode

                ' Decreases all index values greater than intPosition by one.
                For intLoop As Integer = CurrentNode.intIndex To intNodeCount - 1
                    NodeChangeIndex.intIndex -= 1
                    If intLoop < intNodeCount - 1 Then
                        NodeChangeIndex = NodeChangeIndex.NextNode
                    End If
                Next

                intPosition = CurrentNode.intIndex
            ElseIf intPosition = 0 Then
                FirstNode = Nothing
                LastNode = Nothing
                CurrentNode = Nothing
                intPosition = 0
            Else
                LastNode = CurrentNode.PreviousNode
                LastNode.NextNode = Nothing
                CurrentNode = LastNode
                intPosition = CurrentNode.intIndex
            End If
            intNodeCount -= 1
        End If
    End Sub

    ' Returns the object in the first node.
    Public Function GetFirst() As Object
        If FirstNode Is Nothing Then
            Return -1L
        Else
            CurrentNode = FirstNode
            GetFirst = CurrentNode.objData
            intPosition = CurrentNode.intIndex
        End If
    End Function

    ' Returns the object in the next node.
    Public Function GetNext() As Object
        If CurrentNode Is Nothing Or intPosition >= intNodeCount - 1 Then
            CurrentNode = LastNode
            Return -1L
        Else
            CurrentNode = CurrentNode.NextNode
            GetNext = CurrentNode.objData
            intPosition = CurrentNode.intIndex
        End If
    End Function

    ' Returns the object in the previous node.
    Public Function GetPrevious() As Object
        If CurrentNode Is Nothing Or intPosition < 1 Then
            CurrentNode = FirstNode
            Return -1L
        Else
            CurrentNode = CurrentNode.PreviousNode
            GetPrevious = CurrentNode.objData
            intPosition = CurrentNode.intIndex
        End If
    End Function

    ' Returns the object in CurrentNode.
    Public Function GetCurrent() As Object
        intPosition = CurrentNode.intIndex
        Return CurrentNode.objData
    End Function

    ' Clear the node list.
    Public Sub Clear()
        FirstNode = Nothing
        LastNode = Nothing
        CurrentNode = Nothing
        intNodeCount = 0
        intPosition = 0
    End Sub
End Class
