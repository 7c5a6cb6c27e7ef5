' Stand-in for AudioSwitcher's Core Audio API (AudioSwitcher.AudioApi.CoreAudio), which works on
' Windows sound devices only. Every controller sees the same single default playback device, which
' plays nothing and keeps its state: mute and volume (0 to 100).
Namespace Global.AudioSwitcher.AudioApi.CoreAudio

    Public Class CoreAudioController
        Private Shared ReadOnly _device As New CoreAudioDevice

        Public ReadOnly Property DefaultPlaybackDevice As CoreAudioDevice
            Get
                Return _device
            End Get
        End Property
    End Class

    Public Class CoreAudioDevice
        Public ReadOnly Property IsMuted As Boolean
        Public Property Volume As Double = 100

        Public Function Mute(ByVal value As Boolean) As Boolean
            _IsMuted = value
            Return value
        End Function
    End Class

End Namespace
