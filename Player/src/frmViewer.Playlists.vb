' Starts and stops each kind of scheduled content on the viewer form: video and audio playlists, a
' TV signal, a ticker and streaming video. StartPlaylist resets the item index, wakes the monitor,
' starts the first item whose file is present and stores the following item in NextPlaylistItem.
' For video playlists it then calls SendStartCOM, which writes hex byte signals to a serial port.
' StopPlaylist tears down the media for one type, can clear that type's playlist state, and
' restarts the energy-save timer once the video, TV, ticker and streaming layers are all idle.
' Both methods share the per-type PlaylistItemIndex, CurrentPlaylist and CurrentPlaylistItems with
' the item helpers at the end.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Partial Public Class frmViewer
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs when PowerPoint moves to another slide. It starts a new thread that runs
    ''' NextSlideThread.StartThread with this form and the current show position, so the handler
    ''' returns at once. No thread starts while the viewer is stopping or PowerPoint is under manual
    ''' control.
    ''' </summary>
    Private Sub myPowerPoint_SlideShowNextSlide(ByVal Wn As Microsoft.Office.Interop.PowerPoint.SlideShowWindow)
        Try
            myLogging.LogDebug("PowerPoint Slideshow next slide " & Wn.View.CurrentShowPosition)
            If Not myViewer Is Nothing Then
                If Not myViewer.Stopping And Not PowerPointManualOperation Then
                    Dim nextSlideJob As New NextSlideThread
                    nextSlideJob.Parent = Me
                    nextSlideJob.pos = Wn.View.CurrentShowPosition
                    Dim tPowerPointNextSlide As New System.Threading.Thread(AddressOf nextSlideJob.StartThread)
                    tPowerPointNextSlide.Start()
                End If
            End If
        Catch ex As Exception
        End Try
        ' This block runs even when the first block failed. It releases the slide show window's
        ' COM wrapper. The second collect and wait pass reclaims objects whose finalizers only ran
        ' during the first pass.
        Try
            Runtime.InteropServices.Marshal.ReleaseComObject(Wn)
            Wn = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' For the two playlist types, the caller must already have filled CurrentPlaylistItems for
    ''' this type. Any failure is rethrown as a new exception whose message starts with "Failed to
    ''' start playlist:".
    ''' </summary>
    Public Sub StartPlaylist(ByVal _AssignmentType As Server.AssignmentType, Schedule As clsLocalDatabase.Schedule)
        Try
            myLogging.LogDebug("StartPlaylist: " & Schedule.Name)
            If myPlayer Is Nothing Then
                Exit Sub
            End If
            ' Returns silently, starting nothing, if the video, TV, ticker or streaming layer has
            ' not been created yet.
            If VideoLayer Is Nothing Or TelevisionLayer Is Nothing Or TickerLayer Is Nothing Or MMSLayer Is Nothing Then
                Exit Sub
            End If
            ' Resetting the index to 0 makes NextItemObject ask for index 1 when it precomputes
            ' the following item.
            If _AssignmentType = Server.AssignmentType.VideoPlaylist Or _AssignmentType = Server.AssignmentType.AudioPlaylist Then
                PlaylistItemIndex(_AssignmentType) = 0
            End If
            ' The energy-save timer is stopped while content plays. StopPlaylist starts it again
            ' once every layer has no playlist left.
            _tmrMonitorEnergy.Stop()
            If Not myUI Is Nothing Then
                myUI.TurnMonitorOn()
            End If
            Select Case _AssignmentType
                Case Server.AssignmentType.VideoPlaylist
                    Dim _PlaylistItemDetail As clsLocalDatabase.PlaylistItemDetail = FirstPlaylistItem(_AssignmentType)
                    If Not _PlaylistItemDetail Is Nothing Then
                        If Not PictureBoxLogo.Image Is Nothing Then
                            PictureBoxLogo.Visible = True
                        End If
                        ' The looping flag depends on the first item: PowerPointLoopUntilStopped
                        ' decides whether it keeps playing until stopped.
                        Dim IsLooping As Boolean = PowerPointLoopUntilStopped(_PlaylistItemDetail)
                        StartPlaylistItem(_AssignmentType, _PlaylistItemDetail, IsLooping)
                        NextPlaylistItem(_AssignmentType) = NextItemObject(_AssignmentType)
                    Else
                        ' No present file in the list: the playlist is stopped with its state
                        ' cleared. The early exit also skips usage logging, serial signals and the
                        ' start event.
                        StopPlaylist(_AssignmentType, True)
                        Exit Sub
                    End If
                Case Server.AssignmentType.AudioPlaylist
                    Dim _PlaylistItemDetail As clsLocalDatabase.PlaylistItemDetail = FirstPlaylistItem(_AssignmentType)
                    If Not _PlaylistItemDetail Is Nothing Then
                        StartPlaylistItem(_AssignmentType, _PlaylistItemDetail, False)
                        NextPlaylistItem(_AssignmentType) = NextItemObject(_AssignmentType)
                    Else
                        StopPlaylist(_AssignmentType, True)
                        Exit Sub
                    End If
                ' Ready is cleared before the TV form starts. The start runs through the
                ' delegate's BeginInvoke, so this method does not wait for it to finish.
                Case Server.AssignmentType.VideoSignal
                    myViewer._pptv.Ready = False
                    Dim sdel As New frmTV.StartDel(AddressOf myViewer._pptv.Start)
                    sdel.BeginInvoke(Schedule, Nothing, Nothing)
                Case Server.AssignmentType.Ticker
                    StartTicker(Schedule)
                Case Server.AssignmentType.StreamingVideo
                    Dim sdel As New frmMMS.PlaylistDel(AddressOf myViewer._ppmms.MMSStart)
                    sdel.BeginInvoke(Schedule, Nothing, Nothing)
            End Select
            ' Only streaming, ticker and TV starts are written to the usage log here, each with
            ' its own description such as "Channel " plus the TV channel.
            If Not myPlayer Is Nothing Then
                If Not myPlayer.Player Is Nothing Then
                    If myPlayer.Player.LogUsage Then
                        Select Case _AssignmentType
                            Case Server.AssignmentType.StreamingVideo
                                myLogging.UsageStart(Schedule.Name, _AssignmentType, "Streaming video " & Schedule.MMSChannel)
                            Case Server.AssignmentType.Ticker
                                myLogging.UsageStart(Schedule.Name, _AssignmentType, "Ticker " & Schedule.Name)
                            Case Server.AssignmentType.VideoSignal
                                myLogging.UsageStart(Schedule.Name, _AssignmentType, "Channel " & Schedule.TVChannel)
                        End Select
                    End If
                End If
            End If
            ' Serial start signals go out only for video playlists. Schedule.PlaylistID may be a
            ' single ID or a "+"-joined list, as parsed by SendStartCOM.
            If _AssignmentType = Server.AssignmentType.VideoPlaylist Then
                If Not myPlayer.Player Is Nothing Then
                    SendStartCOM(Schedule.PlaylistID)
                End If
            End If
            ' A failure writing the event log is ignored, so it cannot turn a playlist that has
            ' started into a reported failure.
            Try
                Select Case _AssignmentType
                    Case Server.AssignmentType.VideoPlaylist
                        myLogging.LogEvent("[Video] Playlist " & Schedule.Name & " started", EventLogEntryType.Information)
                    Case Server.AssignmentType.AudioPlaylist
                        myLogging.LogEvent("[Audio] Playlist " & Schedule.Name & " started", EventLogEntryType.Information)
                End Select
            Catch
            End Try
        Catch ex As Exception
            Throw New Exception("Failed to start playlist: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The message is a list of hex bytes separated by spaces. For example, "AA 01 FF" becomes the
    ''' three bytes 170, 1 and 255 through CByte("&amp;H..."). The port is opened for this one write
    ''' and closed by the Using block.
    ''' </summary>
    Private Sub sendCOMSignal(ByVal comport As String, ByVal message As String, ByVal wait As Double)
        ' Because of On Error Resume Next, a bad token, a busy port or a missing port does not
        ' throw to the caller. Execution simply goes on to the next statement, so the callers'
        ' Catch blocks never see these errors.
        On Error Resume Next
        Using sComPort As SerialPort = My.Computer.Ports.OpenSerialPort(comport)
            sComPort.BaudRate = My.Settings.SerialPortBaudRate
            Dim lines() As String = message.Split(" "c)
            Dim data(0 To lines.Length - 1) As Byte
            For i As Integer = LBound(lines) To UBound(lines)
                data(i) = CByte("&H" & lines(i))
            Next
            sComPort.Write(data, 0, data.Length)
        End Using
        ' The wait blocks the calling thread after the bytes are sent. CInt rounds the Double
        ' wait, so 1.5 ms becomes 2.
        If wait > 0 Then
            myLogging.LogDebug("Communication wait " & wait & " ms. ")
            System.Threading.Thread.Sleep(CInt(wait))
        End If
    End Sub
    ''' <summary>
    ''' Uses the same hex-byte encoding as sendCOMSignal, but over a TCP connection opened by the
    ''' TcpClient constructor. There is no local error handling, so connect, parse and write errors
    ''' reach the caller.
    ''' </summary>
    Private Sub sendTCPSignal(ByVal tcphost As String, ByVal tcpport As Integer, ByVal message As String, ByVal wait As Double)
        Dim TcpClientSocket As New TcpClient(tcphost, tcpport)
        Dim lines() As String = message.Split(" "c)
        Dim data(0 To lines.Length - 1) As Byte
        For i As Integer = LBound(lines) To UBound(lines)
            data(i) = CByte("&H" & lines(i))
        Next
        Dim networkStream As NetworkStream = TcpClientSocket.GetStream()
        networkStream.Write(data, 0, data.Length)
        networkStream.Close()
        TcpClientSocket.Close()
        If wait > 0 Then
            myLogging.LogDebug("Communication wait " & wait & " ms. ")
            System.Threading.Thread.Sleep(CInt(wait))
        End If
    End Sub

    ''' <summary>
    ''' Sends the begin signal and then the source signal for each local playlist that matches
    ''' playlistid, each followed by the configured wait. Settings on the playlist win; the player's
    ''' settings are used only when that playlist does not send signals.
    ''' </summary>
    Public Sub SendStartCOM(ByVal playlistid As String)
        Try
            ' If the player sends signals but has no COM port set, "COM1" is written into the
            ' player's settings, and later sends use it.
            If myPlayer.Player.PlaylistSendSignals Then
                If (myPlayer.Player.PlaylistSignalCOMPort & "") = "" Then
                    myPlayer.Player.PlaylistSignalCOMPort = "COM1"
                End If
            End If
            For Each playlist As Server.Playlist In myLocalDatabase.Playlists
                Dim ThisPlaylist As Boolean = False
                ' In a "+"-delimited list, a DBID matches only when it is wrapped in plus signs.
                ' For example, "+3+7+" matches DBIDs 3 and 7, but not 37.
                If playlistid.Contains("+") Then
                    If playlistid.Contains("+" & playlist.DBID & "+") Then
                        ThisPlaylist = True
                    End If
                Else
                    ' A single ID is compared as a number. A value that is not numeric makes CDbl
                    ' throw, the outer Catch swallows it, and no signals are sent.
                    If CDbl(playlistid) = playlist.DBID Then
                        ThisPlaylist = True
                    End If
                End If
                If ThisPlaylist Then
                    If playlist.PlaylistSendSignals Then
                        ' An empty COM port on the playlist is replaced by "COM1" on that playlist
                        ' object itself.
                        If (playlist.PlaylistSignalCOMPort & "") = "" Then
                            playlist.PlaylistSignalCOMPort = "COM1"
                        End If
                        If (playlist.PlaylistSignalBegin & "") <> "" Then
                            ' Each send has its own Try, so a failed begin signal is only logged
                            ' and the source signal is still tried.
                            Try
                                myLogging.LogDebug("Send begin signal (playlist) to serial port: " & playlist.PlaylistSignalBegin)
                                sendCOMSignal(playlist.PlaylistSignalCOMPort, playlist.PlaylistSignalBegin & "", playlist.PlaylistSignalWait)
                            Catch ex As Exception
                                myLogging.LogDebug("Error on sending: " & ex.Message)
                            End Try
                        End If
                        If playlist.PlaylistSignalSource & "" <> "" Then
                            Try
                                myLogging.LogDebug("Send source (playlist) to serial port: " & playlist.PlaylistSignalSource)
                                sendCOMSignal(playlist.PlaylistSignalCOMPort, playlist.PlaylistSignalSource & "", playlist.PlaylistSignalWait)
                            Catch ex As Exception
                                myLogging.LogDebug("Error on sending: " & ex.Message)
                            End Try
                        End If
                    Else
                        ' This branch falls back to the player's own settings when the matched
                        ' playlist does not send signals itself.
                        If myPlayer.Player.PlaylistSendSignals Then
                            If (myPlayer.Player.PlaylistSignalBegin & "") <> "" Then
                                Try
                                    myLogging.LogDebug("Send begin signal (player) to serial port: " & myPlayer.Player.PlaylistSignalBegin)
                                    sendCOMSignal(myPlayer.Player.PlaylistSignalCOMPort, myPlayer.Player.PlaylistSignalBegin & "", myPlayer.Player.PlaylistSignalWait)
                                Catch ex As Exception
                                    myLogging.LogDebug("Error on sending: " & ex.Message)
                                End Try
                            End If
                            If myPlayer.Player.PlaylistSignalSource & "" <> "" Then
                                Try
                                    myLogging.LogDebug("Send source (player) to serial port: " & myPlayer.Player.PlaylistSignalSource)
                                    sendCOMSignal(myPlayer.Player.PlaylistSignalCOMPort, myPlayer.Player.PlaylistSignalSource & "", myPlayer.Player.PlaylistSignalWait)
                                Catch ex As Exception
                                    myLogging.LogDebug("Error on sending: " & ex.Message)
                                End Try
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors SendStartCOM, with the same ID matching and the same "COM1" default, but sends only
    ''' the end signal. The playlist's own settings take precedence over the player's.
    ''' </summary>
    Public Sub SendStopCOM(ByVal playlistid As String)
        Try
            If myPlayer.Player.PlaylistSendSignals Then
                If (myPlayer.Player.PlaylistSignalCOMPort & "") = "" Then
                    myPlayer.Player.PlaylistSignalCOMPort = "COM1"
                End If
            End If
            For Each playlist As Server.Playlist In myLocalDatabase.Playlists
                Dim ThisPlaylist As Boolean = False
                If playlistid.Contains("+") Then
                    If playlistid.Contains("+" & playlist.DBID & "+") Then
                        ThisPlaylist = True
                    End If
                Else
                    If CDbl(playlistid) = playlist.DBID Then
                        ThisPlaylist = True
                    End If
                End If
                If ThisPlaylist Then
                    If playlist.PlaylistSendSignals Then
                        If (playlist.PlaylistSignalCOMPort & "") = "" Then
                            playlist.PlaylistSignalCOMPort = "COM1"
                        End If
                        If (playlist.PlaylistSignalEnd & "") <> "" Then
                            Try
                                myLogging.LogDebug("Send end signal (playlist) to serial port: " & playlist.PlaylistSignalEnd)
                                sendCOMSignal(playlist.PlaylistSignalCOMPort, playlist.PlaylistSignalEnd & "", playlist.PlaylistSignalWait)
                            Catch ex As Exception
                                myLogging.LogDebug("Error on sending: " & ex.Message)
                            End Try
                        End If
                    Else
                        If myPlayer.Player.PlaylistSendSignals Then
                            If (myPlayer.Player.PlaylistSignalEnd & "") <> "" Then
                                Try
                                    myLogging.LogDebug("Send end signal (player) to serial port: " & myPlayer.Player.PlaylistSignalEnd)
                                    sendCOMSignal(myPlayer.Player.PlaylistSignalCOMPort, myPlayer.Player.PlaylistSignalEnd & "", myPlayer.Player.PlaylistSignalWait)
                                Catch ex As Exception
                                    myLogging.LogDebug("Error on sending: " & ex.Message)
                                End Try
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' _StoppingPlaylist stays True for the whole teardown and is reset in Finally, even when an
    ''' exception is rethrown. When ClearPlaylistInfo is False, the media stops but the index, the
    ''' item lists and the layer's playlist are kept.
    ''' </summary>
    Public Sub StopPlaylist(ByVal _AssignmentType As Server.AssignmentType, ByVal ClearPlaylistInfo As Boolean)
        Try
            _StoppingPlaylist = True
            myLogging.LogDebug("StopPlaylist " & _AssignmentType.ToString())
            ' A failure hiding the two picture boxes does not stop the rest of the teardown.
            Try
                PictureBox1.Visible = False
                PictureBox2.Visible = False
            Catch
            End Try
            Select Case _AssignmentType
                Case Server.AssignmentType.VideoPlaylist
                    ImageStop()
                    VideoStop()
                    ClosePowerPointSlideShows()
                    ClosePowerPointPresentations()
                    PictureBoxLogo.Visible = False
                    If ClearPlaylistInfo Then
                        PlaylistItemIndex(_AssignmentType) = 0
                        myLogging.LogDebug("Set CurrentPlaylist StopPlaylist")
                        CurrentPlaylist(_AssignmentType) = Nothing
                        CurrentPlaylistItems(_AssignmentType) = Nothing
                        If Not VideoLayer Is Nothing Then
                            VideoLayer.Playlist = Nothing
                        End If
                    End If
                    ' The video scheduler is set to check every 1000 ms after a stop. The audio,
                    ' ticker, TV and streaming schedulers are set to 3000 ms.
                    VideoLayer.Scheduler.TimerInterval = 1000
                Case Server.AssignmentType.AudioPlaylist
                    AudioStop()
                    If ClearPlaylistInfo Then
                        PlaylistItemIndex(_AssignmentType) = 0
                        myLogging.LogDebug("Set CurrentPlaylist StopPlaylist")
                        CurrentPlaylist(_AssignmentType) = Nothing
                        CurrentPlaylistItems(_AssignmentType) = Nothing
                        If Not AudioLayer Is Nothing Then
                            AudioLayer.Playlist = Nothing
                        End If
                    End If
                    AudioLayer.Scheduler.TimerInterval = 3000
                Case Server.AssignmentType.Ticker
                    ' The ticker reference is cleared only when a ticker thread reference exists.
                    If Not _tTickerThread Is Nothing Then
                        If Not _ppTicker Is Nothing Then
                            myLogging.LogDebug("ppTicker Ticker stop frmviewer.StopPlaylist")
                            _ppTicker.Stop()
                        End If
                        _ppTicker = Nothing
                    End If
                    If ClearPlaylistInfo Then
                        If Not TickerLayer Is Nothing Then
                            TickerLayer.Playlist = Nothing
                        End If
                    End If
                    TickerLayer.Scheduler.TimerInterval = 3000
                Case Server.AssignmentType.VideoSignal
                    If Not _pptv Is Nothing Then
                        _pptv.Stop()
                    End If
                    If ClearPlaylistInfo Then
                        If Not TelevisionLayer Is Nothing Then
                            TelevisionLayer.Playlist = Nothing
                        End If
                    End If
                    TelevisionLayer.Scheduler.TimerInterval = 3000
                Case Server.AssignmentType.StreamingVideo
                    If Not _ppmms Is Nothing Then
                        _ppmms.Stop()
                    End If
                    If ClearPlaylistInfo Then
                        If Not MMSLayer Is Nothing Then
                            MMSLayer.Playlist = Nothing
                        End If
                    End If
                    MMSLayer.Scheduler.TimerInterval = 3000
            End Select
            If Not myPlayer Is Nothing Then
                If Not myPlayer.Player Is Nothing Then
                    If myPlayer.Player.LogUsage Then
                        myLogging.UsageStop(_AssignmentType)
                    End If
                End If
            End If
            ' The energy-save timer starts only when all four layers exist, none of them has a
            ' playlist, and the player has energy-save mode enabled. The audio layer is not part
            ' of this check.
            If Not VideoLayer Is Nothing And Not TelevisionLayer Is Nothing And Not TickerLayer Is Nothing And Not MMSLayer Is Nothing Then
                If VideoLayer.Playlist Is Nothing And TelevisionLayer.Playlist Is Nothing And TickerLayer.Playlist Is Nothing And MMSLayer.Playlist Is Nothing Then
                    If Not myPlayer Is Nothing Then
                        If Not myPlayer.Player Is Nothing Then
                            If myPlayer.Player.MonitorEnergySaveMode Then
                                _tmrMonitorEnergy.Start()
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
            _StoppingPlaylist = False
        End Try
    End Sub
    ''' <summary>
    ''' Reads as an empty string when no ticker is running. Setting it with no ticker running is
    ''' silently ignored.
    ''' </summary>
    Public Property TickerText() As String
        Get
            If _ppTicker Is Nothing Then
                Return ""
            Else
                Return _ppTicker.TickerText
            End If
        End Get
        Set(ByVal value As String)
            If Not _ppTicker Is Nothing Then
                _ppTicker.TickerText = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the first item whose file is present, or Nothing when the list is empty or no file
    ''' is found. Each missing file before that item is logged as an error. For example, with
    ''' [missing, present, present] one error is logged and the second item is returned.
    ''' </summary>
    Private Function FirstPlaylistItem(ByVal _AssignmentType As Server.AssignmentType) As clsLocalDatabase.PlaylistItemDetail
        If CurrentPlaylistItems(_AssignmentType).Count > 0 Then
            For Each ItemObj As clsLocalDatabase.PlaylistItemDetail In CurrentPlaylistItems(_AssignmentType)
                If Not ItemObj.Present Then
                    myLogging.LogEvent("Could not locate file " & ItemObj.RemoteFilename, EventLogEntryType.Error)
                End If
                If ItemObj.Present Then
                    Return ItemObj
                End If
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Counts the items whose files are present, while holding a lock on the item list. An empty
    ''' list gives 0; a list with two of three files present gives 2.
    ''' </summary>
    Private Function PlaylistItemPresentCount(ByVal _AssignmentType As Server.AssignmentType) As Double
        PlaylistItemPresentCount = 0
        SyncLock CurrentPlaylistItems(_AssignmentType)
            If CurrentPlaylistItems(_AssignmentType).Count > 0 Then
                Dim ic As Double = 0
                For Each cpi As clsLocalDatabase.PlaylistItemDetail In CurrentPlaylistItems(_AssignmentType)
                    If cpi.Present Then
                        ic = ic + 1
                    End If
                Next
                Return ic
            End If
        End SyncLock
    End Function
    ''' <summary>
    ''' Returns Nothing while the form is stopping, and also when the lookup throws, for example
    ''' when the list is Nothing. Otherwise it asks the two-argument overload for the item at the
    ''' current index plus one.
    ''' </summary>
    Private Function NextItemObject(ByVal _AssignmentType As Server.AssignmentType) As clsLocalDatabase.PlaylistItemDetail
        Try
            If Stopping Then Return Nothing
            Return NextItemObject(_AssignmentType, PlaylistItemIndex(_AssignmentType) + 1)
        Catch
            Return Nothing
        End Try
    End Function
End Class
