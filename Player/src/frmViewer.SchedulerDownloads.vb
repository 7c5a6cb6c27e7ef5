' Builds the list of files a scheduled video or audio playlist should play, and brings those files
' onto the player before handing them to the viewer. BuildPlaylistItems turns the stored playlist
' and its items into PlaylistItemDetail entries, either from listed files or from a server folder
' listing, and then lets the local database randomize them. A CopyFilesThread takes that
' collection, walks it in order, and copies missing files from the local cache or the server. As
' each file becomes present, the thread calls back into its parent scheduler. The first present
' file restarts the viewer's playlist with just that item, and later ones are appended while the
' same playlist is still current, so playback can begin before the whole batch is on disk.
Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports System.Threading

Partial Public Class frmViewer
    Inherits System.Windows.Forms.Form

    Public Delegate Sub BringPowerPointToFrontDel(ByVal presentationname As String)
    ''' <summary>
    ''' The last parameter is written as [to] because To is a Visual Basic keyword and must be
    ''' bracketed to be used as a name.
    ''' </summary>
    Public Delegate Sub ImageAnimationCallback(ByVal id As Byte, ByVal from As Double, ByVal [to] As Double, ByVal duration As System.Windows.Duration)
    Public Delegate Sub ImageClearCallback()
    Public Delegate Sub ImageOpacityCallback(ByVal id As Byte, ByVal value As Double)
    Public Delegate Sub ImageUpdateCallback(ByVal id As Byte, ByVal remotefilename As String, ByVal localfilename As String, ByVal animation As ValneRio.IPoint.Server.PlaylistImageAnimation, ByVal animationspeed As ValneRio.IPoint.Server.PlaylistImageAnimationSpeed)
    Public Delegate Sub MMSStartDel(ByVal value As clsLocalDatabase.Schedule)
    Public Delegate Sub StartPowerPointDel()
    Public Delegate Sub StopDel()
    Public Delegate Sub StopPowerPointDel()

    Partial Public Class clsScheduler
        ''' <summary>
        ''' The two ready handlers below take a parameter with the same name, which hides this field
        ''' inside their bodies, so they always act on the assignment type passed to them.
        ''' </summary>
        Private _AssignmentType As ValneRio.IPoint.Server.AssignmentType

        ''' <summary>
        ''' Called for the first item of a batch that is present on disk. It stops whatever the
        ''' viewer is playing for this assignment type, points CurrentPlaylist at the matching
        ''' layer's playlist, replaces the item list with a one-item collection and starts playback.
        ''' Any failure is only written to the debug log, so the download thread keeps going.
        ''' </summary>
        Private Sub StartPlaylistFirstFileReady(ByVal _AssignmentType As ValneRio.IPoint.Server.AssignmentType, ByVal Schedule As clsLocalDatabase.Schedule, ByVal Item As clsLocalDatabase.PlaylistItemDetail)
            Try
                If myViewer IsNot Nothing Then
                    Try
                        ' A failure to stop the old playlist is ignored on purpose, so the new
                        ' playlist still gets started.
                        myViewer.StopPlaylist(_AssignmentType, False)
                    Catch ex As Exception
                    End Try

                    Dim items As New Collection
                    items.Add(Item)

                    ' For assignment types other than video and audio, CurrentPlaylist is left as
                    ' it was, and only the items and the start call apply.
                    Select Case _AssignmentType
                        Case ValneRio.IPoint.Server.AssignmentType.VideoPlaylist
                            myViewer.CurrentPlaylist(_AssignmentType) = myViewer.VideoLayer.Playlist
                        Case ValneRio.IPoint.Server.AssignmentType.AudioPlaylist
                            myViewer.CurrentPlaylist(_AssignmentType) = myViewer.AudioLayer.Playlist
                    End Select
                    myLogging.LogDebug("Set CurrentPlaylist StartPlaylistFirstFileReady myViewer.PresentationLayer.Playlist ")
                    ' The list starts with just this item; StartPlaylistFileReady appends the rest
                    ' as they arrive.
                    myViewer.CurrentPlaylistItems(_AssignmentType) = items
                    myViewer.StartPlaylist(_AssignmentType, Schedule)
                End If
            Catch ex As Exception
                If myLogging IsNot Nothing Then
                    myLogging.LogDebug("Error StartPlaylistFirstFileReady: " & ex.Message)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Appends a newly present item only while the viewer's current playlist for this
        ''' assignment type is the schedule's playlist. If another playlist was started in the
        ''' meantime, the item is dropped instead of being mixed into it.
        ''' </summary>
        Private Sub StartPlaylistFileReady(ByVal _AssignmentType As ValneRio.IPoint.Server.AssignmentType, ByVal Schedule As clsLocalDatabase.Schedule, ByVal Item As clsLocalDatabase.PlaylistItemDetail)
            If myViewer IsNot Nothing AndAlso myViewer.CurrentPlaylist(_AssignmentType) IsNot Nothing AndAlso Schedule.PlaylistID = myViewer.CurrentPlaylist(_AssignmentType).PlaylistID Then
                myViewer.AddPlayListItem(_AssignmentType, Item)
            End If
        End Sub

        ''' <summary>
        ''' Returns the PlaylistItemDetail entries for the schedule's playlist, with Sequence,
        ''' Expiration, LocalFilename and Cached filled in where they can be decided here. Entries
        ''' whose PlayerType is Unknown are logged and skipped. When the server is not connected, no
        ''' entries are built, and an empty collection still goes through randomization.
        ''' </summary>
        Public Function BuildPlaylistItems(ByVal AssignmentType As ValneRio.IPoint.Server.AssignmentType, ByVal schedule As clsLocalDatabase.Schedule) As Collection
            ' The highest sequence seen so far; it is used to push lower or repeated sequence
            ' numbers upward so that the order only ever increases.
            Dim maxsequence As Double
            Dim item As clsLocalDatabase.PlaylistItemDetail

            Try
                Dim items As New Collection

                For Each playlist As ValneRio.IPoint.Server.Playlist In myLocalDatabase.Playlists
                    Dim found As Boolean = False
                    If schedule.PlaylistID = playlist.DBID Then
                        found = True
                    End If

                    If found Then
                        Dim usecache As Boolean = False
                        ' The cache is consulted only when folder synchronization is on and a
                        ' remote folder is configured.
                        If myPlayer.Player IsNot Nothing AndAlso myPlayer.Player.FolderSynchronization AndAlso myPlayer.Player.RemoteFolder.Length > 0 Then
                            usecache = True
                        End If

                        If myServer.Connected Then
                            Select Case playlist.Selection
                                Case Server.PlaylistSelection.Files
                                    For Each playlistitem As ValneRio.IPoint.Server.PlaylistItem In myLocalDatabase.PlaylistItems
                                        If playlistitem.PlaylistID = playlist.DBID Then
                                            Try
                                                item = New clsLocalDatabase.PlaylistItemDetail
                                                item.AssignmentType = AssignmentType
                                                item.RemoteFilename = playlistitem.FileName
                                                ' Web addresses are played from the address itself,
                                                ' so the address serves as the local name.
                                                If playlistitem.FileName.ToUpper.StartsWith("HTTP://") Then
                                                    item.LocalFilename = playlistitem.FileName
                                                End If
                                                item.Expiration = playlistitem.Expiration
                                                ' Playlists that are not copied locally play
                                                ' straight from the remote path. Copied ones get
                                                ' their local name later, in CopyFilesThread, or
                                                ' below for the last-modified case.
                                                If playlist.CopyLocal = False Then
                                                    item.LocalFilename = item.RemoteFilename
                                                ElseIf usecache AndAlso myIO.FileInCache(item.RemoteFilename) Then
                                                    item.Cached = True
                                                End If
                                                ' Sequences are made strictly increasing in list
                                                ' order. Example: stored sequences 1, 5, 3 come out
                                                ' as 1, 5, 6, because 3 is below the running maximum
                                                ' of 5. The stored PlaylistItem is changed as well,
                                                ' not just the detail entry.
                                                If playlistitem.Sequence < maxsequence Then
                                                    playlistitem.Sequence = maxsequence + 1
                                                End If
                                                item.Sequence = playlistitem.Sequence
                                                If item.Sequence > maxsequence Then
                                                    maxsequence = item.Sequence
                                                End If
                                                If item.PlayerType <> clsLocalDatabase.PlaylistItemDetail.ePlayerType.Unknown Then
                                                    items.Add(item)
                                                Else
                                                    myLogging.LogEvent("The extension of file " & item.RemoteFilename & " cannot be handled at this time. Skipping file.", EventLogEntryType.Warning)
                                                End If
                                            Catch ex As Exception
                                                myLogging.LogEvent("Failed to copy file " & item.RemoteFilename & ": " & ex.Message, EventLogEntryType.Error)
                                            End Try
                                        End If
                                    Next

                                Case Server.PlaylistSelection.Folder
                                    ' Start value for the last-modified search, so that any real
                                    ' file write time compares as newer.
                                    Dim newest As Date = #1/1/1900#
                                    ' Counts every file listed, including skipped ones, so
                                    ' Sequence follows the folder listing's order with gaps where
                                    ' files were skipped.
                                    Dim filecount As Double = 0

                                    For Each playlistitem As ValneRio.IPoint.Server.PlaylistItem In myLocalDatabase.PlaylistItems
                                        If playlistitem.PlaylistID = playlist.DBID Then
                                            Dim folderinfo As ValneRio.IPoint.IODirectoryInfo
                                            ' Subfolders are listed only for the
                                            ' AllIncludingSubFolders setting; every other setting
                                            ' lists just the folder itself.
                                            If playlist.FolderFiles = Server.PlaylistFolderFiles.AllIncludingSubFolders Then
                                                folderinfo = _server.FolderInfo(myServer._clientid, playlistitem.Folder, True)
                                            Else
                                                folderinfo = _server.FolderInfo(myServer._clientid, playlistitem.Folder, False)
                                            End If

                                            If folderinfo.Exists Then
                                                For Each fileinfo As ValneRio.IPoint.IOFileInfo In folderinfo.GetFiles
                                                    filecount += 1
                                                    If playlist.FolderFiles = Server.PlaylistFolderFiles.AllOfThisFolder Or playlist.FolderFiles = Server.PlaylistFolderFiles.AllIncludingSubFolders Then
                                                        Try
                                                            item = New clsLocalDatabase.PlaylistItemDetail
                                                            item.AssignmentType = AssignmentType
                                                            item.RemoteFilename = fileinfo.FullName
                                                            item.Expiration = playlistitem.Expiration
                                                            If playlist.CopyLocal = False Then
                                                                item.LocalFilename = item.RemoteFilename
                                                            ElseIf usecache AndAlso myIO.FileInCache(item.RemoteFilename) Then
                                                                item.Cached = True
                                                            End If
                                                            item.Sequence = filecount
                                                            item.LastModified = fileinfo.LastWriteTimeUTC
                                                            If item.PlayerType <> clsLocalDatabase.PlaylistItemDetail.ePlayerType.Unknown Then
                                                                items.Add(item)
                                                            Else
                                                                myLogging.LogEvent("The extension of file " & item.RemoteFilename & " cannot be handled at this time. Skipping file.", EventLogEntryType.Warning)
                                                            End If
                                                        Catch ex As Exception
                                                            myLogging.LogEvent("Failed to copy file " & item.RemoteFilename & ": " & ex.Message, EventLogEntryType.Error)
                                                        End Try
                                                    ElseIf playlist.FolderFiles = Server.PlaylistFolderFiles.LastModified Then
                                                        Try
                                                            ' In LastModified mode, each newer file throws away
                                                            ' the collection built so far and starts a new one
                                                            ' holding only that file. Example: write times
                                                            ' 10:00, 12:00, 11:00 leave only the 12:00 file.
                                                            ' newest moves only when the file's type is
                                                            ' playable.
                                                            If newest < fileinfo.LastWriteTimeUTC Then
                                                                items = New Collection
                                                                item = New clsLocalDatabase.PlaylistItemDetail
                                                                item.AssignmentType = AssignmentType
                                                                item.RemoteFilename = fileinfo.FullName
                                                                item.Expiration = playlistitem.Expiration
                                                                If playlist.CopyLocal = False Then
                                                                    item.LocalFilename = item.RemoteFilename
                                                                ElseIf usecache AndAlso myIO.FileInCache(item.RemoteFilename) Then
                                                                    item.Cached = True
                                                                End If
                                                                item.Sequence = 1
                                                                item.LastModified = fileinfo.LastWriteTimeUTC
                                                                If item.PlayerType <> clsLocalDatabase.PlaylistItemDetail.ePlayerType.Unknown Then
                                                                    items.Add(item)
                                                                    newest = fileinfo.LastWriteTimeUTC
                                                                Else
                                                                    myLogging.LogEvent("The extension of file " & item.RemoteFilename & " cannot be handled at this time. Skipping file. ", EventLogEntryType.Warning)
                                                                End If
                                                            End If
                                                        Catch ex As Exception
                                                            myLogging.LogEvent("Failed to copy file " & item.RemoteFilename & ": " & ex.Message, EventLogEntryType.Error)
                                                        End Try
                                                    End If
                                                Next

                                                ' The single newest file gets a local name made from
                                                ' the playlist id and the remote file's extension,
                                                ' rather than one from CopyFilesThread, and its
                                                ' cache flag is checked again.
                                                If playlist.FolderFiles = Server.PlaylistFolderFiles.LastModified AndAlso items.Count > 0 Then
                                                    item = CType(items(1), clsLocalDatabase.PlaylistItemDetail)
                                                    If playlist.CopyLocal = False Then
                                                        item.LocalFilename = item.RemoteFilename
                                                    Else
                                                        item.LocalFilename = item.NewFilename(playlist.DBID, System.IO.Path.GetExtension(item.RemoteFilename))
                                                        If usecache AndAlso myIO.FileInCache(item.RemoteFilename) Then
                                                            item.Cached = True
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                myLogging.LogEvent("Folder " & playlistitem.Folder & " does not exist on server.", EventLogEntryType.Error)
                                            End If
                                        End If
                                    Next
                            End Select
                        End If

                        ' Randomization, as the local database does it for this schedule, runs
                        ' once per matching playlist, after all of its items have been gathered.
                        items = myLocalDatabase.RandomizePlaylistItems(schedule, items)
                    End If
                Next

                Return items
            Catch ex As Exception
                ' Callers receive a plain Exception that carries only the message; the original
                ' exception type is not passed on.
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Background worker that makes a playlist's files present and feeds them to the viewer.
        ''' Parent, AssignmentType, Schedule, CopyLocal and PlaylistItems must be set before
        ''' StartThread runs. Parent receives the ready callbacks and has its Downloading flag
        ''' cleared at the end.
        ''' </summary>
        Public Class CopyFilesThread
            Public Parent As clsScheduler
            Public AssignmentType As ValneRio.IPoint.Server.AssignmentType
            Public Schedule As ValneRio.iPoint.clsLocalDatabase.Schedule
            Public _PlaylistItems As Collection
            Public CopyLocal As Boolean

            ''' <summary>
            ''' Setting this property removes expired entries from the collection that is passed in,
            ''' since the same object is stored, so the caller's collection is changed too.
            ''' </summary>
            Public Property PlaylistItems As Collection
                Get
                    Return _PlaylistItems
                End Get
                Set(value As Collection)
                    _PlaylistItems = value

                    If _PlaylistItems Is Nothing Then
                        myLogging.LogDebug("Set PlaylistItems nothing")
                        Exit Property
                    End If
                    ' Walks backward because Collection is 1-based and removing an entry shifts
                    ' the later ones down. Example: with 3 items and item 2 expired, the loop
                    ' visits 3, then removes 2, then visits 1, and none is skipped.
                    For position As Integer = _PlaylistItems.Count To 1 Step -1
                        If CType(PlaylistItems(position), iPoint.clsLocalDatabase.PlaylistItemDetail).Expired Then
                            _PlaylistItems.Remove(position)
                        End If
                    Next
                    ' value is the same object as _PlaylistItems, so this count is taken after the
                    ' expired entries were removed.
                    myLogging.LogDebug("Set PlaylistItems " & value.Count)
                End Set
            End Property

            ''' <summary>
            ''' Two paths follow. With CopyLocal set, missing files are copied from the cache or the
            ''' server. Without it, files are only checked for existence. Either way, the first
            ''' present file starts playback and later ones are appended. Finally clears
            ''' Parent.Downloading on every exit, including the early Exit Sub calls.
            ''' </summary>
            Public Sub StartThread()

                Try
                    Dim playlistcomplete As Boolean = False
                    ' Counts files handled in this batch; it is used only for the summary log
                    ' line.
                    Dim downloaded As Integer = 0
                    Dim downloaderror As Integer = 0
                    ' Makes sure the batch-start event is logged once, and only when at least one
                    ' file has to be fetched.
                    Dim started As Boolean = False


                    If CopyLocal Then

                        For index As Integer = 1 To PlaylistItems.Count
                            ' Leaves as soon as the viewer is stopping or the server drops. The
                            ' summary is then not logged, but Finally still runs.
                            If myViewer.Stopping Then
                                Exit Sub
                            End If
                            If myServer.Connected = False Then Exit Sub

                            Dim remotefileinfo As ValneRio.IPoint.IOFileInfo

                            Try
                                ' Items without a local name get one built from the schedule's
                                ' playlist id and the remote file's extension.
                                If CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LocalFilename Is Nothing Then
                                    CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LocalFilename = CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).NewFilename(Schedule.PlaylistID, System.IO.Path.GetExtension(CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).RemoteFilename))
                                End If

                                ' Files already on disk skip the copy and go straight to the ready
                                ' handlers in the Else branch below.
                                CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).Present = System.IO.File.Exists(CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LocalFilename)

                                If CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).Present = False Then

                                    If started = False Then
                                        Select Case AssignmentType
                                            Case ValneRio.IPoint.Server.AssignmentType.VideoPlaylist
                                                myLogging.LogEvent("[Video] Starting file download batch.", EventLogEntryType.Information)
                                            Case ValneRio.IPoint.Server.AssignmentType.AudioPlaylist
                                                myLogging.LogEvent("[Audio] Starting file download batch.", EventLogEntryType.Information)
                                        End Select
                                        started = True
                                    End If

                                    ' Items not found in the cache are fetched from the server.
                                    ' Both success and a socket error jump to the shared step at
                                    ' [continue], which decides Present from the disk again.
                                    If myIO.FileInCache(CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).RemoteFilename) = False Then
                                        Try
                                            remotefileinfo = _server.FileInfo(myServer._clientid, CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).RemoteFilename)
                                            myIO.CopyFile(AssignmentType, CopyLocal, remotefileinfo, CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LocalFilename, index, PlaylistItems.Count)

                                            GoTo [continue]
                                        Catch ex As System.Net.Sockets.SocketException
                                            GoTo [continue]
                                        End Try
                                    End If
                                    ' Cache hit: the cached file is copied to the local name, and
                                    ' its creation, access and write times are copied too, so the
                                    ' local file carries the same timestamps.
                                    remotefileinfo = myIO.FileInfo(myIO.CachedFile(CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).RemoteFilename))
                                    System.IO.File.Copy(myIO.CachedFile(CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).RemoteFilename), CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LocalFilename)
                                    System.IO.File.SetCreationTimeUtc(CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LocalFilename, remotefileinfo.CreationTimeUTC)
                                    System.IO.File.SetLastAccessTimeUtc(CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LocalFilename, remotefileinfo.LastAccessTimeUTC)
                                    System.IO.File.SetLastWriteTimeUtc(CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LocalFilename, remotefileinfo.LastWriteTimeUTC)
                                    downloaded -= 1

[continue]:
                                    ' Present is read again from the disk, so a copy that failed
                                    ' without throwing leaves the item not present, and it is not
                                    ' handed to the viewer.
                                    CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).Present = System.IO.File.Exists(CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LocalFilename)

                                    If CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).Present = True Then
                                        CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LastModified = remotefileinfo.LastWriteTimeUTC
                                    End If
                                    ' Web addresses count as present whether or not a local file
                                    ' exists.
                                    If CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).RemoteFilename.ToUpper.StartsWith("HTTP://") Then
                                        CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).Present = True
                                    End If

                                    ' Mirrors Present and LastModified into the layer's own item
                                    ' at the same position. This relies on the layer's collection
                                    ' being in the same order and having at least as many entries
                                    ' as this one.
                                    Select Case AssignmentType
                                        Case ValneRio.IPoint.Server.AssignmentType.VideoPlaylist
                                            If myViewer IsNot Nothing Then
                                                If myViewer.VideoLayer IsNot Nothing Then
                                                    If myViewer.VideoLayer.PlaylistItems IsNot Nothing Then
                                                        CType(myViewer.VideoLayer.PlaylistItems(index), ValneRio.iPoint.clsLocalDatabase.PlaylistItemDetail).Present = CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).Present
                                                        CType(myViewer.VideoLayer.PlaylistItems(index), ValneRio.iPoint.clsLocalDatabase.PlaylistItemDetail).LastModified = CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LastModified
                                                    End If
                                                End If
                                            End If

                                        Case ValneRio.IPoint.Server.AssignmentType.AudioPlaylist
                                            If myViewer IsNot Nothing Then
                                                If myViewer.AudioLayer IsNot Nothing Then
                                                    If myViewer.AudioLayer.PlaylistItems IsNot Nothing Then
                                                        CType(myViewer.AudioLayer.PlaylistItems(index), ValneRio.iPoint.clsLocalDatabase.PlaylistItemDetail).Present = CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).Present
                                                        CType(myViewer.AudioLayer.PlaylistItems(index), ValneRio.iPoint.clsLocalDatabase.PlaylistItemDetail).LastModified = CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LastModified
                                                    End If
                                                End If
                                            End If
                                    End Select

                                    downloaded += 1

                                    ' Only items that ended up present reach the viewer. The first
                                    ' one restarts the playlist, and each later one is appended.
                                    If CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).Present = True Then
                                        If playlistcomplete = False Then
                                            Parent.StartPlaylistFirstFileReady(AssignmentType, Schedule, PlaylistItems(index))
                                            playlistcomplete = True
                                        Else
                                            Parent.StartPlaylistFileReady(AssignmentType, Schedule, PlaylistItems(index))
                                        End If
                                    End If
                                Else
                                    If playlistcomplete = False Then
                                        Parent.StartPlaylistFirstFileReady(AssignmentType, Schedule, PlaylistItems(index))
                                        playlistcomplete = True
                                    Else
                                        Parent.StartPlaylistFileReady(AssignmentType, Schedule, PlaylistItems(index))
                                    End If
                                End If
                            Catch ex As System.Threading.ThreadAbortException
                                downloaderror += 1
                            Catch ex As Exception
                                Select Case AssignmentType
                                    Case ValneRio.IPoint.Server.AssignmentType.VideoPlaylist
                                        myLogging.LogEvent("[Video] File download batch error: " & VB.Replace(ex.Message, vbCrLf, "") & " on file " & CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).RemoteFilename & ".", EventLogEntryType.Error)
                                    Case ValneRio.IPoint.Server.AssignmentType.AudioPlaylist
                                        myLogging.LogEvent("[Audio] File download batch error: " & VB.Replace(ex.Message, vbCrLf, "") & " on file " & CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).RemoteFilename & ".", EventLogEntryType.Error)
                                End Select
                                downloaderror += 1
                            End Try
                        Next

                        ' A summary is logged only if something was attempted. Example: one video
                        ' file done and none failed gives "[Video] File download batch completed.
                        ' Completed: 1 file. Errors: 0 files. ". For other assignment types,
                        ' result starts empty and the prefix is left out.
                        If downloaded > 0 Or downloaderror > 0 Then
                            Dim result As String

                            Select Case AssignmentType
                                Case ValneRio.IPoint.Server.AssignmentType.VideoPlaylist
                                    result = "[Video] "
                                Case ValneRio.IPoint.Server.AssignmentType.AudioPlaylist
                                    result = "[Audio] "
                            End Select

                            result &= "File download batch completed. Completed: "
                            If downloaded = 1 Then
                                result &= downloaded & " file. "
                            Else
                                result &= downloaded & " files. "
                            End If
                            result &= "Errors: "
                            If downloaderror = 1 Then
                                result &= downloaderror & " file. "
                            Else
                                result &= downloaderror & " files. "
                            End If
                            myLogging.LogEvent(result, EventLogEntryType.Information)
                        End If
                    Else

                        ' Without local copying nothing is fetched. Each file is only checked
                        ' where LocalFilename points, and missing files are logged and counted as
                        ' errors.
                        For index As Integer = 1 To PlaylistItems.Count
                            If CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LocalFilename Is Nothing Then
                                CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LocalFilename = CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).NewFilename(Schedule.PlaylistID, System.IO.Path.GetExtension(CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).RemoteFilename))
                            End If

                            CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).Present = System.IO.File.Exists(CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).LocalFilename)

                            If CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).Present = True Then
                                downloaded += 1

                                If playlistcomplete = False Then
                                    Parent.StartPlaylistFirstFileReady(AssignmentType, Schedule, PlaylistItems(index))
                                    playlistcomplete = True
                                Else
                                    Parent.StartPlaylistFileReady(AssignmentType, Schedule, PlaylistItems(index))
                                End If
                            Else
                                Select Case AssignmentType
                                    Case ValneRio.IPoint.Server.AssignmentType.VideoPlaylist
                                        myLogging.LogEvent("[Video] File " & CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).RemoteFilename & " does not exist.", EventLogEntryType.Error)
                                    Case ValneRio.IPoint.Server.AssignmentType.AudioPlaylist
                                        myLogging.LogEvent("[Audio] File " & CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail).RemoteFilename & " does not exist.", EventLogEntryType.Error)
                                End Select
                                downloaderror += 1
                            End If
                        Next

                        If downloaded > 0 Or downloaderror > 0 Then
                            Dim result As String

                            Select Case AssignmentType
                                Case ValneRio.IPoint.Server.AssignmentType.VideoPlaylist
                                    result = "[Video] "
                                Case ValneRio.IPoint.Server.AssignmentType.AudioPlaylist
                                    result = "[Audio] "
                            End Select

                            result &= "File download batch completed. Completed: "
                            If downloaded = 1 Then
                                result &= downloaded & " file. "
                            Else
                                result &= downloaded & " files. "
                            End If
                            result &= "Errors: "
                            If downloaderror = 1 Then
                                result &= downloaderror & " file. "
                            Else
                                result &= downloaderror & " files. "
                            End If
                            myLogging.LogEvent(result, EventLogEntryType.Information)
                        End If
                    End If

                    ' Writes one debug line per item with its sequence, names, cache flag, player
                    ' type and presence, so the final state of the batch can be checked.
                    For index As Integer = 1 To PlaylistItems.Count
                        With CType(PlaylistItems(index), iPoint.clsLocalDatabase.PlaylistItemDetail)
                            myLogging.LogDebug(.Sequence & " " & .RemoteFilename & " " & .LocalFilename & " " & .Cached & " " & .PlayerType & " " & .Present)
                        End With
                    Next

                Catch ex As System.Threading.ThreadAbortException
                Catch ex As Exception
                    myLogging.LogEvent("File download batch error: " & VB.Replace(ex.Message, vbCrLf, ""), EventLogEntryType.Error)
                Finally
                    ' Clearing the flag in Finally means no return path, exception or abort leaves
                    ' the parent marked as still downloading.
                    Parent.Downloading = False
                End Try
            End Sub
        End Class


    End Class
End Class
