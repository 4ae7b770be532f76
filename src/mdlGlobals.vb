''' <summary>
''' Public constants shared across the program: version and trial-period settings, table and
''' stored-procedure names, result field and parameter names, reader column ordinals, window-message
''' and device-event codes for relay detection, operation-state codes, traffic-light image names and
''' colour codes, millisecond timing values, alarm texts and audio-folder status codes.
''' WM_EASYUSB_DEVICE_DETECT is derived as one above WM_EASYUSB_INT. Several constants repeat the
''' same value under different names, such as the device arrival and removal codes. Joining
''' gcEXECUTE_ and gcspGetSystemInfo gives the same command text that
''' clsSystemInfo.RetrieveSystemData writes out literally.
''' </summary>
Public Module mdlGlobals

    'version control
    'Version 1.0 First release
    '**********************************************************    
    '**********************************************************
    ' Global Constants
    '**********************************************************
    '**********************************************************

    ' Constans for version control
    Public Const gcstrVersion As String = "drameLio Plus v2.0"
    Public Const strTrialEndDate As String = "31/12/2012"

    ' Constans for licence
    Public Const gcintControllerLicencedCode = 1591954

    ' Constans for default data protection 
    Public Const gcintMaxDaysOfTrial As Integer = 150
    Public Const gcintMinDaysOfTrial As Integer = 10

    ' Constants for drameLio Log Files.
    Public Const gcstrLogPath As String = "C:\BellControllerLog"

    ' Constants for drameLio Data Base
    Public Const gcstrDbError As String = "drameLio Controller DB Error"

    ' Constants for SQL Query
    Public Const gcEXECUTE_ = "EXECUTE "
    Public Const gcintZero = 0
    ' Table Names
    Public Const gcstrSpecificDayOddTblName As String = "SpecificDayOdd"
    Public Const gcstrSpecificDayEvenTblName As String = "SpecificDayEven"
    Public Const gcstrSystemInfoTblName As String = "SystemInfo"
    Public Const gcstrUserAccountTblName As String = "UserAccount"
    ' Stored procedures
    Public Const gcspGetRowInSpecificDayOdd = "spGetRowInSpecificDayOdd"
    Public Const gcspGetBellStringInSpecificDayOdd = "spGetBellStringInSpecificDayOdd"
    Public Const gcspUpdateSettingsAdoptedInSpecificDayOdd = _
                                                "spUpdateSettingsAdoptedInSpecificDayOdd"
    Public Const gcspGetRowInSpecificDayEven = "spGetRowInSpecificDayEven"
    Public Const gcspGetBellStringInSpecificDayEven = "spGetBellStringInSpecificDayEven"
    Public Const gcspUpdateSettingsAdoptedInSpecificDayEven = _
                                                "spUpdateSettingsAdoptedInSpecificDayEven"
    Public Const gcspGetSystemInfo = "spGetSystemInfo"
    ' Operation texts
    Public Const gcstrRingBell As String = "Ring Bell"
    Public Const gcstrStopBell As String = "Stop Bell"
    Public Const gcstrPauseBellTimetable As String = "Pause Bell Timetable"
    Public Const gcstrResumeBellTimetable As String = "Resume Bell Timetable"
    Public Const gcstrPauseDrillSchedule As String = "Pause Drill Schedule"
    Public Const gcstrResumeDrillSchedule As String = "Resume Drill Schedule"
    Public Const gcstrFireAlarmApplied As String = "* Fire alarm applied"
    Public Const gcstrLockdownAlarmApplied As String = "* Lockdown alarm applied"
    Public Const gcstrAllClearApplied As String = "All-Clear applied"
    'Field names of spGetRowInBellTimetable stored procedure
    Public Const gcstrDayNo = "Day_No"
    Public Const gcstrBellPointer = "Bell_Pointer"
    Public Const gcstrBelldate = "Bell_Date"
    Public Const gcstrBellSettings = "Bell_Settings"
    Public Const gcstrSettingsAdopted = "Settings_Adopted"
    ' Parmameters name of spUpdateBellTimetableState stored procedure
    Public Const gcstrInDayNo = "inDayNo"
    Public Const gcstrInYearNo = "inYearNo"
    Public Const gcstrInSettingsAdopted = "inSettingsAdopted"
    Public Const gcstrInUpdateDate = "inUpdateDate"
    ' DataReader Retrieve Data Column No
    Public Const gcintBellPointerColumnNo = 5
    Public Const gcintBellStringColumnNo = 6
    Public Const gcintBellAdoptedColumnNo = 7

    ' EasyUSB device detection
    Public Const WM_COPYDATA = &H4A
    Public Const WM_USER = &H400
    Public Const WM_EASYUSB_INT = &H464 '// EasyUSB define
    Public Const WM_EASYUSB_DEVICE_DETECT = (WM_EASYUSB_INT + 1)
    Public Const INVALID_HANDLE_VALUE = -1
    Public Const EasyUSB_DEVICE_ARRIVAL = 3
    Public Const USB_Relay_Plug_In = 3
    Public Const EasyUSB_DEVICE_REMOVE = 0
    Public Const USB_Relay_Plug_Out = 0

    ' Constants for Database ID in System Info
    Public Const gclngNull As Long = -1

    ' Constants for Opertion State
    Public Const gcintOperationIsStandby = 17
    Public Const gcintNoDatabaseConnection = 18
    Public Const gcintNoBellDeviceConnection = 19
  Public Const gcintUpdateBellSettingsFailed = 20

    ' Constants for Image files of traffic light
    Public Const gcstrTraficLightImagePath As String = _
                                                       "C:\School-Bell-System-package\Images\"
    Public Const gcstrRedLightFileName As String = "Red_Light_vtl.bmp"
    Public Const gcstrGreenLightFileName As String = "Green_Light_vtl.bmp"
    Public Const gcstrYellowLightFileName As String = "Yellow_Light_vtl.bmp"
    Public Const gcintRed As Integer = 1
    Public Const gcintYellow As Integer = 2
    Public Const gcintGreen As Integer = 3

    ' Constants for LED Light
    Public Const gcintLedD7 As Integer = 6
    Public Const gcintLedD8 As Integer = 7

    ' Constants for Relay devcie status of C++6.0 dll
    Public Const gcintRelayDeviceArrival As Integer = 3
    Public Const gcintRelayDeviceRemoval As Integer = 0

    ' Events attached to Relay Device
    Public Const gcintEVT_CHECK_KEY As Integer = &H100

    ' Common Numeric Constants 
    Public Const gcintNULL As Integer = 0
    Public Const gcintZeor As Integer = 0
    Public Const gcintDelaySec As Integer = 1
    Public Const gcintNegativeOne As Integer = -1
    Public Const gcint60 As Integer = 60
    Public Const gcint50 As Integer = 50
    Public Const gcint1K As Integer = 1000
    Public Const gcint3K6 As Integer = 3600
    Public Const gcint50K As Integer = 50000
    Public Const gcint60K As Integer = 60000
    Public Const gclng60KMilliseconds As Long = 60000

    ' Constants for changing bell pointer and reset operation state
    Public Const gcintCrossLastSec As Integer = 1
    Public Const gcstrDayLastSec As String = " 11:59:59 PM"
    Public Const gcstrSecondUpdateTime As String = " 7:58:00 AM"

    ' Timing range
    Public Const gcintBeforeRelayPluginChecking As Integer = 10000 ' 10 Seconds
    Public Const gcintAfterRelayPluginChecking As Integer = 50000 ' 50 Seconds
    Public Const gcint4K As Integer = 4000
    Public Const gcint5K As Integer = 5000
    Public Const gcint9K As Integer = 9000
    Public Const gcint10K As Integer = 10000
    Public Const gcint20K As Integer = 20000
    Public Const gcint120K As Integer = 120000

    ' Constant for ResumeBellTimetable sub
    Public Const gcint10SecIntervalForResumeTimetable As Integer = 10
    Public Const gcint5SecIntervalForResumeTimetable As Integer = 5

    ' Alarm Name
    Public Const gcstrFireText As String = "Fire"
    Public Const gcstrX_FireText As String = "X Fire"
    Public Const gcstrLockdownText As String = "Lockdown"
    Public Const gcstrX_LockdownText As String = "X Lockdown"

    ' Constants for the Error Message of Audio Folder
    Public Const gintAudioReady As Integer = 0
    Public Const gintNoAudioFolder As Integer = 1
    Public Const gintNoFireAlarmAudio As Integer = 2
    Public Const gintNoLockdownAudio As Integer = 3
    Public Const gintNoFireAndLockdownAudio As Integer = 4
    Public Const gintNoAudioRington As Integer = 5

End Module
