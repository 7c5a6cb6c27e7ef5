' Stand-in for the Windows Media Player ActiveX control (AxWMPLib.AxWindowsMediaPlayer and the
' WMPLib objects it hands out), which does not exist here. It renders nothing; it keeps its state:
' URL, playState, settings.volume and settings.mute.
' Rule for the end event: Ctlcontrols.play (and setting URL, as autoStart does) sets playState 3
' (playing) and raises PlayStateChange(3); one second later every item "ends": playState becomes
' 8 (media ended), PlayStateChange(8) is raised, then 1 (stopped) and PlayStateChange(1). The
' later events come on the control's thread when it has a window, else on a thread-pool thread.
' A live stream (a URL of the streaming schemes mms:// or rtsp://, as a streaming channel names it)
' has no end: it plays until it is stopped.
' Ctlcontrols.stop sets 1 and raises PlayStateChange(1) at once.
Namespace Global.AxWMPLib

    Public Class _WMPOCXEvents_PlayStateChangeEvent
        Public newState As Integer
        Public Sub New(ByVal newState As Integer)
            Me.newState = newState
        End Sub
    End Class

    Public Class AxWindowsMediaPlayer
        Inherits System.Windows.Forms.Control
        Implements System.ComponentModel.ISupportInitialize

        Public Event PlayStateChange(ByVal sender As Object, ByVal e As _WMPOCXEvents_PlayStateChangeEvent)

        Private _url As String = ""
        Private _timer As System.Threading.Timer
        Public ReadOnly Ctlcontrols As New WMPLib.IWMPControls(Me)
        Public ReadOnly settings As New WMPLib.IWMPSettings
        Public Property OcxState As System.Windows.Forms.AxHost.State
        Public ReadOnly Property playState As Integer = 0

        Public Property URL As String
            Get
                Return _url
            End Get
            Set(ByVal value As String)
                _url = value
                If value <> "" Then Ctlcontrols.play() Else Ctlcontrols.stop()
            End Set
        End Property

        Friend Sub SetState(ByVal state As Integer)
            _playState = state
            If _timer IsNot Nothing Then _timer.Dispose()
            If state = 3 And Not (_url.StartsWith("mms://") Or _url.StartsWith("rtsp://")) Then _timer = New System.Threading.Timer(AddressOf Ended, Nothing, 1000, System.Threading.Timeout.Infinite)
            RaiseEvent PlayStateChange(Me, New _WMPOCXEvents_PlayStateChangeEvent(state))
        End Sub

        Private Sub Ended(ByVal state As Object)
            If _playState <> 3 Then Return
            If IsHandleCreated Then
                BeginInvoke(New System.Action(Sub()
                                                  SetState(8)
                                                  SetState(1)
                                              End Sub))
            Else
                SetState(8)
                SetState(1)
            End If
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace Global.WMPLib

    Public Class IWMPControls
        Private ReadOnly _player As AxWMPLib.AxWindowsMediaPlayer
        Friend Sub New(ByVal player As AxWMPLib.AxWindowsMediaPlayer)
            _player = player
        End Sub
        Public Sub play()
            _player.SetState(3)
        End Sub
        Public Sub [stop]()
            _player.SetState(1)
        End Sub
    End Class

    Public Class IWMPSettings
        Public Property volume As Integer = 50
        Public Property mute As Boolean
    End Class

End Namespace
