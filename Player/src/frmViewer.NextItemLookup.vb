' Chooses the next playable item of the video or audio playlist and keeps its local copy current.
' NextItemObject scans CurrentPlaylistItems from a start position, wrapping around, and takes the
' first item whose local file exists and has not expired. It passes that item to FileModified,
' which switches the item to a fresh copy when the remote or cached file's timestamp has changed.
' When the scan wrapped or fell back, it consults SwapPlayListNeeded, checks folder playlists for
' changed content and replaces the item list with a randomized one. PowerPointLoopUntilStopped
' separately tells whether an item is the single PowerPoint entry of a one-item video playlist.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports Hook
Imports ValneRio.IPoint.Server

Partial Public Class frmViewer
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' startat is a 1-based position in the item collection. Returns Nothing when the playlist
    ''' index is 0, there is no item list, or a pending swap is found after wrapping. Otherwise it
    ''' returns an item, even one whose file is missing when nothing else qualifies.
    ''' </summary>
    Private Function NextItemObject(_AssignmentType As AssignmentType, startat As Double) As clsLocalDatabase.PlaylistItemDetail
        Dim layer As clsPlayerLayer

        If PlaylistItemIndex(_AssignmentType) = 0 Then Return Nothing

        ' Only video and audio get a layer, and the layer is used only in the wrap-around branch
        ' for its update flags and scheduler.
        Select Case _AssignmentType
            Case AssignmentType.VideoPlaylist
                layer = VideoLayer
            Case AssignmentType.AudioPlaylist
                layer = AudioLayer
        End Select

        Dim returnFirstElement As Boolean = False
        ' Exit Function returns whatever the function name holds, so clearing it first makes the
        ' early exit below return Nothing.
        NextItemObject = Nothing
        If CurrentPlaylistItems(_AssignmentType) Is Nothing Then Exit Function

        ' The start position is compared with the Sequence of the last item, not with the count.
        ' For example, with five items whose last Sequence is 5, startat 6 wraps to 1 and marks
        ' the result as a wrap-around.
        Dim lastSequence As Double = CType(CurrentPlaylistItems(_AssignmentType).Item(CurrentPlaylistItems(_AssignmentType).Count), clsLocalDatabase.PlaylistItemDetail).Sequence
        If startat > lastSequence Then
            startat = 1
            returnFirstElement = True
        End If

        ' First pass from startat to the end takes the first item whose file is on disk and not
        ' expired. Present is refreshed on every item visited.
        For x As Integer = startat To CurrentPlaylistItems(_AssignmentType).Count
            If CurrentPlaylistItems(_AssignmentType) Is Nothing Then Return Nothing
            Dim _nextitemobject As clsLocalDatabase.PlaylistItemDetail = CType(CurrentPlaylistItems(_AssignmentType).Item(x), clsLocalDatabase.PlaylistItemDetail)
            _nextitemobject.Present = System.IO.File.Exists(_nextitemobject.LocalFilename)
            If _nextitemobject.Present And Not _nextitemobject.Expired() Then
                NextItemObject = _nextitemobject
                Exit For
            End If
        Next

        ' no files, whole playlist available
        If NextItemObject Is Nothing Then
            ' Second pass restarts at 1 and runs up to and including startat. For example, startat
            ' 3 with items 3 to 5 unusable and item 1 missing checks items 1 and 2, takes item 2,
            ' and counts as a wrap-around.
            For x As Integer = 1 To startat
                If CurrentPlaylistItems(_AssignmentType) Is Nothing Then Return Nothing
                Dim _nextitemobject As clsLocalDatabase.PlaylistItemDetail = CType(CurrentPlaylistItems(_AssignmentType).Item(x), clsLocalDatabase.PlaylistItemDetail)
                _nextitemobject.Present = System.IO.File.Exists(_nextitemobject.LocalFilename)
                If _nextitemobject.Present And Not _nextitemobject.Expired() Then
                    NextItemObject = _nextitemobject
                    returnFirstElement = True
                    Exit For
                End If
            Next
        End If

        ' no files available
        If NextItemObject Is Nothing Then
            If CurrentPlaylistItems(_AssignmentType) Is Nothing Then Return Nothing
            If PlaylistItemIndex(_AssignmentType) = 0 Then Return Nothing
            ' As a last resort, the item at PlaylistItemIndex is returned even though its file is
            ' missing or expired.
            NextItemObject = CType(CurrentPlaylistItems(_AssignmentType).Item(PlaylistItemIndex(_AssignmentType)), clsLocalDatabase.PlaylistItemDetail)
            returnFirstElement = True
        End If

        If Not NextItemObject Is Nothing Then
            If CurrentPlaylistItems(_AssignmentType) Is Nothing Then Return Nothing
            ' This may switch the item's LocalFilename and LastModified to a newer copy; its
            ' Boolean result is not used here.
            FileModified(_AssignmentType, CurrentPlaylist(_AssignmentType), NextItemObject)
        End If

        ' The rest runs only after wrapping, after a second-pass hit, or after the fallback.
        If returnFirstElement Then

            ' A pending playlist or item update takes precedence: the flags are cleared and
            ' Nothing is returned instead of the chosen item.
            If SwapPlayListNeeded(_AssignmentType) Then
                layer.UpdatedPlaylist = False
                layer.UpdatedPlaylistItems = False
                Return Nothing
            End If

            ' Folder checks and randomizing are skipped while disconnected. Any exception inside
            ' is swallowed and the chosen item is still returned.
            If myServer.Connected Then
                Try
                    ' Update playlist in case of folder
                    If CurrentPlaylist(_AssignmentType).Selection = PlaylistSelection.Folder Then
                        If Not layer.Scheduler.Downloading Then
                            Dim RestartNeeded As Boolean = False

                            ' Compares the layer's current items with a fresh build from the
                            ' folder. RestartNeeded is set by a different count, a current file
                            ' with no RemoteFilename match, or a changed LastModified.
                            Dim rebuiltItems As Collection = layer.Scheduler.BuildPlaylistItems(_AssignmentType, CurrentPlaylist(_AssignmentType))
                            If layer.PlaylistItems.Count <> rebuiltItems.Count Then
                                If _AssignmentType = AssignmentType.VideoPlaylist Then
                                    myLogging.LogDebug("Folder content changed. RestartNeeded 1 " & CStr(layer.PlaylistItems.Count) & " " & CStr(rebuiltItems.Count))
                                End If

                                RestartNeeded = True
                            Else
                                ' check for modifed items
                                Dim i As Double
                                Dim e As Double
                                For e = 1 To rebuiltItems.Count
                                    ' Indexing layer.PlaylistItems by e stays in range only
                                    ' because the counts were found equal above.
                                    Dim currentItem As clsLocalDatabase.PlaylistItemDetail = CType(layer.PlaylistItems.Item(e), clsLocalDatabase.PlaylistItemDetail)
                                    Dim rebuiltItem As clsLocalDatabase.PlaylistItemDetail

                                    Dim fileFound As Boolean = False
                                    ' Linear search by RemoteFilename. A match with an equal
                                    ' LastModified stops the search without flagging anything.
                                    For i = 1 To rebuiltItems.Count
                                        rebuiltItem = CType(rebuiltItems.Item(i), clsLocalDatabase.PlaylistItemDetail)
                                        If currentItem.RemoteFilename = rebuiltItem.RemoteFilename Then
                                            fileFound = True
                                            If currentItem.LastModified = rebuiltItem.LastModified Then
                                                Exit For
                                            Else
                                                myLogging.LogDebug("Folder content changed. RestartNeeded 2 " & currentItem.RemoteFilename & " " & CStr(currentItem.LastModified) & " " & CStr(rebuiltItem.LastModified))
                                                RestartNeeded = True
                                                Exit For
                                            End If
                                        End If
                                    Next

                                    If fileFound = False Then
                                        myLogging.LogDebug("Folder content changed. RestartNeeded 3 " & currentItem.RemoteFilename)
                                        RestartNeeded = True
                                    End If
                                Next

                            End If

                            If RestartNeeded Then
                                myLogging.LogEvent("Folder content changed. Restarting playlist. ", EventLogEntryType.Information)

                                ' Stop playlist and give it time to build a new one
                                StopPlaylist(_AssignmentType, True)
                                ' The scheduler is set to a short interval. Exit Function then
                                ' returns the item already chosen, even though the playlist has
                                ' just been stopped.
                                layer.Scheduler.TimerInterval = 10
                                Exit Function
                            End If

                        End If
                    End If

                    ' On each wrap-around while connected, the item list is replaced by the result
                    ' of RandomizePlaylistItems. The item returned still comes from the previous
                    ' list.
                    CurrentPlaylistItems(_AssignmentType) = myLocalDatabase.RandomizePlaylistItems(CurrentPlaylist(_AssignmentType), CurrentPlaylistItems(_AssignmentType))

                Catch ex As Exception
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' True when the layer of the given type has a pending playlist or item update; any other
    ''' assignment type gives False.
    ''' </summary>
    Private Function SwapPlayListNeeded(_AssignmentType As AssignmentType) As Boolean
        Select Case _AssignmentType
            Case AssignmentType.VideoPlaylist
                If VideoLayer.UpdatedPlaylist = True Or VideoLayer.UpdatedPlaylistItems = True Then Return True

            Case AssignmentType.AudioPlaylist
                If AudioLayer.UpdatedPlaylist = True Or AudioLayer.UpdatedPlaylistItems = True Then Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Returns True only when the item was pointed at a new local copy. Uncached files are checked
    ''' against the remote server and copied with myIO.CopyFile. Cached files are compared with the
    ''' cache copy and copied with File.Copy. Errors are logged and give False.
    ''' </summary>
    Private Function FileModified(_AssignmentType As AssignmentType, schedule As clsLocalDatabase.Schedule, item As clsLocalDatabase.PlaylistItemDetail) As Boolean
        Try
            If Not myServer.Connected Then Return False
            If item Is Nothing Then Return False
            ' An item played in place (playlist CopyLocal off) has no copy to renew.
            If item.LocalFilename = item.RemoteFilename Then Return False

            ' get fileinfo for file
            Dim fileinfo As IOFileInfo = New IOFileInfo
            ' The timestamp is seeded with the item's own value. If the server query below throws
            ' a SocketException, the comparison then sees no change and nothing is copied.
            fileinfo.LastWriteTimeUTC = item.LastModified
            If myIO.FileInCache(item.RemoteFilename) = False Then
                If item.RemoteFilename.ToUpper.StartsWith("HTTP://") = True Then
                    ' Uncached HTTP sources are not checked, and Exit Function returns the default
                    ' False.
                    Exit Function
                End If
                If Not myServer.Connected Then Return False
                Try     ' file on remote server
                    fileinfo = _server.FileInfo(myServer._clientid, item.RemoteFilename)
                    myLogging.LogDebug("FileModified " & item.RemoteFilename & " " & fileinfo.LastWriteTimeUTC.ToString)
                Catch ex As System.Net.Sockets.SocketException
                End Try

                Dim localfileinfo As New FileInfo(item.LocalFilename)

                ' update file if needed.
                If Not fileinfo Is Nothing AndAlso fileinfo.LastWriteTimeUTC <> item.LastModified Then

                    ' new destination file
                    Dim PlaylistItemDetail As New clsLocalDatabase.PlaylistItemDetail
                    Dim LocalFilename As String = item.LocalFilename
                    ' The copy goes to a new name, and the old file is deleted only after the new
                    ' one is confirmed on disk.
                    Dim NewLocalFilename As String = PlaylistItemDetail.NewFilename(schedule.PlaylistID, Path.GetExtension(item.RemoteFilename))

                    myIO.CopyFile(_AssignmentType, schedule.CopyLocal, fileinfo, NewLocalFilename, -1, -1)

                    ' Present is updated either way. If the copy failed, the item is now marked
                    ' absent and False is returned with LocalFilename unchanged.
                    item.Present = File.Exists(NewLocalFilename)

                    ' destination file found --> update definition to only play new file
                    If item.Present = True Then
                        item.LocalFilename = NewLocalFilename
                        item.LastModified = fileinfo.LastWriteTimeUTC

                        ' delete original file
                        Try
                            If File.Exists(LocalFilename) Then
                                Try
                                    myLogging.LogDebug("Deleting file (c1): " & LocalFilename)
                                    File.Delete(LocalFilename)
                                Catch ex As Exception
                                    ' A failed delete is only logged, because the item already
                                    ' points at the new file.
                                    myLogging.LogEvent("Failed to delete updated file " & LocalFilename & ". Will be executed later on automatically. " & ex.Message, EventLogEntryType.Information)
                                End Try
                            End If
                        Catch ex As Exception
                        End Try

                        Return True
                    End If

                End If
                Return False
            End If
            ' In the cached branch, the cache copy's timestamp decides whether to refresh.
            Dim cacheinfo As IOFileInfo = myIO.FileInfo(myIO.CachedFile(item.RemoteFilename))

            If Not cacheinfo Is Nothing AndAlso cacheinfo.LastWriteTimeUTC <> item.LastModified Then
                ' new destination file
                Dim PlaylistItemDetail As New clsLocalDatabase.PlaylistItemDetail
                Dim NewLocalFilename As String = PlaylistItemDetail.NewFilename(schedule.PlaylistID, Path.GetExtension(item.RemoteFilename))

                ' File.Copy throws if NewLocalFilename already exists. The outer handler then logs
                ' the error and returns False with the item unchanged.
                File.Copy(cacheinfo.FullName, NewLocalFilename)
                ' update playlistitemfile once the copy is there, with the copy's timestamp
                item.LocalFilename = NewLocalFilename
                item.LastModified = cacheinfo.LastWriteTimeUTC
                Return True
            End If
            Return False
        Catch ex As Exception
            myLogging.LogEvent("Failed to check if file " & item.RemoteFilename & " is modified. " + ex.Message, EventLogEntryType.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True only when the video layer holds exactly one item, the current video items contain
    ''' exactly one PowerPoint entry, and item's LocalFilename matches one of the current video
    ''' items. For example, one layer item plus a single PowerPoint entry with the same
    ''' LocalFilename gives True, while a second PowerPoint entry returns False at once.
    ''' </summary>
    Private Function PowerPointLoopUntilStopped(item As clsLocalDatabase.PlaylistItemDetail) As Boolean
        If Not VideoLayer Is Nothing Then
            If Not VideoLayer.PlaylistItems Is Nothing Then
                Dim _countPlaylistItems As Double = VideoLayer.PlaylistItems.Count
                If _countPlaylistItems > 1 Then Return False

                ' check on multiple powerpoint files
                If Not CurrentPlaylistItems(AssignmentType.VideoPlaylist) Is Nothing Then
                    If CurrentPlaylistItems(AssignmentType.VideoPlaylist).Count > 0 Then
                        Dim _countPowerPointItems As Double
                        For Each _playlistItem As clsLocalDatabase.PlaylistItemDetail In CurrentPlaylistItems(AssignmentType.VideoPlaylist)
                            If _playlistItem.PlayerType = clsLocalDatabase.PlaylistItemDetail.ePlayerType.PowerPoint Then
                                _countPowerPointItems += 1
                                If _countPowerPointItems > 1 Then Return False
                            End If
                        Next

                        If _countPlaylistItems = 1 And _countPowerPointItems = 1 Then
                            For Each _playlistItem As clsLocalDatabase.PlaylistItemDetail In CurrentPlaylistItems(AssignmentType.VideoPlaylist)
                                If item.LocalFilename = _playlistItem.LocalFilename Then Return True
                            Next
                        End If
                    End If
                End If
            End If
        End If

        Return False
    End Function

End Class
