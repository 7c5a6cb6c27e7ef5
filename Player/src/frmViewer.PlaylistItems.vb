' Starts the items of a playlist on one layer, chosen by assignment type, and advances that layer
' to its next item. StartPlaylistItem first stops the layer's current item according to that
' item's player type. It then starts the new item through the PowerPoint, image, video or audio
' path, marks it Loaded only on success, logs usage, and records the item's position and identity
' for the layer. NextItem checks that the layer's playlist, index and time window are still valid,
' asks NextItemObject for the following item and hands it to StartPlaylistItem, or stops the
' playlist. All of these share the per-layer CurrentPlaylist, CurrentPlaylistItems,
' PlaylistItemIndex and CurrentPlaylistItem tables and the Stopping flag, which ends any step once
' set.
Imports System.Diagnostics.CodeAnalysis
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Win32
Imports System.IO
Imports System.Threading
Imports ValneRio.IPoint.Server
Imports System.Windows.Interop
Imports AudioSwitcher.AudioApi.CoreAudio

Partial Public Class frmViewer
    Inherits System.Windows.Forms.Form

#Region "Assignment starting playlist item on layer"


    ''' <summary>
    ''' Leaves without doing anything when the layer has no playlist or Stopping is set. Otherwise
    ''' the outcome is read from item.Loaded, which gates the index update at the end, so callers
    ''' can inspect the item afterwards.
    ''' </summary>
    Private Sub StartPlaylistItem(_AssignmentType As AssignmentType, item As clsLocalDatabase.PlaylistItemDetail, LoopUntilStopped As Boolean)

        If CurrentPlaylist(_AssignmentType) Is Nothing Then Exit Sub
        If Stopping Then Exit Sub
        myLogging.LogDebug("OpenItem " & item.RemoteFilename)

        ' Reset before any work so that an item which fails, or is skipped as not present, never
        ' keeps a Loaded flag from an earlier run.
        item.Loaded = False

        If item.Present Then
            myLogging.LogDebug("KXD OpenItem 1 A ")
        Else
            myLogging.LogDebug("KXD OpenItem 1 B ")
        End If

        ' An item that is not present is not played: its Loaded flag stays False, and the layer's
        ' index and current item stay unchanged.
        If item.Present Then

            ' The item being replaced is stopped by its own player type, not by the new item's
            ' type. For Flash only a message is logged, and it names the new item's file.
            If Not CurrentPlaylistItem(_AssignmentType) Is Nothing Then
                Select Case CurrentPlaylistItem(_AssignmentType).PlayerType
                    Case clsLocalDatabase.PlaylistItemDetail.ePlayerType.Flash
                        myLogging.LogEvent("[Video] Starting flash file " & item.RemoteFilename & ". Flash not supported anymore. ", EventLogEntryType.Information)
                    Case clsLocalDatabase.PlaylistItemDetail.ePlayerType.Image
                        ImageStop()
                    Case clsLocalDatabase.PlaylistItemDetail.ePlayerType.PowerPoint
                        ' With preloading, open presentations are kept so that the search further
                        ' down can reuse one that is already loaded. Without it, every slide show
                        ' and presentation is closed first.
                        If PowerPointPresentationPreLoading Then
                            ' Do not clear all
                        Else
                            ClosePowerPointSlideShows()
                            ClosePowerPointPresentations()
                        End If
                    Case clsLocalDatabase.PlaylistItemDetail.ePlayerType.Video
                        VideoStop()
                    Case clsLocalDatabase.PlaylistItemDetail.ePlayerType.Audio
                        myLogging.LogDebug("KXD OpenItem audio 1 ")
                        AudioStop()
                        myLogging.LogDebug("KXD OpenItem audio 2 ")
                End Select
            End If
            ' Cleared on every start that gets this far, whatever type the new item has.
            myPowerPointSingleSlideShowMode = False

            If Not CurrentPlaylistItem(_AssignmentType) Is Nothing Then
                If CurrentPlaylistItem(_AssignmentType).PlayerType = clsLocalDatabase.PlaylistItemDetail.ePlayerType.Audio Then
                    myLogging.LogDebug("KXD OpenItem audio 3 ")
                End If
            End If

            Select Case item.PlayerType
                Case clsLocalDatabase.PlaylistItemDetail.ePlayerType.PowerPoint
                    Try
                        If Not (item.Cached) Then
                            myLogging.LogEvent("[Video] Starting file " & item.RemoteFilename, EventLogEntryType.Information)
                        Else
                            myLogging.LogEvent("[Video] Starting file " & item.RemoteFilename & " from cache", EventLogEntryType.Information)
                        End If
                    Catch
                    End Try

                    ' PowerPoint is started on demand, so the first presentation after a stop or
                    ' restart brings it up here.
                    If Not myPowerpointRunning Then StartPowerPoint()
                    Dim myPresentation As Microsoft.Office.Interop.PowerPoint.Presentation

                    Try
                        ' Viewer path. The presentation is started through clsPowerPointSpecific
                        ' from the local file, and errors in the show start itself are swallowed.
                        ' Loaded therefore depends only on PowerPointSlideShowStarted not
                        ' throwing, and the index is set by the common loop at the end of the
                        ' method.
                        If WithPowerPointViewer = True Then
                            Try
                                If PowerPointSpecific Is Nothing Then
                                    PowerPointSpecific = New clsPowerPointSpecific
                                End If
                                Try
                                    PowerPointSpecific.PowerPointSlideShowStart(item.LocalFilename)
                                Catch
                                End Try

                                PowerPointSpecific.PowerPointSlideShowStarted()
                                item.Loaded = True

                            Catch ex As Exception
                                item.Loaded = False
                                myLogging.LogDebug("Error open presentation: " & ex.Message)
                            End Try
                            Try
                                ' The ticker window is raised after the viewer has started the
                                ' show so that it is not hidden behind it.
                                If _ppTicker IsNot Nothing Then
                                    myLogging.LogDebug("ppTicker StartPlaylistItem PPTviewer bringtofront")
                                    _ppTicker.BringToFront()
                                End If
                            Catch
                            End Try
                        Else
                            myLogging.LogDebug("KXD: StartPlaylistItem 1 ")
                            ' Stays "0" when reading the setting throws. Any other value,
                            ' including the empty string used for a missing setting, selects the
                            ' Open call whose fourth argument, WithWindow, is msoTrue. The first
                            ' three Open flags keep the file not read-only and titled.
                            Dim SimplePowerPointPresentationOpen As String = "0"
                            Try
                                SimplePowerPointPresentationOpen = myLogging.GetConfigFileSetting(_configfile, "SimplePowerPointPresentationOpen") ' default: 0
                                If SimplePowerPointPresentationOpen Is Nothing Then SimplePowerPointPresentationOpen = ""
                            Catch ex As Exception
                            End Try

                            ' Opens or finds the presentation, with up to 50 tries and a
                            ' one-second pause after each failure. An RPC_E_SERVERFAULT message
                            ' stops PowerPoint, flags the restart and leaves the method at once,
                            ' so Loaded stays False and no usage is logged. Any other error is
                            ' retried, and on the fiftieth try it is rethrown as a new Exception
                            ' carrying only the message, which the outer Catch handles.
                            For intRetryCounter As Integer = 1 To 50
                                myLogging.LogDebug("KXD: StartPlaylistItem 2 ")

                                Try

                                    Dim PresentationAlreadyLoaded As Boolean = False
                                    myLogging.LogDebug("KXD: StartPlaylistItem 3 ")

                                    ' Without preloading a fresh copy is always opened. With
                                    ' preloading, the open presentations are searched first by
                                    ' comparing FullName with the local file path.
                                    If Not PowerPointPresentationPreLoading Then
                                        myLogging.LogDebug("KXD: StartPlaylistItem 4 ")

                                        If SimplePowerPointPresentationOpen = "0" Then
                                            myPresentation = myPowerPoint.Presentations.Open(item.LocalFilename, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
                                        Else
                                            myPresentation = myPowerPoint.Presentations.Open(item.LocalFilename, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
                                        End If
                                        myLogging.LogDebug("KXD: StartPlaylistItem 5 ")
                                        myLogging.LogDebug("Presentation opened with success: " & item.LocalFilename)

                                    Else
                                        myLogging.LogDebug("KXD: StartPlaylistItem 6 ")

                                        ' loop all to find
                                        For presentationIndex As Single = 1 To myPowerPoint.Presentations.Count

                                            myLogging.LogDebug("KXD: StartPlaylistItem 7 ")

                                            If myPowerPoint.Presentations.Item(presentationIndex).FullName = item.LocalFilename Then
                                                myLogging.LogDebug("KXD: StartPlaylistItem 8 ")
                                                myPresentation = myPowerPoint.Presentations.Item(presentationIndex)
                                                PresentationAlreadyLoaded = True
                                                myLogging.LogDebug("KXD: StartPlaylistItem 9 ")
                                                Exit For
                                            End If

                                        Next

                                        myLogging.LogDebug("KXD: StartPlaylistItem 10 ")

                                        ' Not found among the preloaded presentations, so it is
                                        ' opened now. The PowerPoint application window and then
                                        ' the presentation's own window are minimized, with the
                                        ' helper object created on first need.
                                        If Not PresentationAlreadyLoaded Then

                                            myLogging.LogDebug("KXD: StartPlaylistItem 11 ")

                                            If SimplePowerPointPresentationOpen = "0" Then
                                                myPresentation = myPowerPoint.Presentations.Open(item.LocalFilename, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoFalse)
                                            Else
                                                myPresentation = myPowerPoint.Presentations.Open(item.LocalFilename, MsoTriState.msoFalse, MsoTriState.msoFalse, MsoTriState.msoTrue)
                                            End If

                                            myPowerPoint.WindowState = PpWindowState.ppWindowMinimized

                                            myLogging.LogDebug("KXD: StartPlaylistItem 12 ")
                                            If PowerPointSpecific Is Nothing Then
                                                myLogging.LogDebug("KXD: StartPlaylistItem 12A ")
                                                If PowerPointSpecific Is Nothing Then
                                                    PowerPointSpecific = New clsPowerPointSpecific
                                                End If
                                            Else
                                                myLogging.LogDebug("KXD: StartPlaylistItem 12B ")
                                            End If

                                            myLogging.LogDebug("KXD: StartPlaylistItem 12E ")
                                            PowerPointSpecific.MinimizeWindow(myPresentation)
                                            myLogging.LogDebug("KXD: StartPlaylistItem 12F ")

                                            myLogging.LogDebug("Presentation opened with success (with preloading): " & item.LocalFilename)
                                            myLogging.LogDebug("KXD: StartPlaylistItem 13 ")

                                        Else
                                            myLogging.LogDebug("Presentation " & item.LocalFilename & " was already open. ")
                                        End If

                                    End If

                                    ' Leaves the retry loop after the first pass that completes
                                    ' without an exception.
                                    Exit For

                                Catch ex As System.Exception
                                    System.Threading.Thread.Sleep(1000)
                                    myLogging.LogDebug("Error open presentation: " & ex.Message)
                                    If ex.Message.Contains("(RPC_E_SERVERFAULT)") Then
                                        myLogging.LogDebug("Stopping PowerPoint due to error: " & ex.Message)
                                        RestartingPowerPointAfterError = True
                                        StopPowerPoint()
                                        Exit Sub
                                    Else
                                        If intRetryCounter = 50 Then Throw New System.Exception(ex.Message)
                                    End If
                                End Try
                            Next
                            myLogging.LogDebug("StartPlaylistItem: Set ipoint name ")

                            ' Prepares and starts the show, with up to 50 tries and a 100 ms pause
                            ' after each failure. A failure at any step reruns every step from the
                            ' top, including the filename tag, the optional aspect resize and the
                            ' sync file scan, and the fiftieth failure is rethrown to the outer
                            ' Catch.
                            For intRetryCounter1 As Integer = 1 To 50

                                Try
                                    myLogging.LogDebug("StartPlaylistItem kxd 1 ")

                                    myLogging.LogDebug("StartPlaylistItem kxd 1a " & (item Is Nothing).ToString)
                                    myLogging.LogDebug("StartPlaylistItem kxd 1b " & item.LocalFilename.ToString)
                                    myLogging.LogDebug("StartPlaylistItem kxd 1c " & (myPresentation Is Nothing).ToString)

                                    SetiPointPPTFilename(myPresentation, item.LocalFilename)
                                    myLogging.LogDebug("StartPlaylistItem kxd 2 ")

                                    ' The aspect-ratio resize runs only when the player's
                                    ' PowerPointObjectResize setting is on.
                                    If myPlayer.Player.PowerPointObjectResize Then
                                        myLogging.LogDebug("StartPlaylistItem kxd 3 ")
                                        ResizePowerPointAspectRatio(myPresentation)
                                    End If

                                    myLogging.LogDebug("StartPlaylistItem kxd 4 ")

                                    ScanForSyncFiles(myPresentation)
                                    myLogging.LogDebug("StartPlaylistItem kxd 5 ")

                                    item.Loaded = True

                                    myLogging.LogDebug("Presentation Saved 3 ")
                                    ' Marking the presentation as saved stops PowerPoint from
                                    ' treating the changes made above as unsaved edits when it
                                    ' later closes.
                                    myPresentation.Saved = MsoTriState.msoTrue

                                    ' The layer's index and current item are set here, before the
                                    ' slide show starts. Position is the 1-based place in
                                    ' CurrentPlaylistItems whose Sequence matches: with sequences
                                    ' 10, 20, 30 and item.Sequence 20, the index becomes 2.
                                    If item.Loaded Then
                                        For position As Integer = 1 To CurrentPlaylistItems(_AssignmentType).Count
                                            If CType(CurrentPlaylistItems(_AssignmentType).Item(position), clsLocalDatabase.PlaylistItemDetail).Sequence = item.Sequence Then
                                                myLogging.LogDebug("Set PresentationLayerPlaylistItemIndex " & item.Sequence)
                                                PlaylistItemIndex(_AssignmentType) = position
                                                CurrentPlaylistItem(_AssignmentType) = item
                                                Exit For
                                            End If
                                        Next
                                    End If
                                    myLogging.LogDebug("StartPlaylistItem kxd 11 ")

                                    StartPowerPointSlideShow(myPresentation, LoopUntilStopped)
                                    Try
                                        ' Release errors are ignored so that a reference the show
                                        ' start already let go of cannot turn a started show into
                                        ' a retry.
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(myPresentation)
                                    Catch ex As Exception
                                    End Try

                                    Exit For
                                Catch ex As System.Exception
                                    System.Threading.Thread.Sleep(100)
                                    myLogging.LogDebug("Error set settings 2: " & ex.Message)
                                    ' Only the final attempt rethrows. Earlier failures are logged
                                    ' and the loop continues.
                                    If intRetryCounter1 = 50 Then Throw New System.Exception(ex.Message)
                                End Try
                            Next
                            Try
                                If Not myPresentation Is Nothing Then
                                    ' The show's start above may have released it already.
                                    Try
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(myPresentation)
                                    Catch
                                    End Try
                                    myPresentation = Nothing
                                    ' Collecting twice, with finalizers drained each time, lets
                                    ' the released runtime callable wrappers finalize so that
                                    ' PowerPoint's COM references to the presentation are dropped
                                    ' now rather than at some later collection.
                                    GC.Collect()
                                    GC.WaitForPendingFinalizers()
                                    GC.Collect()
                                    GC.WaitForPendingFinalizers()
                                End If
                            Catch ex As Exception
                            End Try
                        End If

                    Catch ex As System.Exception

                        ' Reached on any failure in the PowerPoint path, including a rethrow after
                        ' 50 tries. Unless Stopping is set, PowerPoint is restarted and the video
                        ' layer's playlist is cleared. The method then exits in both cases, so no
                        ' usage is logged and the index is not updated.
                        item.Loaded = False
                        Try
                            If Stopping = False Then myLogging.LogEvent("Could not open file " & item.RemoteFilename & ". " & ex.Message, EventLogEntryType.Error)
                        Catch
                        End Try
                        Try

                            If Stopping = False Then

                                myLogging.LogDebug("Restart PowerPoint OpenItem 3")
                                RestartingPowerPointAfterError = True
                                StopPowerPoint()

                                If VideoLayer IsNot Nothing Then
                                    VideoLayer.Playlist = Nothing
                                End If

                                StartPowerPoint()
                            End If
                            Exit Sub
                        Catch ex2 As Exception
                        End Try
                    End Try

                Case clsLocalDatabase.PlaylistItemDetail.ePlayerType.Image
                    Try
                        If Not (item.Cached) Then
                            myLogging.LogEvent("[Video] Starting file " & item.RemoteFilename, EventLogEntryType.Information)
                        Else
                            myLogging.LogEvent("[Video] Starting file " & item.RemoteFilename & " from cache", EventLogEntryType.Information)
                        End If

                        ' The image uses the animation and animation speed of the layer's
                        ' playlist. The switch timer is armed only when it exists, with
                        ' AdvanceTime taken as seconds: AdvanceTime 8 gives an interval of 8000
                        ' ms.
                        ImageStart(item.RemoteFilename, item.LocalFilename, CurrentPlaylist(_AssignmentType).Animation, CurrentPlaylist(_AssignmentType).AnimationSpeed)
                        item.Loaded = True
                        If _tmrImageSwitch IsNot Nothing Then
                            If CurrentPlaylist(_AssignmentType) IsNot Nothing Then
                                _tmrImageSwitch.Interval = CurrentPlaylist(_AssignmentType).AdvanceTime * 1000
                                _tmrImageSwitch.Start()
                            End If

                        End If
                    Catch ex As System.Exception
                        ' A failed image start is only logged, unless Stopping is set. The switch
                        ' timer is not armed, and the method goes on to usage logging.
                        item.Loaded = False
                        Try
                            If Stopping = False Then myLogging.LogEvent("Could not open file " & item.RemoteFilename & ". " & ex.Message, EventLogEntryType.Error)
                        Catch
                        End Try
                    End Try

                Case clsLocalDatabase.PlaylistItemDetail.ePlayerType.Video
                    Try
                        Try
                            If Not (item.Cached) Then
                                myLogging.LogEvent("[Video] Starting file " & item.RemoteFilename, EventLogEntryType.Information)
                            Else
                                myLogging.LogEvent("[Video] Starting file " & item.RemoteFilename & " from cache", EventLogEntryType.Information)
                            End If
                        Catch
                        End Try
                        ' The cached flag is passed on so the video player knows where the file
                        ' came from. Loaded is set only when VideoStart returns without throwing.
                        VideoStart(item.RemoteFilename, item.LocalFilename, item.Cached)
                        item.Loaded = True
                    Catch ex As System.Exception
                        ' Video failures are logged, unless Stopping is set, without restarting
                        ' any player, and the method continues.
                        item.Loaded = False
                        Try
                            If Stopping = False Then myLogging.LogEvent("Could not open file " & item.RemoteFilename & ". " & ex.Message, EventLogEntryType.Error)
                        Catch
                        End Try

                    End Try

                Case clsLocalDatabase.PlaylistItemDetail.ePlayerType.Audio
                    If Not CurrentPlaylistItem(_AssignmentType) Is Nothing Then
                        If CurrentPlaylistItem(_AssignmentType).PlayerType = clsLocalDatabase.PlaylistItemDetail.ePlayerType.Audio Then
                            myLogging.LogDebug("KXD OpenItem audio 7 ")
                        End If
                    End If
                    Try
                        Try
                            If Not (item.Cached) Then
                                myLogging.LogEvent("[Audio] Starting file " & item.RemoteFilename, EventLogEntryType.Information)
                            Else
                                myLogging.LogEvent("[Audio] Starting file " & item.RemoteFilename & " from cache", EventLogEntryType.Information)
                            End If
                        Catch
                        End Try

                        ' Same pattern as video: Loaded is set only when AudioStart returns
                        ' without throwing, and a failure is logged and not retried.
                        AudioStart(item.RemoteFilename, item.LocalFilename, item.Cached)
                        item.Loaded = True
                    Catch ex As System.Exception
                        item.Loaded = False
                        Try
                            If Stopping = False Then myLogging.LogEvent("Could not open file " & item.RemoteFilename & ". " & ex.Message, EventLogEntryType.Error)
                        Catch
                        End Try
                    End Try
            End Select
            If Not CurrentPlaylistItem(_AssignmentType) Is Nothing Then
                If CurrentPlaylistItem(_AssignmentType).PlayerType = clsLocalDatabase.PlaylistItemDetail.ePlayerType.Audio Then
                    myLogging.LogDebug("KXD OpenItem audio 8 ")
                End If
            End If
            ' Usage is logged for every present item that reaches this point, whether or not it
            ' loaded. Only the video and audio playlist assignment types are logged, and the
            ' playlist name is read from the _CurrentPlaylist field.
            If Not myPlayer Is Nothing AndAlso Not myPlayer.Player Is Nothing Then
                If myPlayer.Player.LogUsage Then
                    Select Case _AssignmentType
                        Case AssignmentType.VideoPlaylist
                            myLogging.UsageStart(_CurrentPlaylist(AssignmentType.VideoPlaylist).Name, AssignmentType.VideoPlaylist, item.RemoteFilename)
                        Case AssignmentType.AudioPlaylist
                            myLogging.UsageStart(_CurrentPlaylist(AssignmentType.AudioPlaylist).Name, AssignmentType.AudioPlaylist, item.RemoteFilename)
                    End Select
                End If
            End If

            If Not CurrentPlaylistItem(_AssignmentType) Is Nothing Then
                If CurrentPlaylistItem(_AssignmentType).PlayerType = clsLocalDatabase.PlaylistItemDetail.ePlayerType.Audio Then
                    myLogging.LogDebug("KXD OpenItem audio 9 ")
                End If
            End If
            ' Common index update for every player type. It repeats the PowerPoint path's update
            ' harmlessly. When no entry has a matching Sequence, the index and current item stay
            ' as they were, and with duplicate sequences the first match wins.
            If item.Loaded Then
                For intCounter As Integer = 1 To CurrentPlaylistItems(_AssignmentType).Count
                    If CType(CurrentPlaylistItems(_AssignmentType).Item(intCounter), clsLocalDatabase.PlaylistItemDetail).Sequence = item.Sequence Then
                        myLogging.LogDebug("Set PresentationLayerPlaylistItemIndex " & item.Sequence)
                        PlaylistItemIndex(_AssignmentType) = intCounter
                        CurrentPlaylistItem(_AssignmentType) = item
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub
#End Region

#Region "Assignment add (schedule) playlistitem"

    ''' <summary>
    ''' Appends without any check for duplicates, so the order of calls sets the 1-based positions
    ''' that PlaylistItemIndex refers to.
    ''' </summary>
    Public Sub AddPlayListItem(_AssignmentType As AssignmentType, item As clsLocalDatabase.PlaylistItemDetail)
        CurrentPlaylistItems(_AssignmentType).Add(item)
    End Sub
#End Region

#Region "Assignment go to the next item in the playlist"
    ''' <summary>
    ''' Advances one layer. An index of 0 means nothing has been started yet, and the method then
    ''' leaves silently. An index beyond the item count, or a playlist whose TimeTo has passed,
    ''' stops the playlist. The retry flag lets the error handler call this method once more, with
    ''' retry False.
    ''' </summary>
    Public Sub NextItem(_AssignmentType As AssignmentType, Optional retry As Boolean = True)
        Dim NewPlaylistLayerPlaylistItem As clsLocalDatabase.PlaylistItemDetail
        Try

            If Stopping Then Exit Sub

            If myLogging Is Nothing Then Exit Sub

            If CurrentPlaylist(_AssignmentType) Is Nothing Then
                myLogging.LogDebug("NextItem: CurrentPlaylist is nothing")
                Exit Sub
            End If
            ' Zero is the unstarted state, since positions are 1-based. This check must come
            ' before the range check and the item lookup below.
            If PlaylistItemIndex(_AssignmentType) = 0 Then Exit Sub
            ' The list can shrink while an item plays. An index past the end is treated as the
            ' playlist having ended, not as an item to clamp to.
            If PlaylistItemIndex(_AssignmentType) > CurrentPlaylistItems(_AssignmentType).Count Then
                myLogging.LogDebug("NextItem: PresentationLayerPlaylistItem Index out of range")
                StopPlaylist(_AssignmentType, True)
                Exit Sub
            End If

            Dim _PlaylistLayerPlaylistItem As clsLocalDatabase.PlaylistItemDetail = CurrentPlaylistItems(_AssignmentType)(PlaylistItemIndex(_AssignmentType))

            ' Playback ends once the playlist's end time has passed, checked at each advance and
            ' not while an item is playing.
            If CurrentPlaylist(_AssignmentType).TimeTo < Now Then
                myLogging.LogDebug("NextItem: CurrentPlaylist.TimeTo < Now")
                StopPlaylist(_AssignmentType, True)
                Exit Sub
            End If

            ' Checked again just before the next item is chosen, so a stop requested during the
            ' checks above prevents a new start.
            If Stopping Then Exit Sub

            ' NextItemObject decides which item follows. The PowerPoint loop flag is worked out
            ' for that item before it is started.
            NewPlaylistLayerPlaylistItem = NextItemObject(_AssignmentType)


            If Not NewPlaylistLayerPlaylistItem Is Nothing Then
                Dim LoopUntilStopped As Boolean = PowerPointLoopUntilStopped(NewPlaylistLayerPlaylistItem)
                StartPlaylistItem(_AssignmentType, NewPlaylistLayerPlaylistItem, LoopUntilStopped)
            Else
                ' A missing next item is taken to mean the playlist was modified. The playlist is
                ' stopped and the layer's Playlist reference is cleared, for the video and audio
                ' layers only.
                myLogging.LogEvent("Stopping playlist due to playlist modification.", EventLogEntryType.Information)
                StopPlaylist(_AssignmentType, True)
                Select Case _AssignmentType
                    Case AssignmentType.VideoPlaylist
                        VideoLayer.Playlist = Nothing
                    Case AssignmentType.AudioPlaylist
                        AudioLayer.Playlist = Nothing
                End Select
            End If

        Catch ex As Exception
            myLogging.LogDebug("NextItem error: " & ex.Message)
            ' After an error the advance is tried once again by calling this method again, unless
            ' Stopping is set; an error that recurs is not retried without end.
            If Stopping = False AndAlso retry Then
                NextItem(_AssignmentType, False)
            End If
        End Try

    End Sub
#End Region

End Class
