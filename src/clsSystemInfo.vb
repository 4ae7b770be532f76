' Finds the program's Access database under a root folder, builds an OLE DB connection string for
' it and loads one row of system settings into a shared SystemData object. The constructor that
' takes a root path fills shared fields that every instance then sees. CheckDatabase chooses the
' database file and sets the connection string. RetrieveSystemData calls CheckDatabase before it
' opens a connection. Failures are shown and logged through clsMessageLog and reach callers as
' False rather than as exceptions.
Imports System.Data.OleDb

Public Class clsSystemInfo
    ''' <summary>
    ''' The Shared fields hold one root path, connection string, log object and settings object for
    ''' all instances, so each construction with a path replaces them for every instance; only the
    ''' two file paths are per instance.
    ''' </summary>
    Private Shared str_drameLioRootPath As String
    Private Shared str_drameLioDB_FolderPath As String
    Private strAccdbPath As String
    Private strMdbPath As String
    Private Shared str_drameLioDB_ConnectionString As String
    Private Shared objMessage As clsMessageLog
    Private Shared objSystemData As drameLio_Plus_Lib.SystemData

    ''' <summary>
    ''' This constructor leaves the shared fields as the last path-taking constructor set them, but
    ''' the instance file paths stay Nothing. IO.File.Exists returns False for Nothing, so
    ''' CheckDatabase on such an instance finds no database file.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal strRootPath As String)
        str_drameLioRootPath = strRootPath
        str_drameLioDB_FolderPath = str_drameLioRootPath & "/Database"
        strAccdbPath = str_drameLioRootPath & "/Database/drameLioPlusDB.accdb"
        strMdbPath = str_drameLioRootPath & "/Database/drameLioPlusDB.mdb"
        str_drameLioDB_ConnectionString = ""
        objMessage = New clsMessageLog
        objSystemData = New drameLio_Plus_Lib.SystemData
    End Sub

    Public ReadOnly Property SystemData() As drameLio_Plus_Lib.SystemData
        Get
            Return objSystemData
        End Get
    End Property

    Public ReadOnly Property DbFolderPath() As String
        Get
            Return str_drameLioDB_FolderPath
        End Get
    End Property

    Public ReadOnly Property DbConnectionString() As String
        Get
            Return str_drameLioDB_ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Sets the connection string, so it must run before DbConnectionString is used. Returns False
    ''' when the folder or its database file is missing, or the check throws.
    ''' </summary>
    Public Function CheckDatabase() As Boolean
        ' Because it is Static, it keeps its value across calls on this instance; it starts False
        ' and is only ever set True, so at most one not-found message appears per instance.
        ' Example: a first call with the folder missing logs and sets it True; a later call with
        ' the folder present but no file compares True with True and logs nothing.
        Static blnFolderNotFound As Boolean = False
        Dim blnFolderExisted As Boolean = False
        Try
            blnFolderExisted = IO.Directory.Exists(str_drameLioDB_FolderPath)
            If Not blnFolderExisted Then
                If Not blnFolderNotFound Then
                    blnFolderNotFound = True
                    objMessage.ModelessDisplayAndLog("CheckDatabase() Error: " & _
                    "Database folder " & str_drameLioDB_FolderPath & " was not found.", _
                    "Controller Plus Log")
                End If
            Else
                ' The .accdb file wins when both files exist; it is opened with the ACE 12.0
                ' provider, while the .mdb file uses Jet 4.0. If neither exists, the connection
                ' string keeps whatever an earlier call set.
                If IO.File.Exists(strAccdbPath) Then
                    str_drameLioDB_ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strAccdbPath & ";" & _
                                        "Persist Security Info=False"
                    ' blnFolderExisted doubles as the return value, so True here means a usable
                    ' database file was found.
                    blnFolderExisted = True
                ElseIf IO.File.Exists(strMdbPath) Then
                    str_drameLioDB_ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                                                    "Data Source=" & strMdbPath & ";"
                    blnFolderExisted = True
                Else
                    ' blnFolderExisted is True at this point, so this only tests whether the flag
                    ' is still False.
                    If blnFolderNotFound <> blnFolderExisted Then
                        blnFolderNotFound = blnFolderExisted
                        objMessage.ModelessDisplayAndLog("CheckDatabase() Error: " & _
                        "drameLio Database was not found in " & str_drameLioDB_FolderPath & _
                        " folder.", "Controller Plus Log")
                    End If
                    ' Without a database file there is no database.
                    blnFolderExisted = False
                End If
            End If
        Catch ex As Exception
            objMessage.ModelessDisplayAndLog("CheckDatabase() Exception: " & ex.Message, _
                                                      "Controller Plus Log")
            Return False
        End Try

        Return blnFolderExisted
    End Function

    Public Function RetrieveSystemData() As Boolean
        Dim blnHasRows As Boolean = False

        ' CheckDatabase must run first because it is what fills the connection string used below.
        If Not CheckDatabase() Then
            objMessage.ModelessDisplayAndLog("RetrieveSystemData() Error: Retrieving drameLio database failed.", _
                                                      "Controller Plus Log")
            Return blnHasRows
        End If

        ' A fresh object replaces the shared one before reading, so earlier values are discarded
        ' even when the query then fails or returns no row.
        objSystemData = New drameLio_Plus_Lib.SystemData

        ' Create Connection
        Dim OleDbConn As New OleDbConnection(str_drameLioDB_ConnectionString)
        ' Create Command Object
        Dim OleDbCmd As New OleDbCommand
        ' Specify that you are going to use a Stored Procedure
        OleDbCmd.Connection = OleDbConn
        ' This runs the saved query through EXECUTE; OLE DB binds parameters by position, so the
        ' single parameter added below supplies its input value of 1.
        OleDbCmd.CommandText = "EXECUTE spGetSystemInfo"

        ' Create Parameter of Stored Procedure 

        Dim inID_Param As New OleDbParameter
        inID_Param.ParameterName = "inID"
        inID_Param.OleDbType = OleDbType.Integer
        inID_Param.Size = 20
        inID_Param.Value = 1
        OleDbCmd.Parameters.Add(inID_Param)

        Dim OleDbDataRdr As OleDbDataReader

        Try
            OleDbConn.Open()
            ' Run Command with Parameter that will 
            ' return a data reader
            OleDbDataRdr = OleDbCmd.ExecuteReader()

            ' Only the first row is read; any further rows are ignored.
            If OleDbDataRdr.HasRows And OleDbDataRdr.FieldCount > 0 Then
              
                OleDbDataRdr.Read()
                ' A missing column makes Item throw, and a value that cannot convert to the
                ' property's type throws on assignment; both land in the Catch and make the method
                ' return False. Null columns leave the new object's defaults in place.
                If Not IsDBNull(OleDbDataRdr.Item("Bell_Device_Type")) Then
                    objSystemData.BellDeviceType = OleDbDataRdr.Item("Bell_Device_Type")
                End If
                If Not IsDBNull(OleDbDataRdr.Item("Alarm_Device_Type")) Then
                    objSystemData.AlarmDeviceType = OleDbDataRdr.Item("Alarm_Device_Type")
                End If
                If Not IsDBNull(OleDbDataRdr.Item("Relay_Port")) Then
                    objSystemData.RelayPort = OleDbDataRdr.Item("Relay_Port")
                End If

                If Not IsDBNull(OleDbDataRdr.Item("Verifying_User")) Then
                    objSystemData.VerifyingUser = OleDbDataRdr.Item("Verifying_User")
                End If

                If Not IsDBNull(OleDbDataRdr.Item("Set_Mobile_Alarm")) Then
                    objSystemData.SetMobileAlarm = OleDbDataRdr.Item("Set_Mobile_Alarm")
                End If

                If Not IsDBNull(OleDbDataRdr.Item("Default_Term_Year")) Then
                    objSystemData.DefaultTermYear = OleDbDataRdr.Item("Default_Term_Year")
                Else
                    ' Unlike the fields above, the term year and term number are set to 0
                    ' explicitly when the column is null.
                    objSystemData.DefaultTermYear = 0
                End If

                If Not IsDBNull(OleDbDataRdr.Item("Default_Term")) Then
                    objSystemData.DefaultTermNo = OleDbDataRdr.Item("Default_Term")
                Else
                    objSystemData.DefaultTermNo = 0
                End If

                blnHasRows = True
            Else
                blnHasRows = False

            End If

            ' The reader is closed before its connection; the Finally block closes the connection
            ' again, which is harmless on an already closed OleDbConnection.
            OleDbDataRdr.Close()
            OleDbConn.Close()

        Catch E As Exception
            objMessage.ModelessDisplayAndLog(" RetrieveSystemData() Exception: " & E.Message, _
                                                    "Controller Plus Log")
            Return False
        Finally
            OleDbConn.Close()
        End Try

        ' This is True only when a row was read.
        Return blnHasRows
    End Function
End Class
