Imports System.Drawing
Imports System.Data.OleDb
Imports System.Threading
Imports System.IO.Ports
Imports System.Management
Imports System.Net
Imports System.Net.Sockets
Imports AxWMPLib
Imports iBell_Plus_Lib


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class fenlaLio
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components is disposed only when disposing is True, meaning a call from Dispose rather
        ' than the finalizer. The base Dispose still runs in both cases.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' Skipping this call would leave the form's own window and base resources undisposed.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'Set user list to check login
    Private ltUserList As List(Of User)

    'Declare const
    Const strMsgTerminating As String = "iBell Controller Plus is exiting."


    'Declare module-level variables

    'Variables Dim for Mobile Alarm Server
    Dim strTrafficLightImageFolderPath As String
    Dim objLicenseAndActivationInfo As LicenseAndActivationInfo

    'Variables Dim for Widgets Setup
    Dim fnt As Font

    'Hardware Variables Dim

    'Database Variables Dim

    'Bell Ringing Variables Dim
    Dim intBellPointer As Integer

    'Status Variables Dim
    Dim intOperationStatus As Integer

    'Other Variables Dim

    'Alarm Management Variables Dim
    Dim intUpdateRequestIndicator As Integer
    Dim dtSystemStartDate As Date
    Dim dtSystemEndDate As Date
    Dim dtMidnightOperationDate As Date
    Dim intDatabaseCheckingInterval As Integer
    Dim objAvailableSerialPorts As Collections.ObjectModel.ReadOnlyCollection(Of String)

#Region "Constants"
    'Constants for detecting hardware changes
    Public Const WM_DEVICECHANGE As Integer = &H219
    ''' <summary>
    ''' These are fixed Windows message codes. WM_DEVICECHANGE carries one of the DBT_ codes in
    ''' wParam, so the values must match the Windows definitions exactly.
    ''' </summary>
    Public Const DBT_DEVICEARRIVAL As Integer = &H8000
    Public Const DBT_CONFIGCHANGECANCELED As Integer = &H19
    Public Const DBT_CONFIGCHANGED As Integer = &H18
    Public Const DBT_CUSTOMEVENT As Integer = &H8006
    Public Const DBT_DEVICEQUERYREMOVE As Integer = &H8001
    Public Const DBT_DEVICEQUERYREMOVEFAILED As Integer = &H8002
    Public Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
    Public Const DBT_DEVICEREMOVEPENDING As Integer = &H8003
    Public Const DBT_DEVICETYPESPECIFIC As Integer = &H8005
    Public Const DBT_DEVNODES_CHANGED As Integer = &H7
    Public Const DBT_QUERYCHANGECONFIG As Integer = &H17
    Public Const DBT_USERDEFINED As Integer = &HFFFF
    Private Const strcstStopServerNote As String = ">> Mobile Alarm Server stopped..."
    'End constants for detecting hardware changes

    'Start const dim for Mobile Alarm Server
    Private Const strcstIP As String = "127.0.0.1"
    Private Const strcst_ControllerID As String = "iBellC0nTr0ller2o14"
    Private Const strcst_ServerID As String = "iBell@l@rmServer2o14"
    ''' <summary>
    ''' The same value, 180, is also held separately in cstintTimeoutLimit. Editing one leaves the
    ''' other unchanged.
    ''' </summary>
    Protected Const intcstMaxConnectionTime = 180
    ''' <summary>
    ''' The same limit of 3 also appears as the string strcstDefaultMaxUserLogin and inside
    ''' strcstRegisterRequest ("|3$"). Changing one does not change the others.
    ''' </summary>
    Protected Const intcstDefaultMaxUserLogin As Integer = 3
    ''' <summary>
    ''' The Info, Reply and Verification messages below are framed as Type|field|field$. "|"
    ''' separates fields and "$" ends a message, so text inside a field must not contain either
    ''' character.
    ''' </summary>
    Protected Const strcstInfo As String = "Info"
    Protected Const strcstAlarmLogin As String = "Login"
    Protected Const strcstVerification As String = "Verification"
    Protected Const strcstReply As String = "Reply"
    ''' <summary>
    ''' Login results are distinct codes. 0 means the user was recognised but has no alarm
    ''' permission, which is different from -1, a failed login.
    ''' </summary>
    Protected Const intcstLoginFailed As Integer = -1
    Protected Const intcstNoPermission As Integer = 0
    Protected Const intcstLoginSucceeded As Integer = 1

    ''' <summary>
    ''' 86400000 is 24 × 60 × 60 × 1000, one day in milliseconds. It fits in an Integer (maximum
    ''' 2,147,483,647), so it can be assigned to Timer.Interval.
    ''' </summary>
    Protected Const lngMidnightOperationMaxInterval As Long = 86400000  'Maximum interval is one day (24 hours)

    'The datastore object 

    'Start const of controller
    Protected Const strcstAlarmLoginVerified As String = "Verified"

    ''' <summary>
    ''' The maximum number of the connection allowed here.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Const strcstDefaultMaxUserLogin = "3"

    ''' <summary>
    ''' The delimiter to ease the process of SPLIT function of string
    ''' </summary>
    ''' <remarks></remarks>
    Protected Const strcstDollar As String = "$"

    ''' <summary>
    ''' The login delimiter
    ''' </summary>
    ''' <remarks></remarks>
    Protected Const strcstLoginDelimiter As String = "&"

    ''' <summary>
    ''' Inital request from the client.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Const strcstRegisterRequest As String = "Register|iBellC0nTr0ller2o14|3$"


    ''' <summary>
    ''' Request to logout from client
    ''' </summary>
    ''' <remarks></remarks>
    Protected Const strcstLogout As String = "Logout|iBellC0nTr0ller2o14|0$"

    ''' <summary>
    ''' The prefix of verification message
    ''' </summary>
    ''' <remarks></remarks>
    Protected Const strcstVerificationPrefix As String = "Verification|"

    ''' <summary>
    ''' The login text
    ''' </summary>
    ''' <remarks></remarks>
    Protected Const strcstLogin As String = "Login"

    ''' <summary>
    ''' The register request text
    ''' </summary>
    ''' <remarks></remarks>
    Protected Const strcstRegisterRequestText As String = "Register"

    ''' <summary>
    ''' The login verified text
    ''' </summary>
    ''' <remarks></remarks>
    Protected Const strcstLoginVerified As String = "Verified"

    ''' <summary>
    ''' Info text
    ''' </summary>
    ''' <remarks></remarks>
    Protected Const strcstInfoPrefix As String = "Info|"

    ''' <summary>
    ''' Unauthorised connection
    ''' </summary>
    ''' <remarks></remarks>
    Protected Const strcstUnauthorisedConnection As String = "Unauthorised connection."

    ''' <summary>
    ''' Exceed login limit
    ''' </summary>
    ''' <remarks></remarks>
    Protected Const strcstExceedLoginLimit As String = "Info|Login limit exceeded.|iBell@l@rmServer2o14$"
#End Region


    'Shared control variables
    Private Shared ID_Socket_dict As New Dictionary(Of Integer, TcpClient) 'Dictionary to maintain the ID of clients and their sockets
    ''' <summary>
    ''' All five dictionaries use the same integer connection ID as their key, so one client's state
    ''' is spread across all of them. Dictionary does not support concurrent writes, so access from
    ''' more than one thread has to be serialised.
    ''' </summary>
    Private Shared ID_Username_dict As New Dictionary(Of Integer, String) 'Dictionary to maintain the ID of clients and their username
    Private Shared ID_LoginCount_dict As New Dictionary(Of Integer, Integer) 'Dictionary to maintain the ID of clients and times login of each of them
    Private Shared ID_Verification_dict As New Dictionary(Of Integer, Boolean) 'Dictionary to maintain the ID of clients and their verification state
    Private Shared ID_ConnetionStartTime_dict As New Dictionary(Of Integer, Date)   'Dictionary to maintain the ID of clients and their connection start time
    ''' <summary>
    ''' Because it is Shared, this limit is a single value that applies to every connection.
    ''' </summary>
    Private Shared intMaxLoginNum As Integer = intcstDefaultMaxUserLogin    'Maximum user login

    'Server socket variables

    ''' <summary>
    ''' This ID is the key into the shared ID_ dictionaries above.
    ''' </summary>
    Private intConnectionID As Integer 'Connection ID

    'Connection control variables
    Private strClientData As String

    'For String Split purpose
    Private strInData As String
    ''' <summary>
    ''' Fields taken from one incoming message after it is split on "|".
    ''' </summary>
    Private intIndataUserID As Integer
    Private strarySplitedData() As String
    Private strType As String

    Private Const cstintTimeoutLimit As Integer = 180
    'End network server variables

End Class
