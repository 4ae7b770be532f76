' Stand-in for the Windows Media Player ActiveX control (AxWMPLib/WMPLib), a host that Mono lacks.
' It plays no sound: it writes a line to standard output for each file it is asked to play and for
' each stop, and raises PlayStateChange with newState 1 (stopped) when it is stopped or closed, and
' when a play that does not loop has run the WAV file's length times playCount.
Imports System.ComponentModel
Imports System.IO

Namespace Global.AxWMPLib

    Public Class _WMPOCXEvents_PlayStateChangeEvent
        Public newState As Integer

        Public Sub New(ByVal newState As Integer)
            Me.newState = newState
        End Sub
    End Class

    Public Class AxWindowsMediaPlayer
        Inherits Control
        Implements ISupportInitialize

        Private strURL As String = ""
        Private intPlayed As Integer
        Private WithEvents tmrPlay As New Timer
        Public ReadOnly settings As New WMPLib.WMPSettings
        Public ReadOnly Ctlcontrols As New WMPLib.WMPControls(Me)

        Public Event PlayStateChange(ByVal sender As Object, ByVal e As _WMPOCXEvents_PlayStateChangeEvent)

        Public Property OcxState As AxHost.State

        ' Setting the URL starts the play, as the control does with autoStart.
        Public Property URL As String
            Get
                Return strURL
            End Get
            Set(ByVal value As String)
                tmrPlay.Stop()
                strURL = value
                intPlayed = 0
                settings.playCount = 1
                settings.setMode("loop", False)
                Console.WriteLine("AxWindowsMediaPlayer: playing " & value)
                Dim lngLength As Long = WaveLengthMilliSec(value)
                If lngLength > 0 Then
                    tmrPlay.Interval = CInt(Math.Max(1, lngLength))
                    tmrPlay.Start()
                End If
            End Set
        End Property

        Public Sub close()
            Ctlcontrols.stop()
            strURL = ""
        End Sub

        Friend Sub StopPlay()
            tmrPlay.Stop()
            Console.WriteLine("AxWindowsMediaPlayer: stopped " & strURL)
            RaiseEvent PlayStateChange(Me, New _WMPOCXEvents_PlayStateChangeEvent(1))
        End Sub

        Private Sub tmrPlay_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrPlay.Tick
            intPlayed += 1
            If Not settings.getMode("loop") AndAlso intPlayed >= settings.playCount Then
                StopPlay()
            End If
        End Sub

        ' The play time of a WAV file from its header: the data chunk's size over the byte rate.
        Private Shared Function WaveLengthMilliSec(ByVal strFile As String) As Long
            Try
                Using objReader As New BinaryReader(File.OpenRead(strFile))
                    If New String(objReader.ReadChars(4)) <> "RIFF" Then Return 0
                    objReader.ReadBytes(8)
                    Dim intByteRate As Integer = 0
                    While objReader.BaseStream.Position + 8 <= objReader.BaseStream.Length
                        Dim strChunk As String = New String(objReader.ReadChars(4))
                        Dim intSize As Integer = objReader.ReadInt32()
                        If strChunk = "fmt " Then
                            objReader.ReadBytes(8)
                            intByteRate = objReader.ReadInt32()
                            objReader.ReadBytes(intSize - 12)
                        ElseIf strChunk = "data" Then
                            If intByteRate > 0 Then Return CLng(intSize) * 1000 \ intByteRate
                            Return 0
                        Else
                            objReader.ReadBytes(intSize)
                        End If
                    End While
                End Using
            Catch ex As Exception
            End Try
            Return 0
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace Global.WMPLib

    Public Class WMPSettings
        Public playCount As Integer = 1
        Private blnLoop As Boolean

        Public Sub setMode(ByVal strMode As String, ByVal blnValue As Boolean)
            If strMode = "loop" Then blnLoop = blnValue
        End Sub

        Public Function getMode(ByVal strMode As String) As Boolean
            Return strMode = "loop" AndAlso blnLoop
        End Function
    End Class

    Public Class WMPControls
        Private ReadOnly objPlayer As AxWMPLib.AxWindowsMediaPlayer

        Public Sub New(ByVal objOwner As AxWMPLib.AxWindowsMediaPlayer)
            objPlayer = objOwner
        End Sub

        Public Sub [stop]()
            objPlayer.StopPlay()
        End Sub
    End Class

End Namespace
