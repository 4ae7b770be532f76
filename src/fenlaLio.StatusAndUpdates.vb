' Keeps the form's picture of the relay, audio files, database and configured devices in step with
' reality, and runs the nightly rollover. The database and relay checks write the current state
' into shared form fields and, only when that state flips, call DisplayAndLogStatus, which
' compares those fields against its own Static snapshots and updates the traffic light, alarm
' warning label and status list for whatever moved. WndProc turns WM_COPYDATA messages into update
' requests for ProcessRequestForUpdate, and device arrival or removal into a relay check. A
' request that cannot run during an alarm, drill or pause stays in intUpdateRequestIndicator until
' CheckAndProcessDelayedUpdateRequest replays it. MidnightOperationTimer closes in on 23:59:59 in
' shrinking steps, then loads the next day's timetable and drill schedule.
Option Explicit On

Imports System.IO.Ports
Imports System.Data.OleDb
Imports WMPLib

Imports System.Threading                  ' for monitoring Ctrl-C exit situation

Imports System.Runtime.InteropServices    ' for minimizing to system tray

Imports System.Management        ' for Win32_SoundDevice, Win32_VideoController

Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form

#Region " Check System Status and Configuration"
    ''' <summary>
    ''' Works only from differences: each section compares the shared flags against Static snapshots
    ''' kept across calls and acts only when something changed, so frequent calls add no repeated
    ''' messages. The bell section picks a light, the database section may lower or restore it, and
    ''' the image is swapped only when the final choice differs from what is shown.
    ''' </summary>
    Private Sub DisplayAndLogStatus()
        '-----------------------------------------------------------------
        ' Procedure:
        '    DisplayAndLogStatus()
        ' Purpose:
        '   Display and log system status info
        '-----------------------------------------------------------------
        Dim strRelayMessage As String
        Dim strAudioBellMessage As String
        Dim strDataBaseMessage As String
        Dim strStartupWarningMessage As String
        Dim strAlarmWarningMessage As String
        Dim strEventLogMessage As String
        Dim strAlarmLogMessage As String

        Dim blnIsChanged As Boolean
        Dim intTrafficLightModeIndicator As Integer

        ' Trims the status list before this call adds entries; it is trimmed again at the end.
        CheckAndReduceStatusListboxSize()
        '---
        Try
            strRelayMessage = ""
            strAudioBellMessage = ""
            strDataBaseMessage = ""
            strStartupWarningMessage = ""
            strAlarmWarningMessage = ""
            strEventLogMessage = ""
            strAlarmLogMessage = ""

#Region "Local Static Variables"
            ' Static locals keep their values between calls and start at -1 or False, so the first
            ' call treats both device types as changed and runs the bell and alarm sections; the
            ' database section runs on that call only if the database is accessible.
            Static intLastBellDeviceType As Integer = -1
            Static blnLastDatabaseStatus As Boolean = False
            Static intLastAlarmDeviceType As Integer = -1
            Static intLastTrafficLightModeIndicator As Integer = -1
            Static blnLastRelayStatus As Boolean = False
            Static blnLastRingtonAudioStatus As Boolean = False
            ' The light that the bell section last gave, before any lowering for the database.
            Static intLastBellTrafficLight As Integer = -1
            Static blnLastAlarmRelayStatus As Boolean = False
#End Region

            ' Starting from the light now shown means a call in which no section changes anything
            ' leaves the image untouched.
            intTrafficLightModeIndicator = intLastTrafficLightModeIndicator

            'Check bell device and traffic light
            If (intLastBellDeviceType = intBellDeviceType) And _
                (blnLastRingtonAudioStatus = blnRingtonAudioIsAccessible) And _
                (blnLastRelayStatus = blnRelayIsConnected) Then
                blnIsChanged = False
            Else
                blnIsChanged = True
            End If

            If blnIsChanged Then     'Bell device type was changed. Reset traffic light and balloontip contents
                intLastBellDeviceType = intBellDeviceType
                blnLastRelayStatus = blnRelayIsConnected
                blnLastRingtonAudioStatus = blnRingtonAudioIsAccessible

                ' A device that can ring gives green and one that cannot gives red. Cases 2 and 3
                ' test the ringtone file afresh through CheckRingtonAudioFile rather than reading
                ' the stored flag used for change detection above.
                Select Case intBellDeviceType
                    Case 1      'Electric Bell
                        If blnRelayIsConnected Then
                            intTrafficLightModeIndicator = gcintGreen
                            btnRingOrStopBell.Enabled = True
                            strRelayMessage = "USB relay is connnected."
                            ' Clearing the alarm label here only applies when the alarm uses the
                            ' same device; the alarm section below can set it again if it also
                            ' runs in this call.
                            If intAlarmDeviceType = eAlarmDeviceType.BellType Then  ' Electric bell is the alarm device
                                lblAlarmWarning.Text = ""
                            End If
                        Else
                            intTrafficLightModeIndicator = gcintRed
                            btnRingOrStopBell.Enabled = False
                            strRelayMessage = "* USB relay is Not connnected."
                            strStartupWarningMessage = _
                            "The iBell Controller Plus is Not operational."
                        End If

                    Case 2      'Audio Speaker
                        If CheckRingtonAudioFile() Then
                            intTrafficLightModeIndicator = gcintGreen
                            btnRingOrStopBell.Enabled = True
                            strAudioBellMessage = "Audio bell Is operational."
                            If intAlarmDeviceType = eAlarmDeviceType.AudioType Then  ' Audio bell is the alarm device
                                lblAlarmWarning.Text = ""
                            End If
                        Else
                            intTrafficLightModeIndicator = gcintRed
                            btnRingOrStopBell.Enabled = False
                            strAudioBellMessage = _
                            "* Audio Bell Is Not operational."
                            strStartupWarningMessage = "* Warning: Controller Plus is Not operational."
                        End If

                    Case 3      'Bell and Audio
                        ' Relay and audio together give green and neither gives red; exactly one
                        ' of the two gives yellow with the ring button still enabled, because one
                        ' device can still ring.
                        If blnRelayIsConnected And CheckRingtonAudioFile() Then
                            intTrafficLightModeIndicator = gcintGreen
                            btnRingOrStopBell.Enabled = True
                            strRelayMessage = _
                            "Both electrical bell And audio bell are operational."
                            If intAlarmDeviceType = eAlarmDeviceType.AudioAndBellType Then  ' Electric bell & Audio bell are the alarm device
                                lblAlarmWarning.Text = ""
                            End If

                        ElseIf Not blnRelayIsConnected And Not CheckRingtonAudioFile() Then
                            intTrafficLightModeIndicator = gcintRed
                            btnRingOrStopBell.Enabled = False
                            strRelayMessage = "* USB relay is Not connnected."
                            strAudioBellMessage = "* Audio bell is Not operational."
                            strStartupWarningMessage = "* Warning: Controller Plus is Not operational."

                        ElseIf blnRelayIsConnected And Not CheckRingtonAudioFile() Then
                            intTrafficLightModeIndicator = gcintYellow
                            btnRingOrStopBell.Enabled = True
                            strRelayMessage = _
                            "USB relay is connnected. Controller Plus is partially operational."
                            strAudioBellMessage = "* Warning: Audio bell is Not operational."
                            strStartupWarningMessage = strAudioBellMessage

                        ElseIf Not blnRelayIsConnected And CheckRingtonAudioFile() Then
                            intTrafficLightModeIndicator = gcintYellow
                            btnRingOrStopBell.Enabled = True
                            strRelayMessage = _
                            "Audio bell is operational. Controller Plus is partially operational."
                            strAudioBellMessage = _
                            "* Warning: USB Relay is Not connected. Electrical bell is Not operational."
                            strStartupWarningMessage = strAudioBellMessage
                        End If

                    ' For an unknown type the indicator keeps its prior value, so the light does
                    ' not change and that prior value is what gets stored as the bell light.
                    Case Else
                        txtboxBellDevice.Text = "Unknow bell device"
                        logControllerMessageAndAddToStatusBox( _
                        "Unknown bell device: " & intBellDeviceType & _
                        vbCrLf & "Please ask your system administrator to check iBell database.")

                End Select
                ' Example: first call with the relay connected and the database up.
                ' blnLastDatabaseStatus is still False here, so green is lowered to yellow on the
                ' next line; the database section then sees False become True and restores green
                ' from this saved value.
                intLastBellTrafficLight = intTrafficLightModeIndicator
                ' Green needs the database too.
                If Not blnLastDatabaseStatus And intTrafficLightModeIndicator = gcintGreen Then intTrafficLightModeIndicator = gcintYellow

                ' Only non-empty messages reach the list, each followed by a dashed separator
                ' line.
                If strRelayMessage IsNot "" Then
                    lstboxStatus.Items.Add(strRelayMessage)
                    lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                End If

                If strAudioBellMessage IsNot "" Then
                    lstboxStatus.Items.Add(strAudioBellMessage)
                    lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                End If

                If strStartupWarningMessage IsNot "" Then
                    ' Startup warnings go to the trace log; the relay and audio messages above
                    ' went to the status list.
                    objLog.TraceLog(strStartupWarningMessage, "Controller Plus Log")
                End If

            End If

            ' Check database status
            If blnLastDatabaseStatus <> blnDatabaseIsAccessible Then
                ' Updating this snapshot also feeds the green-to-yellow rule at the end of the
                ' bell section in later calls.
                blnLastDatabaseStatus = blnDatabaseIsAccessible
                If blnDatabaseIsAccessible Then
                    strDataBaseMessage = "Database is accessible."
                    ' The light goes back to what the bell section gave.
                    intTrafficLightModeIndicator = intLastBellTrafficLight


                Else
                    ' On database loss only green is lowered; red and yellow stay as they are.
                    If intTrafficLightModeIndicator = gcintGreen Then intTrafficLightModeIndicator = gcintYellow
                    strDataBaseMessage = "* Warning: Database is Not accessible."
                    strEventLogMessage = strDataBaseMessage
                End If

                If strDataBaseMessage IsNot "" Then
                    lstboxStatus.Items.Add(strDataBaseMessage)
                    lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                End If

                If strEventLogMessage IsNot "" Then
                    ' The loss message is also passed to logControllerMessageAndAddToStatusBox,
                    ' beyond the plain list entry above.
                    logControllerMessageAndAddToStatusBox(strEventLogMessage)
                End If

            End If

            'Finally, get the final decision of traffic light mode indicator
            If intLastTrafficLightModeIndicator <> intTrafficLightModeIndicator Then
                ' The snapshot is updated before the image call, so if ChangeTrafficLightImage
                ' fails the same light is not attempted again until the choice changes.
                intLastTrafficLightModeIndicator = intTrafficLightModeIndicator
                Dim strTrafficLightImageFile As String
                strTrafficLightImageFile = ""
                ' Only the three light constants map to a file; any other value passes an empty
                ' name.
                Select Case intTrafficLightModeIndicator
                    Case gcintGreen          'Green light mode (high alert)
                        strTrafficLightImageFile = "Green_Light_vtl.bmp"

                    Case gcintYellow         'Yello light mode(low alert)
                        strTrafficLightImageFile = "Yellow_Light_vtl.bmp"

                    Case gcintRed            'Red light mode(not operational/no alerts)
                        strTrafficLightImageFile = "Red_Light_vtl.bmp"
                End Select
                ChangeTrafficLightImage(strTrafficLightImageFile)

            End If

            ' Check alarm device ( electric bell/speaker, etc.) 
            ' A bell alarm is checked again when its relay comes or goes.
            If intLastAlarmDeviceType <> intAlarmDeviceType Or (intAlarmDeviceType <> eAlarmDeviceType.AudioType And blnLastAlarmRelayStatus <> blnRelayIsConnected) Then
                intLastAlarmDeviceType = intAlarmDeviceType
                blnLastAlarmRelayStatus = blnRelayIsConnected
                ' The label is cleared and recoloured first, so each branch below only sets text
                ' on a fault and an operational result leaves it blank.
                lblAlarmWarning.Text = ""
                lblAlarmWarning.ForeColor = Color.Crimson

                'Electrical bell
                If intAlarmDeviceType = eAlarmDeviceType.BellType Then
                    If blnRelayIsConnected Then
                        strAlarmLogMessage = "Bell alarm is operational"
                    Else
                        strAlarmWarningMessage = "* Warning: Bell alarm is Not operational."
                        lblAlarmWarning.Text = "Bell Alarm Fault"
                    End If
                End If

                Dim objResult As Object

                ' The audio check runs for every alarm type, but only the AudioType and
                ' AudioAndBellType branches read its result.
                objResult = CheckAlarmAudioFile()

                ' Audio speaker 
                If intAlarmDeviceType = eAlarmDeviceType.AudioType Then
                    ' Result codes are matched against the gint constants; a value matching none
                    ' leaves both messages empty and the label blank.
                    Select Case objResult
                        Case gintAudioReady
                            strAlarmLogMessage = "Audio alarm is operational"
                        Case gintNoAudioFolder
                            strAlarmLogMessage = "* Warning: Audio alarm is Not operational."
                            strAlarmWarningMessage = strAlarmLogMessage
                            lblAlarmWarning.Text = "Audio Alarm Fault"
                        Case gintNoFireAlarmAudio
                            strAlarmLogMessage = "* Warning: Fire audio alarm is Not operational."
                            strAlarmWarningMessage = strAlarmLogMessage
                            lblAlarmWarning.Text = "Fire Audio Alarm Fault"
                        Case gintNoLockdownAudio
                            strAlarmLogMessage = "* Warning: Lockdown audio alarm is Not operational."
                            strAlarmWarningMessage = strAlarmLogMessage
                            lblAlarmWarning.Text = "Lockdown Audio Alarm Fault"
                        Case gintNoFireAndLockdownAudio
                            strAlarmLogMessage = "* Warning: Fire and Lockdown audio alarms are Not operational."
                            strAlarmWarningMessage = strAlarmLogMessage
                            lblAlarmWarning.Text = "Audio Alarm Fault"
                    End Select
                End If

                ' Alarm or Alarm & Bell
                If intAlarmDeviceType = eAlarmDeviceType.AudioAndBellType Then
                    ' Each relay/audio combination gets its own message and label. Only the fully
                    ' operational case writes to the Alarm Log here, because the fault cases reach
                    ' it through strAlarmWarningMessage below.
                    If objResult = gintAudioReady And blnRelayIsConnected Then
                        strAlarmLogMessage = "Alarm is operational"
                        objLog.TraceLog(strAlarmLogMessage, "Alarm Log")
                    ElseIf objResult <> gintAudioReady And blnRelayIsConnected Then
                        strAlarmLogMessage = "Warning: Audio alarm is Not operational"
                        strAlarmWarningMessage = strAlarmLogMessage
                        lblAlarmWarning.Text = "Audio Alarm Fault"
                    ElseIf objResult = gintAudioReady And Not blnRelayIsConnected Then
                        strAlarmLogMessage = "Warning: Bell alarm is Not operational"
                        strAlarmWarningMessage = strAlarmLogMessage
                        lblAlarmWarning.Text = "Bell Alarm Fault"
                    ElseIf objResult <> gintAudioReady And Not blnRelayIsConnected Then
                        strAlarmLogMessage = "Warning: Alarm is Not operational"
                        strAlarmWarningMessage = strAlarmLogMessage
                        lblAlarmWarning.Text = "Alarm Fault"
                    End If
                End If

                If strAlarmLogMessage IsNot "" Then
                    lstboxStatus.Items.Add(strAlarmLogMessage)
                    lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
                End If

                If strAlarmWarningMessage IsNot "" Then
                    objLog.TraceLog(strAlarmWarningMessage, "Alarm Log")
                End If

            End If

            'Reduce status listbox size if necessary
            CheckAndReduceStatusListboxSize()
        Catch ex As Exception
            ' An exception abandons the remaining sections for this call; snapshots already
            ' updated stay updated, so their sections do not rerun until the inputs change again.
            objLog.TraceLog(" DisplayAndLogStatus () Exception: " & ex.Message, "Controller Plus Log")
        End Try

    End Sub

#End Region


#Region "Check System Status"


    ''' <summary>
    ''' Asks objSystemInfo.CheckDatabase and publishes the answer in the shared
    ''' blnDatabaseIsAccessible. DisplayAndLogStatus is called only when the answer differs from the
    ''' previous call's, tracked by a Static copy separate from the one inside DisplayAndLogStatus.
    ''' </summary>
    Public Function CheckDatabaseConnection() As Boolean
        '-----------------------------------------------------------------
        ' Function:
        '     CheckDatabaseConnection()
        ' Purpose:
        '     Check database and provide status info as a boolean value.
        ' In:
        ' Out:
        '     None
        ' Return:
        '     True:   Database is OK
        '     False:   Problems with iBell database
        '-----------------------------------------------------------------
        Static blnLastDatabaseStatus As Boolean = False

        Try
            If objSystemInfo.CheckDatabase() Then                   'Database is accessible
                blnDatabaseIsAccessible = True

            Else
                blnDatabaseIsAccessible = False

            End If

            If blnLastDatabaseStatus <> blnDatabaseIsAccessible Then
                blnLastDatabaseStatus = blnDatabaseIsAccessible
                DisplayAndLogStatus()
            End If
        Catch ex As Exception
            ' On an exception the flag drops to False, but neither the Static copy nor the status
            ' display is updated; instead the database timer restarts at 5000 ms so the check
            ' returns in five seconds.
            blnDatabaseIsAccessible = False

            Dim strMessage As String
            strMessage = "* iBell database Exception: " & ex.Message
            lstboxStatus.Items.Add(strMessage)
            lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
            lstboxStatus.Items.Add("Please check database and " & vbCrLf & _
            "make sure the table exists and is closed.")
            lstboxStatus.Items.Add("---------------------------------------------------------------------------------")
            CheckAndReduceStatusListboxSize()
            objLog.TraceLog(strMessage, "Controller Plus Log")
            objLog.TraceLog("Please check database and " & vbCrLf & _
            "make sure the table exists and is closed.", "Controller Plus Log")

            intDatabaseCheckingInterval = 5000
            DatabaseCheckingTimer.Interval = intDatabaseCheckingInterval
            DatabaseCheckingTimer.Start()

        End Try

        Return blnDatabaseIsAccessible

    End Function

    ''' <summary>
    ''' The relay counts as present when its configured port name appears in the serial port names
    ''' the system reports; the name must match an entry exactly, including letter case.
    ''' </summary>
    Private Function CheckRelayConnection() As Boolean
        '-----------------------------------------------------------------
        ' Function:
        '     CheckRelayConnection()
        ' Purpose:
        '     Check USB relay connection and display the connection
        '     status if it is changed.
        '     Update blnRelayIsConnected when USB (port name is updated on
        '     DB if necessary) relay is connected or disconnected.
        ' In:
        ' Out:
        ' Return:     
        '-----------------------------------------------------------------
        Static blnLastRelayStatus As Boolean = False
        Dim blnRelayCurrentStatus As Boolean = False

        Try
            objAvailableSerialPorts = My.Computer.Ports.SerialPortNames
            blnRelayCurrentStatus = CBool(objAvailableSerialPorts.Contains(spRelaySerialPort.PortName))
            ' Only a change is acted on. blnRelayIsConnected is set before DisplayAndLogStatus
            ' because that method reads it. The Static copy starts False, so while the port stays
            ' absent from the first call on, the shared flag is never written here.
            If blnLastRelayStatus <> blnRelayCurrentStatus Then
                blnRelayIsConnected = blnRelayCurrentStatus
                DisplayAndLogStatus()
                blnLastRelayStatus = blnRelayCurrentStatus
            End If
        Catch ex As Exception
            objLog.TraceLog(" CheckRelayConnection() Exception: " & ex.Message, "Controller Plus Log")
        End Try
        ' Returns the current reading whether or not it changed, and False after an exception.
        Return blnRelayCurrentStatus
    End Function

    ''' <summary>
    ''' Polls the relay and re-arms itself at 50000 ms while it is connected and 10000 ms while it
    ''' is not, so a missing relay is checked five times as often. An exception before the restart
    ''' leaves the timer stopped until something such as UpdateSystemData starts it again.
    ''' </summary>
    Private Sub RelayCheckingTimer_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) _
        Handles RelayCheckingTimer.Tick
        Try
            ' Stopping first keeps a slow check from overlapping the next tick and lets the new
            ' interval take effect from the restart.
            RelayCheckingTimer.Stop()
            If CheckRelayConnection() Then
                RelayCheckingTimer.Interval = 50000
            Else
                RelayCheckingTimer.Interval = 10000
                ' The balloon warning is skipped only when the bell device is audio-only.
                If Not intBellDeviceType = eBellDeviceType.AudioBellType Then
                    ShowStatusInBalloontip(True, _
                    "USB Relay is not connected. Electrical bell is not operational")
                End If


            End If

            RelayCheckingTimer.Start()
        Catch ex As Exception
            objLog.TraceLog(" RelayCheckingTimer_Tick() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    ''' <summary>
    ''' Reloads settings through objSystemInfo.RetrieveSystemData and applies only what differs from
    ''' the running values: relay port, bell device type, alarm device type and mobile alarm flag,
    ''' then refreshes the status display. Returns True both after applying and after postponing for
    ''' a running alarm or drill, and False only on an exception.
    ''' </summary>
    Private Function UpdateSystemData() As Boolean
        '-----------------------------------------------------------------
        ' Function:
        '     UpdateSystemData()
        ' Purpose:
        '   To check the system settings stored in the database and
        '   take action if the relay port, bell/alarm device type are changed.
        ' In:
        '     None
        ' Out:
        '     None
        ' Return:
        ' Note:
        '-----------------------------------------------------------------
        Dim strPortName As String
        Dim intNewBellDeviceType As Integer
        Dim intNewAlarmDeviceType As Integer
        Dim strMsg As String

        Try

            ' While an alarm or drill runs nothing is reloaded, so ports and device types keep
            ' their current values.
            If blnAlarmIsRunning Or blnDrillIsRunning Then
                logControllerMessageAndAddToStatusBox( _
                "An Alarm/Drill is running. Updating system info is postponed.")

            Else
                objSystemInfo.RetrieveSystemData()      'Update SystemData Class

                ' Check & update relay port name
                strPortName = objSystemInfo.SystemData.RelayPort
                ' Names are compared ignoring case, so a change in letter case alone is not
                ' applied.
                If strPortName.ToLower() = spRelaySerialPort.PortName.ToLower() Then
                    'log is omitted.
                Else
                    spRelaySerialPort.PortName = strPortName
                    strMsg = "The relay port name is changed to " & spRelaySerialPort.PortName
                    logControllerMessageAndAddToStatusBox(strMsg)
                End If

                'Check and update bell device type
                intNewBellDeviceType = objSystemInfo.SystemData.BellDeviceType
                If intBellDeviceType <> intNewBellDeviceType Then
                    intBellDeviceType = intNewBellDeviceType
                    ' Types 1 and 3 use the relay, so polling restarts at 2000 ms for a quick
                    ' first check; type 2 stops polling and refreshes the ringtone audio flag
                    ' instead.
                    Select Case intBellDeviceType
                        Case 1
                            txtboxBellDevice.Text = "Electric Bell"
                            RelayCheckingTimer.Interval = 2000
                            RelayCheckingTimer.Start()

                        Case 2
                            txtboxBellDevice.Text = "Audio Speaker"
                            RelayCheckingTimer.Stop()
                            blnRingtonAudioIsAccessible = CheckRingtonAudioFile()

                        Case 3
                            txtboxBellDevice.Text = "Bell & Speaker"
                            RelayCheckingTimer.Interval = 2000
                            RelayCheckingTimer.Start()

                        ' An unknown type is still stored in intBellDeviceType, so
                        ' DisplayAndLogStatus below also reports it.
                        Case Else
                            txtboxBellDevice.Text = "* Error: Unknow bell device type"
                            objLog.TraceLog("* Error: Unknow bell device type", "Alarm Log")
                            logControllerMessageAndAddToStatusBox( _
                            "* Error: Unknown bell device type: " & intBellDeviceType & _
                            vbCrLf & "Please ask your system administrator to check the database.")

                    End Select

                    logControllerMessageAndAddToStatusBox( _
                    "The bell device was updated to " & txtboxBellDevice.Text)
                End If


                'Check & update alarm device type
                intNewAlarmDeviceType = objSystemInfo.SystemData.AlarmDeviceType
                If intAlarmDeviceType <> intNewAlarmDeviceType Then
                    ' The shared type is stored before ConfigureAlarmAndDrill and the list reload
                    ' run, so both see the new value.
                    intAlarmDeviceType = intNewAlarmDeviceType

                    ConfigureAlarmAndDrill()

                    'Update alarm name list
                    LoadAlarmDataByDeviceTypeAndSetNameList(True)

                    Select Case intAlarmDeviceType
                        Case eAlarmDeviceType.BellType
                            txtboxAlarmDevice.Text = "Electric Bell"

                        Case eAlarmDeviceType.AudioType
                            txtboxAlarmDevice.Text = "Audio Speaker"

                        Case eAlarmDeviceType.AudioAndBellType
                            txtboxAlarmDevice.Text = "Bell & Speaker"

                        Case Else
                            txtboxAlarmDevice.Text = "* Error: Unknow alarm device type"
                            objLog.TraceLog("* Error: Unknow alarm device type", "Alarm Log")
                            logControllerMessageAndAddToStatusBox( _
                            "* Error: Unknown alarm device type: " & intAlarmDeviceType & _
                            vbCrLf & "Please ask your system administrator to check the database.")

                    End Select

                    logControllerMessageAndAddToStatusBox( _
                    "The alam and drill options are updated with " & txtboxAlarmDevice.Text & " device type.")
                End If

                ' Called every time, so device changes made above are compared against
                ' DisplayAndLogStatus's snapshots in this same pass.
                DisplayAndLogStatus()

                'Process mobile alarm
                Dim varNewSettingForMobileAlarm As Object
                varNewSettingForMobileAlarm = objSystemInfo.SystemData.SetMobileAlarm
                ' SetMobileAlarm is held as Object and compared late-bound with the Boolean;
                ' ProcessMobileAlarmSetting runs only when the setting changed.
                If blnIsMobileAlarmSet <> varNewSettingForMobileAlarm Then
                    blnIsMobileAlarmSet = CBool(varNewSettingForMobileAlarm)
                    ProcessMobileAlarmSetting(blnIsMobileAlarmSet)
                End If


            End If

            Return True

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* UpdateSystemData() Exception: " & ex.Message)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Handles two messages itself and passes every other message to the base form; WM_COPYDATA and
    ''' any WM_DEVICECHANGE, whatever its wParam, do not reach MyBase.WndProc.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        '-----------------------------------------------------------------
        ' Procedure:
        '     WndProc()
        ' Purpose:
        '     Intercept WM_COPYDATA windows message sent from iBell_Setup_Plus.
        '     Process the update request: 
        ' In:
        '     Parent class
        ' Out:
        '     None
        ' Return:
        '     None
        ' Note:
        '-----------------------------------------------------------------
        Dim intTypeCode As Integer
        Dim pastedData As CopyData

        Try
            If m.Msg = WM_COPYDATA Then
                pastedData = DirectCast(m.GetLParam(GetType(CopyData)), CopyData)
                ' The request code is the structure's cbData field itself, not data read through
                ' its pointer.
                intTypeCode = CInt(pastedData.cbData)
                ProcessRequestForUpdate(intTypeCode)    'Process the update request

            ElseIf m.Msg = WM_DEVICECHANGE Then         'Check if any serial port is changed
                ' Both arrival and complete removal trigger a relay check, since the relay port
                ' can appear or vanish either way.
                If m.WParam.ToInt32 = DBT_DEVICEARRIVAL Then
                    CheckRelayConnection()
                ElseIf m.WParam.ToInt32 = DBT_DEVICEREMOVECOMPLETE Then
                    CheckRelayConnection()
                End If

            Else
                MyBase.WndProc(m)
            End If
        Catch ex As Exception
            objLog.ModelessDisplayAndLog(" WndProc() Exception: " & ex.Message, "Controller Plus Log")
        End Try

    End Sub

    ''' <summary>
    ''' Stores the code before trying and clears it to 0 only when an update succeeds, so a
    ''' postponed or failed request stays pending for CheckAndProcessDelayedUpdateRequest. Only one
    ''' request is kept; a new code overwrites an older pending one.
    ''' </summary>
    Private Sub ProcessRequestForUpdate(ByVal intCode As Integer)
        '-----------------------------------------------------------------
        ' Procedure:
        '     ProcessRequestForUpdate()
        ' Purpose:
        '     Process the update request. 
        ' In:
        '     intCode:  Data type code
        ' Out:
        '     None
        ' Return:
        '     None
        ' Note:
        '-----------------------------------------------------------------

        Dim strStatusMessage As String

        'Save request for delayed update
        intUpdateRequestIndicator = intCode

        Try
            strStatusMessage = ""

            ' Codes 1, 3, 4 and 5 are handled; any other code leaves the indicator set and logs an
            ' empty message.
            Select Case intCode
                Case 1                          '  1 =  Set Today's bell timetable
                    ' A paused timetable postpones this update just as a running alarm or drill
                    ' does.
                    If blnBellTimetableIsPaused Then
                        strStatusMessage = _
                        "Class bell timetable is paused. Updating today's bell timetable is postponed."
                    ElseIf blnAlarmIsRunning Or blnDrillIsRunning Then
                        strStatusMessage = "An alarm/drill is running. Updating today's bell timetable is postponed."
                    Else
                        If SetupBellTimetableAndTimer(Today) Then
                            strStatusMessage = "Today's bell timetable is updated as requested"
                            intUpdateRequestIndicator = 0
                        End If
                    End If


                ' System data updates also wait while the drill schedule is paused, not only
                ' during an alarm or drill.
                Case 5                          '  5 = set Alarm type
                    If blnDrillScheduleIsPaused Then
                        strStatusMessage = "Drill schedule is paused. Updating system info is postponed."
                    ElseIf blnAlarmIsRunning Or blnDrillIsRunning Then
                        strStatusMessage = "An alarm/drill is running.  Updating system info is postponed."
                    Else
                        logControllerMessageAndAddToStatusBox("Updating system info as requested.")
                        If UpdateSystemData() Then             'Update bell/alarm/drill settings
                            strStatusMessage = "System info is updated as requested."
                            intUpdateRequestIndicator = 0
                        End If
                    End If


                Case 3                          '  3 = Set this alarm type info
                    If blnAlarmIsRunning Or blnDrillIsRunning Then
                        strStatusMessage = "An alarm/drill is running. Alarm update is postponed."
                    Else
                        logControllerMessageAndAddToStatusBox("Updating alarm data is as requested.")
                        If LoadAlarmDataByDeviceTypeAndSetNameList(False) Then
                            strStatusMessage = "Alarm settings are updated as requested."
                            objLog.TraceLog(strStatusMessage, "Alarm Log")
                            intUpdateRequestIndicator = 0
                        End If
                    End If


                Case 4                          ' 4 = Set Drill Schedule type
                    If blnDrillScheduleIsPaused Then
                        strStatusMessage = "Drill schedule is paused. Drill updateis postponed."
                    ElseIf blnAlarmIsRunning Or blnDrillIsRunning Then
                        strStatusMessage = "An alarm/drill is running. Drill update is postponed."
                    Else
                        ' Success enables the drill pause button. No drills for today disables it
                        ' and leaves the indicator set, so this request is tried again on every
                        ' replay.
                        If LoadDayDrillScheduleAndSetupTimer(Today, False) Then         'Update Today's drill
                            intUpdateRequestIndicator = 0
                            strStatusMessage = "Drill data is updated as requested."

                            If btnPauseOrResumeDrillSchedule.Enabled Then
                            Else
                                btnPauseOrResumeDrillSchedule.Enabled = True
                            End If

                        Else
                            strStatusMessage = "Updating drill data as requested: No alarm drills today."

                            If btnPauseOrResumeDrillSchedule.Enabled Then
                                btnPauseOrResumeDrillSchedule.Enabled = False
                            Else
                            End If

                        End If

                    End If
            End Select

            ' Logged whatever the outcome, including an empty message when the load in case 1, 3
            ' or 5 returned False.
            logControllerMessageAndAddToStatusBox(strStatusMessage)

        Catch ex As Exception
            objLog.TraceLog("* ProcessRequestForUpdate() Exception: " & ex.Message, "Controller Plus Log")
        End Try
    End Sub

    ''' <summary>
    ''' Replays the pending code through ProcessRequestForUpdate, which applies the same
    ''' postponement rules and clears it on success; 0 means nothing is pending.
    ''' </summary>
    Private Sub CheckAndProcessDelayedUpdateRequest()
        If intUpdateRequestIndicator <> 0 Then
            ProcessRequestForUpdate(intUpdateRequestIndicator)
        End If
    End Sub

#End Region

#Region " Midnight Operations"


    ''' <summary>
    ''' Runs the day rollover just before midnight. While more than 10 s remain it only re-arms for
    ''' two seconds short of 23:59:59 and exits. Example: a tick at 23:00:00 leaves 3599 s, sets
    ''' 3597000 ms and fires at 23:59:57; 2 s then remain, so the work runs and the next interval is
    ''' 86399000 ms, about a day later.
    ''' </summary>
    Private Sub MidnightOperationTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles MidnightOperationTimer.Tick
        Dim strMessage As String = ""
        Dim dtNextDay As Date
        Dim lngIntervalSeconds As Long = 1000

        Try
            ' Stopped first so the new interval counts from this moment.
            MidnightOperationTimer.Stop()   'Stop the timer

            Dim tsIntervalUntilMidnight As TimeSpan
            ' Both times are built from whole seconds only, so their difference is a whole number
            ' of seconds.
            Dim dt2359 As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
            Dim dtNow As DateTime = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second)

            tsIntervalUntilMidnight = dt2359.Subtract(dtNow)

            If tsIntervalUntilMidnight.TotalSeconds > 10 Then
                ' Here the variable holds seconds and is scaled to milliseconds on the next line;
                ' the other branches already hold milliseconds, which the later CInt uses as is.
                ' The largest case, 86397 s, gives 86397000 ms, well inside Integer range.
                lngIntervalSeconds = CLng(tsIntervalUntilMidnight.TotalSeconds - 2)
                MidnightOperationTimer.Interval = CInt(lngIntervalSeconds * 1000)
                MidnightOperationTimer.Start()
                Exit Sub
            ElseIf tsIntervalUntilMidnight.TotalSeconds < 5 Then
                lngIntervalSeconds = 86399 * 1000
            Else
                ' With 5 to 10 s remaining, inclusive, lngMidnightOperationMaxInterval is used
                ' directly as milliseconds.
                lngIntervalSeconds = lngMidnightOperationMaxInterval
            End If

            MidnightOperationTimer.Interval = CInt(lngIntervalSeconds)
            ' Re-armed before the day's work, so an exception in that work does not stop future
            ' ticks.
            MidnightOperationTimer.Start()      'Renew the interval and restart the timer

            ' The tick is aimed to land before midnight, so Today plus one day is the coming day.
            dtNextDay = Today.AddDays(1)        'This is the date of tomorrow.

            txtboxDate.Text = dtNextDay.ToString("D")         'update date text  

            ' A running alarm skips all loading for tomorrow; the date text and timer have already
            ' been updated.
            If blnAlarmIsRunning Then       'If alarm is running, skip today's operation
                Exit Sub
            End If

            '------------Optional action to resume operations of pausing
            AutoResumeDrillScheduleAndBellTimetable()
            '------ Load momorrow's timetable  ---
            strMessage = "Loading bell timetable and drill schedule by midnight."

            ' A failed load shows a warning balloon and marks the database inaccessible directly,
            ' without going through CheckDatabaseConnection.
            If SetupBellTimetableAndTimer(dtNextDay) Then         'Update tomorrow's timetable
                strMessage = _
                "The bell timetable on " & dtNextDay.ToShortDateString & " is loaded."
                blnTomorrowSettingsIsLoaded = True

            Else        'An unlikely error in database has occurred
                strMessage = _
                "* MidnightOperationTimer_Tick() Error: Loading bell timetable on " & _
                dtNextDay.ToShortDateString & " failed." & _
                vbCrLf & "* Please check iBell database."

                iBellControllerIcon.BalloonTipIcon = ToolTipIcon.Warning
                iBellControllerIcon.BalloonTipTitle = "iBell Warning"
                iBellControllerIcon.BalloonTipText = "Loading bell timetable on " & _
                dtNextDay.ToShortDateString & " failed."
                iBellControllerIcon.ShowBalloonTip(4000 * 86400)
                blnDatabaseIsAccessible = False

            End If

            logControllerMessageAndAddToStatusBox(strMessage)  'Log info/warning message

            '------ Load momorrows's drill schedule  ---
            strMessage = "Loading drill schedule on " & dtNextDay.ToShortDateString

            ' A False result is reported as no drills, with no separate error message.
            If LoadDayDrillScheduleAndSetupTimer(dtNextDay, False) Then
                strMessage = "The drill schedule on " & dtNextDay.ToShortDateString & " is loaded."

            Else
                strMessage = "No alarm drills on " & dtNextDay.ToShortDateString

            End If

            ' Records the date on which this rollover ran, which is still the day before the
            ' loaded settings take effect.
            dtMidnightOperationDate = Today
            logControllerMessageAndAddToStatusBox(strMessage)  'Log info/warning message

            CheckAlarmUserConnectionTimeout()           'Check alarm user connectio timeout
            ' Log file management is given tomorrow's date.
            objLog.ManageSystemLogfiles(dtNextDay)      'Purge system logfiles

        Catch ex As Exception
            logControllerMessageAndAddToStatusBox("* MidnightOperationTimer_Tick() Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Resumes whatever is paused by clicking its pause/resume button through PerformClick, so the
    ''' buttons' own Click handlers do the work. Paused state is read from the button caption, so
    ''' these literals must match the captions the buttons show while paused.
    ''' </summary>
    Private Sub AutoResumeDrillScheduleAndBellTimetable()
        Try

            ' Returns at once while an alarm runs, leaving paused schedules paused.
            If blnAlarmIsRunning Then
                Exit Sub
            Else
                Dim strMsg1 As String
                Dim strMsg2 As String
                strMsg1 = "Drill schedule is resumed at midnight."
                strMsg2 = "Class bell timetable is resumed at midnight."

                If btnPauseOrResumeDrillSchedule.Text = "Resume Drill Schedule" Then
                    btnPauseOrResumeDrillSchedule.PerformClick()
                    logControllerMessageAndAddToStatusBox(strMsg1)
                End If

                If btnPauseOrResumeTimetable.Text = "Resume Bell Timetable" Then
                    btnPauseOrResumeTimetable.PerformClick()
                    logControllerMessageAndAddToStatusBox(strMsg2)
                End If
            End If


        Catch ex As Exception
            logControllerMessageAndAddToStatusBox(" AutoResumeDrillScheduleAndBellTimetable() Exception: " & ex.Message)
        End Try

    End Sub


#End Region

End Class
