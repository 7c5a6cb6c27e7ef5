''' <summary>
''' Finds a working folder, maps remote media paths onto a local cache, copies a remote file chunk
''' by chunk into a local file, and clears a playlist's local folder. TempFolder tries the player's
''' setting, then the config file, then My Documents, and DeletePlaylistFolder builds its target
''' under it. FileInCache checks on disk the path that CachedFile maps when folder synchronization
''' is on. FileInfo fills the same IOFileInfo shape that CopyFile reads its remote times from.
''' CopyFile relies on shared state: _server, myServer._clientid, myViewer.Stopping and myLogging.
''' </summary>
Public Class clsIO

    ''' <summary>
    ''' An empty or missing value from one source falls through to the next, and any exception
    ''' returns My Documents, so callers get a path rather than an error.
    ''' </summary>
    Public ReadOnly Property TempFolder() As String
        Get
            Try

                If myPlayer IsNot Nothing AndAlso myPlayer.Player IsNot Nothing AndAlso myPlayer.Player.TempFolder IsNot Nothing Then
                    Dim ret As String = myPlayer.Player.TempFolder
                    If ret <> "" Then
                        Return ret
                    End If
                End If
                If myLogging IsNot Nothing Then
                    Dim ret As String = myLogging.GetConfigFileSetting(_configfile, "TempFolder")
                    ' GetConfigFileSetting may give Nothing; turning that into "" lets one
                    ' comparison reject both missing and empty settings.
                    If ret Is Nothing Then ret = ""
                    If ret <> "" Then
                        Return ret
                    End If
                End If
                Return My.Computer.FileSystem.SpecialDirectories.MyDocuments
            Catch
                Return My.Computer.FileSystem.SpecialDirectories.MyDocuments
            End Try



        End Get
    End Property


    ''' <summary>
    ''' Only TCP mode copies anything; HTTP sources are skipped. CurrentFileNumber and TotalFiles
    ''' only shape the log text, and TotalFiles = -1 drops the "n of m" part.
    ''' </summary>
    Public Sub CopyFile(ByVal AssignmentType As Server.AssignmentType, ByVal OverTCP As Boolean, ByVal RemoteFile As IOFileInfo, ByVal LocalFilename As String, Optional ByVal CurrentFileNumber As Double = -1, Optional ByVal TotalFiles As Double = -1)
        Dim StreamOut As System.IO.FileStream = Nothing
        Try
            ' Read before copying so the new local file can be stamped with the remote file's
            ' times once it is complete.
            Dim CreationTimeUTC As Date = RemoteFile.CreationTimeUTC
            Dim LastAccessTimeUTC As Date = RemoteFile.LastAccessTimeUTC
            Dim LastWriteTimeUTC As Date = RemoteFile.LastWriteTimeUTC
            Dim Attributes As Integer = RemoteFile.Attributes
            Dim Position As Integer = 0
            Dim Offset As Long = 0
            ' Each request asks for 32768 bytes. Offset grows by a whole chunk per non-empty
            ' block, even a short one, so it counts chunks times 32768.
            Dim ChunkSize As Integer = 32768

            If RemoteFile.FullName.ToUpper().StartsWith("HTTP://") Then
                Exit Sub
            End If
            If OverTCP Then
                Dim logText As String
                If TotalFiles = -1 Then
                    logText = "Copying file (tcpip mode) "
                Else
                    logText = "Copying file (tcpip mode) " & CurrentFileNumber & " of " & TotalFiles & " "
                End If
                Select Case AssignmentType
                    Case Server.AssignmentType.VideoPlaylist
                        logText = "[Video] " & logText
                    Case Server.AssignmentType.AudioPlaylist
                        logText = "[Audio] " & logText
                End Select
                myLogging.LogEvent(logText & RemoteFile.FullName & " to " & LocalFilename, EventLogEntryType.Information)
                StreamOut = New System.IO.FileStream(LocalFilename, IO.FileMode.Create, IO.FileAccess.Write)
                Dim buf() As Byte
                Do
                    ' With no server the copy returns at once; the Finally block still closes the
                    ' stream.
                    If _server Is Nothing Then Exit Sub
                    ' Position is an Integer, so small offsets go as byte positions and larger
                    ' ones as a negative chunk index. For example, Offset 1,999,994,880 is sent as
                    ' is, but 2,000,027,648 (61036 chunks) is sent as -61036.
                    If Offset < 2000000000 Then
                        Position = CInt(Offset)
                    Else
                        Position = CInt(-(Offset / ChunkSize))
                    End If
                    buf = _server.GetFile(myServer._clientid, RemoteFile.FullName, Position, ChunkSize)
                    ' An empty block marks the end of the file. The loop also ends when the viewer
                    ' is stopping, which leaves the last block non-empty.
                    If buf.Length = 0 Then
                        StreamOut.Write(buf, 0, 0)
                    Else
                        StreamOut.Write(buf, 0, buf.Length)
                        Offset += ChunkSize
                    End If
                Loop Until buf.Length = 0 Or myViewer.Stopping
                StreamOut.Close()
                ' A copy cut short by the viewer's stop is no copy: the part is deleted.
                If buf.Length <> 0 Then
                    IO.File.Delete(LocalFilename)
                    Exit Sub
                End If

                ' Done after Close, so no later write to the stream can move the last-write time
                ' again.
                IO.File.SetCreationTimeUtc(LocalFilename, CreationTimeUTC)
                IO.File.SetLastAccessTimeUtc(LocalFilename, LastAccessTimeUTC)
                IO.File.SetLastWriteTimeUtc(LocalFilename, LastWriteTimeUTC)
                Dim localFile As New IO.FileInfo(LocalFilename)
                localFile.IsReadOnly = False
                myLogging.LogDebug(logText & RemoteFile.FullName & " to " & LocalFilename & " done")
            End If

        Catch ex As Threading.ThreadAbortException
            ' A thread abort is only logged. Other errors are logged and rethrown as a plain
            ' Exception that carries just the message, losing the original type and stack.
            myLogging.LogDebug("error in copyfile: " & ex.Message)
        Catch ex As Exception
            myLogging.LogDebug("error in copyfile: " & ex.Message)
            Throw New Exception(ex.Message)
        Finally
            ' A copy that ends early, or fails, lets go of the local file too.
            If StreamOut IsNot Nothing Then StreamOut.Close()
        End Try
    End Sub


    ''' <summary>
    ''' True only when CachedFile maps the name and a file exists at that path; any error gives
    ''' False.
    ''' </summary>
    Public Function FileInCache(ByVal Filename As String) As Boolean
        Try
            Dim cachedPath As String = CachedFile(Filename)
            If cachedPath Is Nothing Then Return False
            If IO.File.Exists(cachedPath) Then
                Return True
            End If
            Return False

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gives Nothing when there is no player, synchronization is off, RemoteFolder is empty, the
    ''' file lies outside it, or an error occurs.
    ''' </summary>
    Public Function CachedFile(ByVal filename As String) As String
        Try

            If myPlayer.Player IsNot Nothing Then
                Dim RemoteFolder As String = myPlayer.Player.RemoteFolder
                Dim LocalFolder As String = myPlayer.Player.LocalFolder
                Dim LocalFile As String = ""
                ' Maps a file under RemoteFolder onto LocalFolder, matching the folder up to its
                ' separator case-insensitively. For example, "\\srv\media\a\b.mp4" with RemoteFolder
                ' "\\srv\media" and LocalFolder "C:\cache" becomes "C:\cache\a\b.mp4".
                If myPlayer.Player.FolderSynchronization AndAlso RemoteFolder <> "" Then
                    ' Adding the separator keeps "\\srv\media2\x" from matching a RemoteFolder of
                    ' "\\srv\media".
                    If filename.ToUpper.StartsWith(RemoteFolder.ToUpper().TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar) Then
                        If Not LocalFolder.EndsWith("\") Then LocalFolder += "\"
                        ' Cuts by RemoteFolder's length as given, so its trailing separator, if
                        ' any, goes here; otherwise the next step strips the leading one.
                        LocalFile = filename.Substring(Len(RemoteFolder))
                        If LocalFile.StartsWith("\") Then LocalFile = LocalFile.Substring(1)
                        LocalFile = LocalFolder & LocalFile
                        Return LocalFile
                    End If
                End If
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Attributes are stored as an Integer. Failures go to the event log as errors and are rethrown
    ''' with only the message.
    ''' </summary>
    Public Function FileInfo(ByVal filename As String) As IOFileInfo
        Try
            Dim fi As New System.IO.FileInfo(filename)

            Return New IOFileInfo() With {
                .Name = fi.Name,
                .FullName = fi.FullName,
                .CreationTimeUTC = fi.CreationTimeUtc,
                .LastAccessTimeUTC = fi.LastAccessTimeUtc,
                .LastWriteTimeUTC = fi.LastWriteTimeUtc,
                .Attributes = CInt(fi.Attributes)
            }
        Catch ex As Exception
            myLogging.LogEvent("FileInfo: " & ex.Message, EventLogEntryType.Error)
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' DebuggerNonUserCode keeps the debugger from treating this method as user code, so the
    ''' exceptions caught here from locked files are less likely to break a debugging session.
    ''' </summary>
    <DebuggerNonUserCode>
    Public Sub DeletePlaylistFolder(ByVal PlaylistID As Double)
        ' delete playlist's local folder
        myLogging.LogDebug("DeletePlaylistFolder " & PlaylistID)
        Dim LocalFolder As String = ""
        Try
            ' The folder is TempFolder\ccProgramCompany\PlaylistID, with the Double written by
            ' default conversion, for example 12 as "12".
            LocalFolder = TempFolder & "\" & ccProgramCompany & "\" & PlaylistID
            Try
                ' This non-recursive delete works only on an empty folder; its failure is
                ' swallowed and the slower path below takes over.
                If IO.Directory.Exists(LocalFolder) Then
                    myLogging.LogDebug("Deleting folder (c2): " & LocalFolder)
                    IO.Directory.Delete(LocalFolder)
                End If
            Catch ex As Exception
            End Try
            If IO.Directory.Exists(LocalFolder) Then
                Dim LocalDirectory As New IO.DirectoryInfo(LocalFolder)
                For Each fi As IO.FileInfo In LocalDirectory.GetFiles()
                    ' Each file gets up to ten tries, 10 ms apart. Only the tenth failure is
                    ' logged, and the loop then moves on to the next file.
                    For i = 1 To 10
                        Try
                            If IO.File.Exists(fi.FullName) Then
                                myLogging.LogDebug("Deleting file (c3): " & fi.FullName)
                                IO.File.Delete(fi.FullName)
                            End If
                            Exit For
                        Catch ex As Exception
                            If i = 10 Then
                                myLogging.LogDebug("Failed to delete file " & fi.FullName & ": " & ex.Message)
                            Else
                                Threading.Thread.Sleep(10)
                            End If
                        End Try
                    Next
                Next
                ' The recursive delete also removes subfolders, which the file loop does not
                ' reach, with the same ten-try retry.
                For i = 1 To 10
                    Try
                        If IO.Directory.Exists(LocalFolder) Then
                            myLogging.LogDebug("Deleting folder (c4): " & LocalFolder)
                            IO.Directory.Delete(LocalFolder, True)
                        End If
                        Exit For
                    Catch ex As Exception
                        If i = 10 Then
                            myLogging.LogDebug("Failed to delete playlist folder " & LocalFolder & ": " & ex.Message)
                        Else
                            Threading.Thread.Sleep(10)
                        End If
                    End Try
                Next

            End If
            myLogging.LogDebug("DeletePlaylistFolder " & PlaylistID & " done.")
        Catch ex As Exception
            ' Errors outside the retries go to the event log as errors, and the method returns
            ' without throwing.
            myLogging.LogEvent(ex.Message, EventLogEntryType.Error)
        End Try

    End Sub
End Class
