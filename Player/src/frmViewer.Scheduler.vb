' Runs the timed schedule for one playback layer of the viewer. A one-shot timer refreshes the
' local playlist data, compares the current and next scheduled playlists with what the matching
' layer holds, and then starts, restarts, stops or updates that layer. For video and audio
' playlists, StartPlaylist also builds the item collection and launches a low-priority background
' thread that copies the files. The tick, StartPlaylist, StopPlaylist and Dispose all share that
' thread handle and the Downloading flag. The layer type comes from the constructor, and Dispose
' must be called to halt both the timer and any copy thread.
#Region "Imports"

Imports ValneRio.IPoint.Server
Imports Wid = System.Windows.Interop.WindowInteropHelper

Imports System.IO
Imports System.Threading

Imports AxLTMMLib
Imports Hook

Imports AudioSwitcher.AudioApi
Imports AudioSwitcher.AudioApi.CoreAudio
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Security.Principal

Imports System.Windows.Forms.Integration
Imports System.Windows


#End Region 'Imports

Partial Public Class frmViewer
    Inherits System.Windows.Forms.Form

#Region "Schedule"

    Partial Public Class clsScheduler

#Region "Variables"

        ''' <summary>
        ''' One-shot timer, because AutoReset is False: each Elapsed tick runs the schedule check
        ''' once, and the handler's Finally block starts it again. The wait between checks is
        ''' therefore counted from the end of the previous check. Dispose sets it to Nothing, which
        ''' the Finally block tests before restarting.
        ''' </summary>
        Private WithEvents _tmrPlaylists As System.Timers.Timer
        ''' <summary>
        ''' Thread copying the files of the video or audio playlist started last. Each such start
        ''' replaces it, and any stop, restart or Dispose aborts it.
        ''' </summary>
        Private _DownloadThread As Thread
        ''' <summary>
        ''' Set True by this class right after a copy thread is launched and False when that thread
        ''' is aborted; the public Downloading property lets other code read or overwrite it.
        ''' </summary>
        Private _Downloading As Boolean = False

        Private _StartedSince As Date = Date.UtcNow
#End Region

#Region "Setup"

        Public Property Downloading() As Boolean
            Get
                Return _Downloading
            End Get
            Set(ByVal value As Boolean)
                _Downloading = value
            End Set
        End Property

        ''' <summary>
        ''' Stores the layer type this instance schedules and arms the first check 5 seconds out;
        ''' every later check uses the 1-second interval set at the end of each tick. The timer is
        ''' already running when the constructor returns, and a tick that finds myViewer still
        ''' Nothing simply exits and re-arms.
        ''' </summary>
        Public Sub New(ByVal AssignmentType As AssignmentType)
            Me._AssignmentType = AssignmentType

            _tmrPlaylists = New System.Timers.Timer()
            With _tmrPlaylists
                ' Without AutoReset the timer fires once per Start; the tick handler calls Start
                ' again in its Finally block.
                .AutoReset = False
                .Interval = 5000
                .Enabled = True
                .Start()
            End With
        End Sub

        ''' <summary>
        ''' Tears down the copy thread first, then the timer. Clearing the timer field also stops a
        ''' tick that is already running from re-arming it, since its Finally block only restarts a
        ''' non-Nothing timer. Any exception during teardown is swallowed, and a second call finds
        ''' both fields Nothing and does nothing.
        ''' </summary>
        Public Sub Dispose()
            Try
                If Not _DownloadThread Is Nothing Then
                    _DownloadThread.Abort()
                    _DownloadThread = Nothing
                End If

                If Not _tmrPlaylists Is Nothing Then
                    _tmrPlaylists.Enabled = False
                    _tmrPlaylists.Stop()
                    _tmrPlaylists.Dispose()
                    _tmrPlaylists = Nothing
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Reads or changes the wait before the next tick. A System.Timers.Timer restarts its count
        ''' when Interval changes while it is running, and every tick's Finally block resets the
        ''' value to 1000 ms. A value set here therefore lasts for one wait only: setting 30000
        ''' while waiting delays the next check by 30 s, and checks then return to every second.
        ''' </summary>
        Public Property TimerInterval() As Double
            Get
                Return _tmrPlaylists.Interval
            End Get
            Set(ByVal value As Double)
                _tmrPlaylists.Interval = value
            End Set
        End Property

#End Region

#Region "Schedule"

        ''' <summary>
        ''' Runs on a thread-pool thread, as System.Timers.Timer does without a synchronizing
        ''' object. Each tick first refreshes the schedule, then works in three stages. It hands an
        ''' already-due next playlist to the layer. It then reconciles the layer with the current
        ''' playlist: stop when the window has passed, start or restart when the playlist differs,
        ''' otherwise copy the schedule's fields onto it. When nothing is current, it stops the
        ''' layer. Failures are logged, and Finally re-arms the timer on every exit path.
        ''' </summary>
        Private Sub _tmrPlaylists_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrPlaylists.Elapsed
            ' Static, so it keeps its value across ticks of this instance. It holds the ID of the
            ' last current video playlist, with "-1" meaning none. Once the schedule empties, it
            ' drives a single stop notice and is then reset, so later empty ticks send nothing.
            Static LastPlaylistID As String = "-1"

            ' Only the video-playlist scheduler writes this trace, and only when advanced logging
            ' is on.
            If AdvancedLogging() And _AssignmentType = AssignmentType.VideoPlaylist Then myLogging.LogDebug("_tmrPlaylists_Elapsed 1 " & _tmrPlaylists.Interval.ToString)
            Try
                ' Exit Sub still passes through Finally, so the timer keeps polling every second
                ' until the viewer exists.
                If myViewer Is Nothing Then
                    Exit Sub
                End If

                ' Refreshing first means the current and next schedules read below come from the
                ' latest local data for this layer type.
                myLocalDatabase.RefreshPlaylists(_AssignmentType)

                ' Either schedule may be Nothing, and each stage below checks for that before use.
                Dim CurrentPlaylist As clsLocalDatabase.Schedule = myLocalDatabase(_AssignmentType)
                Dim NextPlaylist As clsLocalDatabase.Schedule = myLocalDatabase.NextPlaylist(_AssignmentType)

                ' Only the video scheduler records the ID, because only its no-current branch
                ' sends the stop notice.
                If _AssignmentType = AssignmentType.VideoPlaylist AndAlso Not CurrentPlaylist Is Nothing Then
                    LastPlaylistID = CurrentPlaylist.PlaylistID
                End If

                If _AssignmentType = AssignmentType.VideoPlaylist Then
                    If Not myViewer Is Nothing Then
                        If Not myViewer.VideoLayer Is Nothing Then
                            ' Called on every video tick, before any playlist is compared or
                            ' started.
                            myViewer.VideoLayer.KillPowerPoint()
                        End If
                    End If
                End If

                ' A next playlist whose start time has passed is only queued on the layer as
                ' NextPlaylist; nothing here starts it, and an idle layer just triggers another
                ' refresh. Example: next TimeFrom 10:00, Now 10:00:01, layer playing playlist 7
                ' while next is 8, so 8 is queued and the data refreshed again.
                If Not NextPlaylist Is Nothing Then
                    If NextPlaylist.TimeFrom <= Now Then
                        If Not myViewer Is Nothing Then
                            Select Case _AssignmentType
                                Case AssignmentType.VideoPlaylist
                                    If Not myViewer.VideoLayer Is Nothing Then
                                        If myViewer.VideoLayer.Playlist Is Nothing Then
                                            myLocalDatabase.RefreshPlaylists(_AssignmentType)
                                        Else
                                            If myViewer.VideoLayer.Playlist.PlaylistID <> NextPlaylist.PlaylistID Then
                                                ' Assigned as the layer's NextPlaylist only when it
                                                ' differs from what the layer plays, so a playlist
                                                ' already running is never queued again.
                                                myViewer.VideoLayer.NextPlaylist = NextPlaylist
                                                myLocalDatabase.RefreshPlaylists(_AssignmentType)
                                            End If
                                        End If
                                    End If
                                ' The audio, ticker, video signal and streaming cases repeat the
                                ' video logic against their own layers.
                                Case AssignmentType.AudioPlaylist
                                    If Not myViewer.AudioLayer Is Nothing Then
                                        If myViewer.AudioLayer.Playlist Is Nothing Then
                                            myLocalDatabase.RefreshPlaylists(_AssignmentType)
                                        Else
                                            If myViewer.AudioLayer.Playlist.PlaylistID <> NextPlaylist.PlaylistID Then
                                                myViewer.AudioLayer.NextPlaylist = NextPlaylist
                                                myLocalDatabase.RefreshPlaylists(_AssignmentType)
                                            End If
                                        End If
                                    End If
                                Case AssignmentType.Ticker
                                    If Not myViewer.TickerLayer Is Nothing Then
                                        If myViewer.TickerLayer.Playlist Is Nothing Then
                                            myLocalDatabase.RefreshPlaylists(_AssignmentType)
                                        Else
                                            If myViewer.TickerLayer.Playlist.PlaylistID <> NextPlaylist.PlaylistID Then
                                                myViewer.TickerLayer.NextPlaylist = NextPlaylist
                                                myLocalDatabase.RefreshPlaylists(_AssignmentType)
                                            End If
                                        End If
                                    End If
                                Case AssignmentType.VideoSignal
                                    If Not myViewer.TelevisionLayer Is Nothing Then
                                        If myViewer.TelevisionLayer.Playlist Is Nothing Then
                                            myLocalDatabase.RefreshPlaylists(_AssignmentType)
                                        Else
                                            If myViewer.TelevisionLayer.Playlist.PlaylistID <> NextPlaylist.PlaylistID Then
                                                myViewer.TelevisionLayer.NextPlaylist = NextPlaylist
                                                myLocalDatabase.RefreshPlaylists(_AssignmentType)
                                            End If
                                        End If
                                    End If
                                Case AssignmentType.StreamingVideo
                                    If Not myViewer.MMSLayer Is Nothing Then
                                        If myViewer.MMSLayer.Playlist Is Nothing Then
                                            myLocalDatabase.RefreshPlaylists(_AssignmentType)
                                        Else
                                            If myViewer.MMSLayer.Playlist.PlaylistID <> NextPlaylist.PlaylistID Then
                                                myViewer.MMSLayer.NextPlaylist = NextPlaylist
                                                myLocalDatabase.RefreshPlaylists(_AssignmentType)
                                            End If
                                        End If
                                    End If
                            End Select
                        End If
                    End If
                End If

                If Not myViewer Is Nothing Then
                    If Not CurrentPlaylist Is Nothing Then
                        ' Times are compared with local Now. Past the window, the ticker, video
                        ' signal and streaming layers are stopped, while the empty video and audio
                        ' cases leave their layers running. The stop repeats on every tick for as
                        ' long as the expired schedule is still returned as current.
                        If CurrentPlaylist.TimeTo < Now Then    'Exit playlist if out of timewindow
                            Select Case _AssignmentType
                                Case AssignmentType.VideoPlaylist
                                Case AssignmentType.AudioPlaylist
                                Case AssignmentType.Ticker
                                    StopPlaylist(AssignmentType.Ticker)
                                Case AssignmentType.VideoSignal
                                    StopPlaylist(AssignmentType.VideoSignal)
                                Case AssignmentType.StreamingVideo
                                    StopPlaylist(AssignmentType.StreamingVideo)
                            End Select
                        Else    'Start playlist
                            ' Each layer follows one pattern. With no playlist held it starts;
                            ' with a different one it restarts and leaves the tick; with the same
                            ' one it copies the schedule's metadata onto the running playlist, so
                            ' edits apply without a restart. The identity test varies by layer:
                            ' playlist ID for video and audio, assignment plus ticker ID for the
                            ' ticker, and assignment ID for video signal and streaming.
                            Select Case _AssignmentType
                                Case AssignmentType.VideoPlaylist
                                    If Not myViewer.VideoLayer Is Nothing Then
                                        If myViewer.VideoLayer.Playlist Is Nothing Then
                                            ' If starting fails, the layer's playlist is cleared
                                            ' so the next tick sees an idle layer and tries again.
                                            ' The error is rethrown carrying only its message, for
                                            ' the outer handler to log.
                                            Try
                                                myLogging.LogDebug("StartPlaylist from 1: " & CurrentPlaylist.Name)
                                                StartPlaylist(_AssignmentType, CurrentPlaylist)
                                            Catch ex As Exception
                                                myViewer.VideoLayer.Playlist = Nothing
                                                Throw New Exception(ex.Message)
                                            End Try
                                        Else
                                            If myViewer.VideoLayer.Playlist.PlaylistID = CurrentPlaylist.PlaylistID Then
                                                'Playlist Is still running
                                            Else
                                                'Stop running playlist?
                                                Try
                                                    myLogging.LogDebug("StartPlaylist from 2(a): " & CurrentPlaylist.Name)
                                                    StartPlaylist(_AssignmentType, CurrentPlaylist)
                                                Catch ex As Exception
                                                    myViewer.VideoLayer.Playlist = Nothing
                                                    Throw New Exception(ex.Message)
                                                End Try
                                                ' Leaves the tick straight after a restart and skips
                                                ' the metadata copy below; Finally still re-arms the
                                                ' timer.
                                                Exit Sub
                                            End If
                                            ' The same playlist is still running, so its ID, name,
                                            ' priority and time window are refreshed from the
                                            ' schedule on every tick.
                                            myViewer.VideoLayer.Playlist.AssignmentID = CurrentPlaylist.AssignmentID
                                            myViewer.VideoLayer.Playlist.PlaylistID = CurrentPlaylist.PlaylistID
                                            myViewer.VideoLayer.Playlist.Name = CurrentPlaylist.Name
                                            myViewer.VideoLayer.Playlist.Priority = CurrentPlaylist.Priority
                                            myViewer.VideoLayer.Playlist.TimeFrom = CurrentPlaylist.TimeFrom
                                            myViewer.VideoLayer.Playlist.TimeTo = CurrentPlaylist.TimeTo
                                        End If
                                    End If

                                ' Audio mirrors the video case: start when idle, restart on a
                                ' different playlist ID, otherwise copy the metadata.
                                Case AssignmentType.AudioPlaylist
                                    If Not myViewer.AudioLayer Is Nothing Then
                                        If myViewer.AudioLayer.Playlist Is Nothing Then
                                            Try
                                                myLogging.LogDebug("StartPlaylist from 1: " & CurrentPlaylist.Name)
                                                StartPlaylist(_AssignmentType, CurrentPlaylist)
                                            Catch ex As Exception
                                                myViewer.AudioLayer.Playlist = Nothing
                                                Throw New Exception(ex.Message)
                                            End Try
                                        Else
                                            If myViewer.AudioLayer.Playlist.PlaylistID = CurrentPlaylist.PlaylistID Then
                                                ' Playlist Is still running
                                            Else
                                                ' Stop running playlist?
                                                Try
                                                    myLogging.LogDebug("StartPlaylist from 2(b): " & CurrentPlaylist.Name)
                                                    StartPlaylist(_AssignmentType, CurrentPlaylist)
                                                Catch ex As Exception
                                                    myViewer.AudioLayer.Playlist = Nothing
                                                    Throw New Exception(ex.Message)
                                                End Try
                                                Exit Sub
                                            End If
                                            myViewer.AudioLayer.Playlist.AssignmentID = CurrentPlaylist.AssignmentID
                                            myViewer.AudioLayer.Playlist.PlaylistID = CurrentPlaylist.PlaylistID
                                            myViewer.AudioLayer.Playlist.Name = CurrentPlaylist.Name
                                            myViewer.AudioLayer.Playlist.Priority = CurrentPlaylist.Priority
                                            myViewer.AudioLayer.Playlist.TimeFrom = CurrentPlaylist.TimeFrom
                                            myViewer.AudioLayer.Playlist.TimeTo = CurrentPlaylist.TimeTo
                                        End If
                                    End If

                                Case AssignmentType.Ticker
                                    If Not myViewer.TickerLayer Is Nothing Then
                                        If myViewer.TickerLayer.Playlist Is Nothing Then
                                            Try
                                                myLogging.LogDebug("StartPlaylist from 3: " & CurrentPlaylist.Name)
                                                StartPlaylist(_AssignmentType, CurrentPlaylist)
                                            Catch ex As Exception
                                                myViewer.TickerLayer.Playlist = Nothing
                                                Throw New Exception(ex.Message)
                                            End Try
                                        Else
                                            ' Ticker identity uses both the assignment and the
                                            ' ticker ID, so moving the same assignment to another
                                            ' ticker also forces a restart.
                                            If myViewer.TickerLayer.Playlist.AssignmentID = CurrentPlaylist.AssignmentID And myViewer.TickerLayer.Playlist.TickerID = CurrentPlaylist.TickerID Then
                                                'All fine
                                            Else
                                                'New assigment started or reassigned
                                                Try
                                                    myLogging.LogDebug("StartPlaylist from 4: " & CurrentPlaylist.Name)
                                                    ' Unlike the other layers, the ticker is stopped
                                                    ' explicitly before it is started again.
                                                    StopPlaylist(AssignmentType.Ticker)
                                                    StartPlaylist(_AssignmentType, CurrentPlaylist)
                                                Catch ex As Exception
                                                    myViewer.TickerLayer.Playlist = Nothing
                                                    Throw New Exception(ex.Message)
                                                End Try
                                                Exit Sub
                                            End If
                                            ' While the ticker is unchanged, the layer's playlist
                                            ' is replaced by the schedule object itself on each
                                            ' tick. That object is also handed to _ppTicker, when
                                            ' present, followed by a call to ResetProperties.
                                            myViewer.TickerLayer.Playlist = CurrentPlaylist
                                            If Not myViewer._ppTicker Is Nothing Then
                                                myViewer._ppTicker.Schedule = CurrentPlaylist
                                                myViewer._ppTicker.ResetProperties()
                                            End If
                                            myViewer.TickerLayer.Playlist.AssignmentID = CurrentPlaylist.AssignmentID
                                            myViewer.TickerLayer.Playlist.TickerID = CurrentPlaylist.TickerID
                                            myViewer.TickerLayer.Playlist.Name = CurrentPlaylist.Name
                                            myViewer.TickerLayer.Playlist.Priority = CurrentPlaylist.Priority
                                            myViewer.TickerLayer.Playlist.TimeFrom = CurrentPlaylist.TimeFrom
                                            myViewer.TickerLayer.Playlist.TimeTo = CurrentPlaylist.TimeTo
                                        End If
                                    End If

                                Case AssignmentType.VideoSignal
                                    If Not myViewer.TelevisionLayer Is Nothing Then
                                        If myViewer.TelevisionLayer.Playlist Is Nothing Then
                                            Try
                                                myLogging.LogDebug("StartPlaylist from 5: " & CurrentPlaylist.Name)
                                                StartPlaylist(_AssignmentType, CurrentPlaylist)
                                            Catch ex As Exception
                                                myViewer.TelevisionLayer.Playlist = Nothing
                                                Throw New Exception(ex.Message)
                                            End Try
                                        Else
                                            ' The video signal layer restarts only when the
                                            ' assignment changes; a changed playlist under the
                                            ' same assignment reaches it through the update below.
                                            If myViewer.TelevisionLayer.Playlist.AssignmentID <> CurrentPlaylist.AssignmentID Then
                                                'New assigment started or reassigned
                                                Try
                                                    myLogging.LogDebug("StartPlaylist from 6: " & CurrentPlaylist.Name)
                                                    StartPlaylist(_AssignmentType, CurrentPlaylist)
                                                Catch ex As Exception
                                                    myViewer.TelevisionLayer.Playlist = Nothing
                                                    Throw New Exception(ex.Message)
                                                End Try
                                                Exit Sub
                                            End If

                                            ' When _pptv reports Ready, the schedule is sent
                                            ' through the delegate's BeginInvoke, which runs on a
                                            ' thread-pool thread and does not wait. The metadata
                                            ' copy happens only in that case, so a layer that is
                                            ' not ready keeps its old values until a later tick.
                                            If myViewer._pptv.Ready Then
                                                Dim sendPlaylist As New frmTV.PlaylistDel(AddressOf myViewer._pptv.Playlist)
                                                sendPlaylist.BeginInvoke(CurrentPlaylist, Nothing, Nothing)

                                                myViewer.TelevisionLayer.Playlist.AssignmentID = CurrentPlaylist.AssignmentID
                                                myViewer.TelevisionLayer.Playlist.PlaylistID = CurrentPlaylist.PlaylistID
                                                myViewer.TelevisionLayer.Playlist.Name = CurrentPlaylist.Name
                                                myViewer.TelevisionLayer.Playlist.Priority = CurrentPlaylist.Priority
                                                myViewer.TelevisionLayer.Playlist.TimeFrom = CurrentPlaylist.TimeFrom
                                                myViewer.TelevisionLayer.Playlist.TimeTo = CurrentPlaylist.TimeTo
                                            End If
                                        End If

                                    End If

                                ' Streaming starts and restarts like the video signal layer, keyed
                                ' on the assignment ID.
                                Case AssignmentType.StreamingVideo
                                    If Not myViewer.MMSLayer Is Nothing Then
                                        If myViewer.MMSLayer.Playlist Is Nothing Then
                                            Try
                                                myLogging.LogDebug("StartPlaylist from 5: " & CurrentPlaylist.Name)
                                                StartPlaylist(_AssignmentType, CurrentPlaylist)
                                            Catch ex As Exception
                                                myViewer.MMSLayer.Playlist = Nothing
                                                Throw New Exception(ex.Message)
                                            End Try
                                        Else
                                            If myViewer.MMSLayer.Playlist.AssignmentID <> CurrentPlaylist.AssignmentID Then
                                                'New assigment started or reassigned
                                                Try
                                                    myLogging.LogDebug("StartPlaylist from 6: " & CurrentPlaylist.Name)
                                                    StartPlaylist(_AssignmentType, CurrentPlaylist)
                                                Catch ex As Exception
                                                    myViewer.MMSLayer.Playlist = Nothing
                                                    Throw New Exception(ex.Message)
                                                End Try
                                                Exit Sub
                                            End If
                                            ' Besides an assignment change, a difference reported
                                            ' by _ppmms also starts the stream again. Unlike the
                                            ' restart above, the tick then carries on and copies
                                            ' the metadata.
                                            If myViewer._ppmms.IsDifferent(CurrentPlaylist) Then
                                                StartPlaylist(_AssignmentType, CurrentPlaylist)
                                            End If

                                            myViewer.MMSLayer.Playlist.AssignmentID = CurrentPlaylist.AssignmentID
                                            myViewer.MMSLayer.Playlist.PlaylistID = CurrentPlaylist.PlaylistID
                                            myViewer.MMSLayer.Playlist.Name = CurrentPlaylist.Name
                                            myViewer.MMSLayer.Playlist.Priority = CurrentPlaylist.Priority
                                            myViewer.MMSLayer.Playlist.TimeFrom = CurrentPlaylist.TimeFrom
                                            myViewer.MMSLayer.Playlist.TimeTo = CurrentPlaylist.TimeTo
                                        End If
                                    End If
                            End Select
                        End If
                    Else 'No current playlist
                        ' With no current schedule, a layer still holding a playlist is stopped,
                        ' and a layer with none is left alone.
                        Select Case _AssignmentType
                            Case AssignmentType.VideoPlaylist
                                If Not myViewer Is Nothing Then
                                    If Not myViewer.VideoLayer Is Nothing Then
                                        If Not myViewer.VideoLayer.Playlist Is Nothing Then
                                            myLogging.LogDebug("StopPlaylist from 91: ")
                                            StopPlaylist(AssignmentType.VideoPlaylist)

                                            ' The stop notice for the last video playlist goes out
                                            ' only when nothing else is due now: either no next
                                            ' playlist, or one that starts later. OrElse skips
                                            ' reading TimeFrom when the next playlist is Nothing.
                                            ' Example: last ID 12 with the next starting in five
                                            ' minutes, so SendStopCOM("12") runs and the ID
                                            ' returns to "-1". If the next one were already due,
                                            ' no notice is sent and the ID is kept.
                                            If NextPlaylist Is Nothing OrElse (Not NextPlaylist Is Nothing And NextPlaylist.TimeFrom > Now) Then
                                                If LastPlaylistID <> "-1" Then
                                                    myViewer.SendStopCOM(LastPlaylistID)
                                                    LastPlaylistID = "-1"
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Case AssignmentType.AudioPlaylist
                                If Not myViewer Is Nothing Then
                                    If Not myViewer.AudioLayer Is Nothing Then
                                        If Not myViewer.AudioLayer.Playlist Is Nothing Then
                                            StopPlaylist(AssignmentType.AudioPlaylist)
                                        End If
                                    End If
                                End If
                            Case AssignmentType.Ticker
                                If Not myViewer Is Nothing Then
                                    If Not myViewer.TickerLayer Is Nothing Then
                                        If Not myViewer.TickerLayer.Playlist Is Nothing Then
                                            StopPlaylist(AssignmentType.Ticker)
                                        End If
                                    End If
                                End If
                            Case AssignmentType.VideoSignal
                                If Not myViewer Is Nothing Then
                                    If Not myViewer.TelevisionLayer Is Nothing Then
                                        If Not myViewer.TelevisionLayer.Playlist Is Nothing Then
                                            StopPlaylist(AssignmentType.VideoSignal)
                                        End If
                                    End If
                                End If
                            Case AssignmentType.StreamingVideo
                                If Not myViewer Is Nothing Then
                                    If Not myViewer.MMSLayer Is Nothing Then
                                        If Not myViewer.MMSLayer.Playlist Is Nothing Then
                                            StopPlaylist(AssignmentType.StreamingVideo)
                                        End If
                                    End If
                                End If
                        End Select
                    End If
                End If
            Catch ex As Exception
                ' Every failure in the tick ends here and is logged, including those rethrown by
                ' the start branches; the schedule is checked again on the next tick.
                myLogging.LogEvent("_tmrPlaylists_elapsed ex (a) " & ex.Message, EventLogEntryType.Error)

                ' Any error while classifying or logging the failure is swallowed, so nothing
                ' escapes the handler.
                Try
                    ' Compared case-insensitively through ToUpper: when the message holds both
                    ' product markers and one of the five listed version tokens, the longer
                    ' message with installation steps is logged instead of the plain one.
                    If (ex.Message.ToUpper.Contains("OFFICE") And ex.Message.ToUpper.Contains("POWERPOINT") And ex.Message.ToUpper.Contains("VERSION=11.0.0.0,")) Or
                       (ex.Message.ToUpper.Contains("OFFICE") And ex.Message.ToUpper.Contains("POWERPOINT") And ex.Message.ToUpper.Contains("VERSION=12.0.0.0,")) Or
                       (ex.Message.ToUpper.Contains("OFFICE") And ex.Message.ToUpper.Contains("POWERPOINT") And ex.Message.ToUpper.Contains("VERSION=14.0.0.0,")) Or
                       (ex.Message.ToUpper.Contains("OFFICE") And ex.Message.ToUpper.Contains("POWERPOINT") And ex.Message.ToUpper.Contains("VERSION=15.0.0.0,")) Or
                       (ex.Message.ToUpper.Contains("OFFICE") And ex.Message.ToUpper.Contains("POWERPOINT") And ex.Message.ToUpper.Contains("VERSION=16.0.0.0,")) Then
                        Dim message As String = "FileLoadException: Check your installation! Make sure that the .Net Programmability Support option is checked for PowerPoint " & _
                        "in the Microsoft Office installation. Click Start > Control Panel > Add or Remove Programs. Locate the Microsoft Office program " & _
                        "and click the Change button. Choose 'Add or Remove Features' from the menu options. Check the 'Choose advanced customization of applications' " & _
                        "option and click Next. Open the Microsoft Office PowerPoint folder and make sure that the '.Net Programmability Support' is installed. " & _
                        "If not, click the option and choose 'Run from My Computer' and hit the Update button. " & ex.Message
                        myLogging.LogEvent(message, EventLogEntryType.Error)
                    Else
                        myLogging.LogEvent("Failed to check for playlists: " & ex.Message, EventLogEntryType.Error)
                    End If
                Catch
                End Try
            Finally
                ' Runs on every exit path, including Exit Sub. It switches from the 5-second first
                ' wait to 1-second polling and starts the one-shot timer again, unless Dispose has
                ' already cleared it.
                If Not _tmrPlaylists Is Nothing Then
                    If _tmrPlaylists.Interval <> 1000 Then
                        _tmrPlaylists.Interval = 1000
                    End If
                    _tmrPlaylists.Start()
                End If
            End Try
        End Sub

#End Region

#Region "Playback"

        ''' <summary>
        ''' The parameter shadows the scheduler's own assignment type, so any layer type can be
        ''' started through this instance. For video and audio, it aborts any copy thread, puts the
        ''' schedule on the layer, builds the items and starts a new copy thread over them. For
        ''' ticker, video signal and streaming, it puts the schedule on the layer and hands the
        ''' start to the viewer. Errors are rethrown carrying only their message.
        ''' </summary>
        Public Sub StartPlaylist(ByVal _AssignmentType As AssignmentType, ByVal Schedule As clsLocalDatabase.Schedule)
            Try
                myLogging.LogDebug("StartPlaylist")
                If Not myViewer Is Nothing Then
                    Select Case _AssignmentType
                        Case AssignmentType.VideoPlaylist
                            ' A previous copy thread is aborted before the new one replaces the
                            ' field, so the field tracks at most one copy thread.
                            If Not _DownloadThread Is Nothing Then
                                _DownloadThread.Abort()
                                _Downloading = False
                            End If

                            If myViewer Is Nothing Then Exit Sub
                            If myViewer.VideoLayer Is Nothing Then Exit Sub

                            myViewer.VideoLayer.Playlist = Schedule

                            myLogging.LogDebug("StartPlaylist buildplaylistitems")

                            Dim newplaylistitems As Collection = BuildPlaylistItems(_AssignmentType, Schedule)

                            ' myViewer and its layer are checked again because BuildPlaylistItems
                            ' runs between the first check and this use.
                            If myViewer Is Nothing Then Exit Sub
                            If myViewer.VideoLayer Is Nothing Then Exit Sub
                            myViewer.VideoLayer.PlaylistItems = newplaylistitems

                            myLogging.LogDebug("StartPlaylist built " & newplaylistitems.Count)

                            ' With no playable items, the layer's playlist is cleared, so the next
                            ' tick finds the layer idle and tries to start the schedule again,
                            ' once per second. The copy thread below is still launched for the
                            ' empty collection.
                            If newplaylistitems.Count = 0 Then
                                myLogging.LogEvent("Playlist " & Schedule.Name & " contains no files that can be played back at this time.", EventLogEntryType.Error)
                                myViewer.VideoLayer.Playlist = Nothing
                            End If

                            ' The copy worker receives this scheduler, the layer type, the
                            ' schedule, the built items and the schedule's CopyLocal flag, and
                            ' runs on its own thread through StartThread.
                            Dim CopyFiles As New CopyFilesThread
                            CopyFiles.Parent = Me
                            CopyFiles.AssignmentType = _AssignmentType
                            CopyFiles.Schedule = Schedule
                            CopyFiles.PlaylistItems = newplaylistitems
                            CopyFiles.CopyLocal = Schedule.CopyLocal

                            _DownloadThread = New Thread(AddressOf CopyFiles.StartThread)
                            ' Lowest priority puts the copy thread behind normal-priority threads,
                            ' and IsBackground means it does not keep the process alive at exit.
                            _DownloadThread.Priority = ThreadPriority.Lowest
                            _DownloadThread.IsBackground = True
                            _DownloadThread.Start()
                            _Downloading = True
                        ' Same sequence as the video case, applied to the audio layer.
                        Case AssignmentType.AudioPlaylist
                            If Not _DownloadThread Is Nothing Then
                                _DownloadThread.Abort()
                                _Downloading = False
                            End If

                            If myViewer Is Nothing Then Exit Sub
                            If myViewer.AudioLayer Is Nothing Then Exit Sub

                            myViewer.AudioLayer.Playlist = Schedule

                            Dim newplaylistitems As Collection = BuildPlaylistItems(_AssignmentType, Schedule)

                            If myViewer Is Nothing Then Exit Sub
                            If myViewer.AudioLayer Is Nothing Then Exit Sub
                            myViewer.AudioLayer.PlaylistItems = newplaylistitems

                            If newplaylistitems.Count = 0 Then
                                myLogging.LogEvent("Playlist " & Schedule.Name & " contains no files that can be played back at this time.", EventLogEntryType.Error)
                                myViewer.AudioLayer.Playlist = Nothing
                            End If

                            Dim CopyFiles As New CopyFilesThread
                            CopyFiles.Parent = Me
                            CopyFiles.AssignmentType = _AssignmentType
                            CopyFiles.Schedule = Schedule
                            CopyFiles.PlaylistItems = newplaylistitems
                            CopyFiles.CopyLocal = Schedule.CopyLocal

                            _DownloadThread = New Thread(AddressOf CopyFiles.StartThread)
                            _DownloadThread.Priority = ThreadPriority.Lowest
                            _DownloadThread.IsBackground = True
                            _DownloadThread.Start()
                            _Downloading = True
                        ' These layer types build no item collection and start no copy thread;
                        ' once the schedule is on the layer, the viewer's own StartPlaylist does
                        ' the starting.
                        Case AssignmentType.Ticker
                            myViewer.TickerLayer.Playlist = Schedule
                            myViewer.StartPlaylist(_AssignmentType, Schedule)
                        Case AssignmentType.VideoSignal
                            myViewer.TelevisionLayer.Playlist = Schedule
                            myViewer.StartPlaylist(_AssignmentType, Schedule)
                        Case AssignmentType.StreamingVideo
                            myViewer.MMSLayer.Playlist = Schedule
                            myViewer.StartPlaylist(_AssignmentType, Schedule)
                    End Select
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Aborts and forgets any copy thread, whatever the layer type, then asks the viewer to
        ''' stop that layer, passing True. The tick calls it when a schedule's window has passed or
        ''' nothing is current, and the ticker restart calls it before starting again.
        ''' </summary>
        Public Sub StopPlaylist(ByVal _AssignmentType As AssignmentType)
            If Not _DownloadThread Is Nothing Then
                _DownloadThread.Abort()
                _DownloadThread = Nothing
                _Downloading = False
            End If

            If Not myViewer Is Nothing Then
                myViewer.StopPlaylist(_AssignmentType, True)
            End If
        End Sub

#End Region

    End Class

#End Region

End Class
