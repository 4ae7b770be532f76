Option Strict On
Option Explicit On

Imports System.IO

Public Class clsMessageLog

    ' Shared like the log file paths, so a log made without a root writes under the last root given.
    Private Shared str_iBellRootPath As String
    Private Shared strControllerLogFile As String
    Private Shared strAlarmLogFile As String
    Private Shared strSchedulerLogFile As String
    Private Shared ObjWriter As StreamWriter

    Public Sub New()

    End Sub

    'Initialization Constructor
    Public Sub New(ByVal strRootPath As String)
        str_iBellRootPath = strRootPath
        'Call the Sub to check and create the log files if they don't exist
        CheckAndCreateLogFiles()
    End Sub

    Public Sub ModelessDisplayAndLog(ByVal strMessage As String, ByVal strLgFileName As String)
        Try
            'Display a message to the user
            MessageBox.Show(strMessage, "iBell Controller Information")

            'Write the message to the log file 
            TraceLog(strMessage, strLgFileName)
        Catch ex As Exception
            MessageBox.Show("ModelessDisplayAndLog() Exception: " & ex.Message)
        End Try
    End Sub


    'This Sub writes the message passed to it to a log file. The first parameter is a message to be wrtten to the log file. The second parameter specifies which log file the message is written into
    Public Sub TraceLog(ByVal strMessage As String, ByVal strLgFileName As String)
        Try
            If CheckAndCreateLogFiles() Then
                Dim strTargetLogfile As String = ""
                If strLgFileName = "Controller Plus Log" Then
                    strTargetLogfile = strControllerLogFile
                ElseIf (strLgFileName = "Alarm Log") Then
                    strTargetLogfile = strAlarmLogFile
                Else
                    MessageBox.Show("TraceLog() Error: unknown log name: " & strLgFileName)
                    Exit Sub
                End If

                Using ObjWriter As New StreamWriter(strTargetLogfile, True)
                    ObjWriter.WriteLine(strMessage & " - " & Now.ToString)
                    ObjWriter.Close()
                End Using
            End If
        Catch ex As Exception
            MessageBox.Show("TraceLog() Exception: " & ex.Message)
        End Try
    End Sub

    'This Sub checks and creates the log files if they donot exist
    Private Function CheckAndCreateLogFiles(Optional ByVal blnForTomorrow As Boolean = False) As Boolean
        Dim blnProcessSuccess As Boolean = False
        Try
            'if log file need to be pointed to 1 of next day filename
            If blnForTomorrow = False Then
                Dim strDateToPostFix As String = "-" & CStr(Today.Month) & "-" & CStr(Today.Year) & ".txt"
                strControllerLogFile = str_iBellRootPath & "/Log Files/Controller Plus Log/ControllerPlusLog" & strDateToPostFix
                strAlarmLogFile = str_iBellRootPath & "/Log Files/Alarm Log/AlarmLog" & strDateToPostFix
                strSchedulerLogFile = str_iBellRootPath & "/Log Files/Scheduler Plus Log/SchedulerPlusLog" & strDateToPostFix
            End If

            If Not Directory.Exists(str_iBellRootPath & "/Log Files/Controller Plus Log") Then
                Directory.CreateDirectory(str_iBellRootPath & "/Log Files/Controller Plus Log")
                ObjWriter = File.CreateText(strControllerLogFile)
                ObjWriter.Close()
            ElseIf (Not File.Exists(strControllerLogFile)) Then
                ObjWriter = File.CreateText(strControllerLogFile)
                ObjWriter.Close()
            End If
            If Not Directory.Exists(str_iBellRootPath & "/Log Files/Alarm Log") Then
                Directory.CreateDirectory(str_iBellRootPath & "/Log Files/Alarm Log")
                ObjWriter = File.CreateText(strAlarmLogFile)
                ObjWriter.Close()
            ElseIf (Not File.Exists(strAlarmLogFile)) Then
                ObjWriter = File.CreateText(strAlarmLogFile)
                ObjWriter.Close()
            End If
            If Not Directory.Exists(str_iBellRootPath & "/Log Files/Scheduler Plus Log") Then
                Directory.CreateDirectory(str_iBellRootPath & "/Log Files/Scheduler Plus Log")
                ObjWriter = File.CreateText(strSchedulerLogFile)
                ObjWriter.Close()
            ElseIf (Not File.Exists(strSchedulerLogFile)) Then
                ObjWriter = File.CreateText(strSchedulerLogFile)
                ObjWriter.Close()
            End If

            blnProcessSuccess = True
        Catch ex As Exception
            MessageBox.Show("CheckAndCreateLogFiles() Exception: " & ex.Message)
            Return False
        End Try
        Return blnProcessSuccess
    End Function

    'This Sub purges the older log files. The Sub accepts the current date as the parameter. It purges file older than 1 year from the current date.
    Public Sub ManageSystemLogfiles(ByVal dtDate As Date)
        Try
            'Form the date postfix of the log file names
            Dim strDateToPostFix As String = "-" & CStr(dtDate.Month) & "-" & CStr(dtDate.Year) & ".txt"
            'append postfix to current filename of all type of logs
            strControllerLogFile = str_iBellRootPath & "/Log Files/Controller Plus Log/ControllerPlusLog" & strDateToPostFix
            strAlarmLogFile = str_iBellRootPath & "/Log Files/Alarm Log/AlarmLog" & strDateToPostFix
            strSchedulerLogFile = str_iBellRootPath & "/Log Files/Scheduler Plus Log/SchedulerPlusLog" & strDateToPostFix
            CheckAndCreateLogFiles(True)

            If Directory.Exists(str_iBellRootPath & "/Log Files/Scheduler Plus Log") Then
                Call RemoveOldLogFiles("Log Files/Scheduler Plus Log", dtDate)
            End If
            If Directory.Exists(str_iBellRootPath & "/Log Files/Controller Plus Log") Then
                Call RemoveOldLogFiles("Log Files/Controller Plus Log", dtDate)
            End If
            If Directory.Exists(str_iBellRootPath & "/Log Files/Alarm Log") Then
                Call RemoveOldLogFiles("Log Files/Alarm Log", dtDate)
            End If
        Catch ex As Exception
            MessageBox.Show("ManageSystemLogfiles() Exception: " & ex.Message)
        End Try
    End Sub

    Private Sub RemoveOldLogFiles(ByVal strLogFolder As String, ByVal dtDate As Date)
        Try
            Dim FileCreationTime As Date
            'Get all the files in the log folder
            Dim LogFiles As String() = Directory.GetFiles(str_iBellRootPath & "/" & strLogFolder)

            'Check if any file exists in the folder. If no file exists return without deleting any file
            If LogFiles.Length > 0 Then
                'Loop through all the files in the folder and remove any file that is older than 1 year from the current date
                Dim strFileName As String
                For Each strFileName In LogFiles
                    FileCreationTime = File.GetCreationTime(strFileName)
                    If FileCreationTime.Year < dtDate.Year Then
                        If ((((dtDate.Year - FileCreationTime.Year) * 12 - FileCreationTime.Month) + dtDate.Month) > 12) Then
                            My.Computer.FileSystem.DeleteFile(strFileName)
                        End If
                    Else
                        If ((dtDate.Month - FileCreationTime.Month) > 12) Then
                            My.Computer.FileSystem.DeleteFile(strFileName)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show("RemoveOldLogFiles() Exception: " & ex.Message)
        End Try
    End Sub

End Class
