''' <summary>
''' The streaming video window: plays the schedule's channel (MMSChannel) in its media player,
''' over the whole display (MMSMode Full) or at the schedule's place in the viewer (Manual).
''' </summary>
Public Class frmMMS
    ''' <summary>The schedule playing, Nothing while stopped.</summary>
    Private _schedule As clsLocalDatabase.Schedule

    Public Delegate Sub PlaylistDel(ByVal value As clsLocalDatabase.Schedule)

    ''' <summary>
    ''' The form's window belongs to the viewer's thread: callers on other threads hand the work to
    ''' it, here and in Stop.
    ''' </summary>
    Public Sub MMSStart(ByVal value As clsLocalDatabase.Schedule)
        If InvokeRequired Then
            BeginInvoke(New PlaylistDel(AddressOf MMSStart), value)
            Exit Sub
        End If
        myLogging.LogDebug("Start frmMMS " & value.MMSChannel)
        _schedule = value
        Select Case value.MMSMode
            Case Server.MMSMode.Full
                Me.Bounds = New Rectangle(ScreenXmin, ScreenYmin, ScreenXmax, ScreenYmax)
            Case Server.MMSMode.Manual
                ' As for TV, MMSLeft and MMSTop are offsets from the viewer window's position.
                Me.Bounds = New Rectangle(myViewer.Left + value.MMSLeft, myViewer.Top + value.MMSTop, value.MMSWidth, value.MMSHeight)
        End Select
        wmStream.settings.mute = Not myPlayer.Player.SoundEnabled
        wmStream.settings.volume = CInt(myPlayer.Player.SoundVolume)
        Me.TopMost = True
        Me.Visible = True
        Me.BringToFront()
        wmStream.URL = value.MMSChannel
    End Sub

    Public Sub [Stop]()
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf [Stop]))
            Exit Sub
        End If
        _schedule = Nothing
        wmStream.Ctlcontrols.stop()
        Me.Visible = False
    End Sub

    ''' <summary>
    ''' True when the schedule asks for another channel or place than the one playing; False while
    ''' nothing plays yet.
    ''' </summary>
    Public Function IsDifferent(ByVal value As clsLocalDatabase.Schedule) As Boolean
        Dim playing As clsLocalDatabase.Schedule = _schedule
        If playing Is Nothing Then Return False
        Return value.MMSChannel <> playing.MMSChannel OrElse value.MMSMode <> playing.MMSMode OrElse
            value.MMSLeft <> playing.MMSLeft OrElse value.MMSTop <> playing.MMSTop OrElse
            value.MMSWidth <> playing.MMSWidth OrElse value.MMSHeight <> playing.MMSHeight
    End Function
End Class
