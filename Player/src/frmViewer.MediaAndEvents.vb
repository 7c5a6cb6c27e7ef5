' Members of frmViewer that its other parts and the player call, and the handlers of its events.
Partial Public Class frmViewer
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both media players follow the player's sound: muted while its sound is off, else at its
    ''' volume.
    ''' </summary>
    Public Sub AudioReset()
        Try
            If myPlayer.Player Is Nothing Then Exit Sub
            wmvideo.settings.mute = Not myPlayer.Player.SoundEnabled
            wmAudio.settings.mute = Not myPlayer.Player.SoundEnabled
            wmvideo.settings.volume = CInt(myPlayer.Player.SoundVolume)
            wmAudio.settings.volume = CInt(myPlayer.Player.SoundVolume)
        Catch ex As Exception
            myLogging.LogDebug("AudioReset error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the image in the picture box; StopPlaylist hides the box, so it is shown again here.
    ''' A control first shown gets its window on the showing thread, so this runs on the viewer's.
    ''' </summary>
    Public Sub ImageStart(ByVal remotefilename As String, ByVal localfilename As String, ByVal animation As Server.PlaylistImageAnimation, ByVal animationspeed As Server.PlaylistImageAnimationSpeed)
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(Sub() ImageStart(remotefilename, localfilename, animation, animationspeed)))
            Exit Sub
        End If
        ImageUpdate(1, remotefilename, localfilename, animation, animationspeed)
        PictureBox1.Visible = True
    End Sub

    ''' <summary>
    ''' Clears the picture boxes and stops the switch to the next image.
    ''' </summary>
    Public Sub ImageStop()
        If _tmrImageSwitch IsNot Nothing Then _tmrImageSwitch.Stop()
        ImageClear()
    End Sub

    ''' <summary>
    ''' Plays the file in the video player over the whole viewer, on the viewer's thread as
    ''' ImageStart; the player starts as its URL is set.
    ''' </summary>
    Public Sub VideoStart(ByVal remotefilename As String, ByVal localfilename As String, ByVal cached As Boolean)
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(Sub() VideoStart(remotefilename, localfilename, cached)))
            Exit Sub
        End If
        AudioReset()
        wmvideo.Visible = True
        wmvideo.BringToFront()
        wmvideo.URL = localfilename
    End Sub

    Public Sub VideoStop()
        wmvideo.Ctlcontrols.stop()
        wmvideo.Visible = False
    End Sub

    ''' <summary>
    ''' Plays the file in the hidden audio player.
    ''' </summary>
    Public Sub AudioStart(ByVal remotefilename As String, ByVal localfilename As String, ByVal cached As Boolean)
        AudioReset()
        wmAudio.URL = localfilename
    End Sub

    Public Sub AudioStop()
        wmAudio.Ctlcontrols.stop()
    End Sub

    ''' <summary>
    ''' The end of an item (play state 8, media ended) starts the layer's next item on its own
    ''' thread, so the player has finished raising its events first.
    ''' </summary>
    Private Sub wmvideo_PlayStateChange(ByVal sender As Object, ByVal e As AxWMPLib._WMPOCXEvents_PlayStateChangeEvent) Handles wmvideo.PlayStateChange
        If e.newState = 8 Then NextItemOnThread(Server.AssignmentType.VideoPlaylist)
    End Sub

    Private Sub wmAudio_PlayStateChange(ByVal sender As Object, ByVal e As AxWMPLib._WMPOCXEvents_PlayStateChangeEvent) Handles wmAudio.PlayStateChange
        If e.newState = 8 Then NextItemOnThread(Server.AssignmentType.AudioPlaylist)
    End Sub

    Private Sub NextItemOnThread(ByVal _AssignmentType As Server.AssignmentType)
        Dim nextThread As New NextItemThread
        nextThread.Parent = Me
        nextThread.AssignmentType = _AssignmentType
        Dim trd As New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf nextThread.StartThread))
        trd.Start()
    End Sub

    Private Sub _tmrImageSwitch_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrImageSwitch.Elapsed
        NextItem(Server.AssignmentType.VideoPlaylist)
    End Sub

    ''' <summary>
    ''' The first time the viewer is shown it takes the size of the player's monitor.
    ''' </summary>
    Private Sub frmViewer_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        If bshown Then Exit Sub
        bshown = True
        SetFormSize()
    End Sub

    Private Sub frmViewer_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        wmvideo.Bounds = Me.ClientRectangle
    End Sub

    ''' <summary>
    ''' Closes the viewer on the thread that runs its message loop, once that thread is back in its
    ''' loop. Under Mono a thread that hides a window waits for events that only the window's own
    ''' thread receives, and a modal form ended by hiding leaves the forms it disabled disabled.
    ''' </summary>
    Private Sub CloseOnOwnThread()
        BeginInvoke(New MethodInvoker(Sub() DialogResult = DialogResult.Cancel))
    End Sub

    ''' <summary>
    ''' Stops the viewer as the Escape key does.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        If Running = True And Stopping = False Then
            myLogging.LogDebug("Stopping viewer ExitToolStripMenuItem_Click ")
            StopFromRemote()
            [Stop](False)
        End If
    End Sub

    ''' <summary>
    ''' The deferred stop, as the tray menu's Stop viewer does.
    ''' </summary>
    Private Sub _tmrStop_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrStop.Elapsed
        If Running = True And Stopping = False Then
            myLogging.LogDebug("Stopping viewer _tmrStop_Elapsed ")
            [Stop](False)
        End If
    End Sub

    ''' <summary>
    ''' Starts the schedule's ticker; its display runs on a thread of its own, in the single-threaded
    ''' apartment WPF needs.
    ''' </summary>
    Public Sub StartTicker(ByVal Schedule As clsLocalDatabase.Schedule)
        _ppTicker = New clsTicker
        _ppTicker.Schedule = Schedule
        _ppTicker.ResetProperties()
        _tTickerThread = New System.Threading.Thread(AddressOf _ppTicker.Start)
        _tTickerThread.SetApartmentState(System.Threading.ApartmentState.STA)
        _tTickerThread.IsBackground = True
        _tTickerThread.Start()
    End Sub

    ''' <summary>Plays the next item of a layer on its own thread.</summary>
    Public Class NextItemThread
        Public Parent As frmViewer
        Public AssignmentType As Server.AssignmentType

        Public Sub StartThread()
            Parent.NextItem(AssignmentType)
        End Sub
    End Class

    ''' <summary>Moves the slide show on to a slide on its own thread.</summary>
    Public Class NextSlideThread
        Public Parent As frmViewer
        Public pos As Double

        Public Sub StartThread()
            Parent.NextSlide(pos)
        End Sub
    End Class
End Class
