' Stand-in for the Access OLE DB provider (System.Data.OleDb), which Mono lacks. It holds only the
' members that the program calls and hands the work on to SQLite through Mono.Data.Sqlite: it opens
' the file that the connection string's Data Source names and runs "EXECUTE name" as Access does,
' by finding the saved query of that name in the database's SavedQueries table and binding the
' parameters by position (?1 is the first parameter added, ?2 the second, and so on).
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' The enum values match those of the real OleDbType, but in this stub they are never passed
    ''' on, so a parameter's type has no effect.
    ''' </summary>
    Public Enum OleDbType
        [Integer] = 3
        [Date] = 7
        [Boolean] = 11
        [Char] = 129
    End Enum

    Public Class OleDbConnection
        Private ReadOnly strConnectionString As String
        Friend objSqlite As SqliteConnection

        Public Sub New(ByVal strConnection As String)
            strConnectionString = strConnection
        End Sub

        Public Sub Open()
            Dim strFile As String = ""
            For Each strPart As String In strConnectionString.Split(";"c)
                Dim intEqual As Integer = strPart.IndexOf("="c)
                If intEqual > 0 AndAlso strPart.Substring(0, intEqual).Trim().ToLower() = "data source" Then
                    strFile = strPart.Substring(intEqual + 1).Trim()
                End If
            Next
            If Not IO.File.Exists(strFile) Then
                ' A missing file throws InvalidOperationException here, while the real provider
                ' reports it as an OleDbException.
                Throw New InvalidOperationException("Could not find file '" & strFile & "'.")
            End If
            objSqlite = New SqliteConnection("Data Source=" & strFile)
            objSqlite.Open()
        End Sub

        Public Sub Close()
            If objSqlite IsNot Nothing Then
                objSqlite.Close()
                objSqlite = Nothing
            End If
        End Sub
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property OleDbType As OleDbType
        Public Property Size As Integer
        Public Property Value As Object
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly ltItems As New List(Of OleDbParameter)

        Public Function Add(ByVal objParameter As OleDbParameter) As OleDbParameter
            ltItems.Add(objParameter)
            Return objParameter
        End Function
    End Class

    Public Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Private Function CreateSqliteCommand() As SqliteCommand
            If Connection Is Nothing OrElse Connection.objSqlite Is Nothing Then
                Throw New InvalidOperationException("The connection is not open.")
            End If
            Dim strSql As String = CommandText
            If strSql.StartsWith("EXECUTE ", StringComparison.OrdinalIgnoreCase) Then
                Dim strName As String = strSql.Substring(8).Trim()
                Using objLookup As New SqliteCommand("SELECT Query_SQL FROM SavedQueries WHERE Query_Name = ?1", Connection.objSqlite)
                    objLookup.Parameters.Add(New SqliteParameter("1", strName))
                    strSql = TryCast(objLookup.ExecuteScalar(), String)
                End Using
                If strSql Is Nothing Then
                    Throw New InvalidOperationException("The saved query '" & strName & "' was not found.")
                End If
            End If
            Dim objCommand As New SqliteCommand(strSql, Connection.objSqlite)
            For i As Integer = 0 To Parameters.ltItems.Count - 1
                ' Only Value is handed to SQLite, and the ? placeholders are renamed ?1, ?2 and so
                ' on. ParameterName, OleDbType and Size are ignored, whereas the real provider
                ' uses the type and size to convert each value.
                objCommand.Parameters.Add(New SqliteParameter(CStr(i + 1), Parameters.ltItems(i).Value))
            Next
            Return objCommand
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(CreateSqliteCommand().ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using objCommand As SqliteCommand = CreateSqliteCommand()
                Return objCommand.ExecuteNonQuery()
            End Using
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly objReader As SqliteDataReader

        Friend Sub New(ByVal objSqliteReader As SqliteDataReader)
            objReader = objSqliteReader
        End Sub

        Public ReadOnly Property HasRows As Boolean
            Get
                Return objReader.HasRows
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer
            Get
                Return objReader.FieldCount
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal strName As String) As Object
            Get
                Return objReader(strName)
            End Get
        End Property

        Public Function Read() As Boolean
            Return objReader.Read()
        End Function

        Public Sub Close()
            objReader.Close()
        End Sub
    End Class

End Namespace
