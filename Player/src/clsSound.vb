''' <summary>
''' Sound of the player itself; clsPlayer holds one. Sound control goes through clsPlayer's
''' SoundEnabled and SoundVolume.
''' </summary>
Public Class clsSound
End Class
