' Handles server calls that track player status and thumbnails, start player folder
' synchronization, manage files under a configured home folder, and read or add groups. Thumbnails
' arrive as serialized Bitmap bytes and are re-encoded as JPEG into a temp folder. Depending on
' the system-wide FTP upload mode, a copy is then pushed to an FTP site, or later removed from it,
' on a background thread. Player checks look up the caller's player collection in Players by
' connection ID and match on DBID. The six Home* methods that take a folder build a path from the
' HomeFolder setting and pass it through CheckInsideHomeFolder before touching the disk. Most
' public methods rethrow failures as a new Exception carrying only the message, so the original
' type and stack trace do not reach the caller.
Imports System.Net.Mail
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Net.Sockets
Imports Microsoft.Win32

Imports ValneRio.IPoint.modProductInfo
Imports ValneRio.IPoint.modFunctions
Imports ValneRio.IPoint.modServer

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer


    ''' <summary>
    ''' Synchronizes the Player Application folder to download missing files and folders.
    ''' </summary>
    ''' <param name="ConnectionID"></param>
    ''' <param name="name"></param>
    Public Sub SynchronizeFolder(ByVal ConnectionID As System.Guid, ByVal name As String) Implements IServer.SynchronizeFolder
        ' Failures anywhere in the method, including the logon and not-found checks, land in the
        ' outer Catch, which logs them and rethrows.
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim bFound As Boolean = False

            ' Iterating a shallow clone of the table means other threads can add or remove entries
            ' while this loop runs without breaking the enumeration. Names match
            ' case-insensitively, and every matching entry gets its own tSynchronizeFolder, not
            ' just the first.
            For Each _conninfo In CType(_playerapplications.Clone, Hashtable)
                ' This per-entry Try silently skips an entry that is not a usable ConnectionInfo,
                ' and the loop goes on to the next one.
                Try
                    Dim co As ConnectionInfo = _conninfo.value

                    If co.Name.ToLower() = name.ToLower() Then
                        bFound = True
                        Dim notify As New tSynchronizeFolder
                        notify.Parent = Me
                        notify.conninfo = co

                        ' A connected player is notified on a new thread, so this call does not
                        ' wait for the send. A disconnected one has the request queued in its
                        ' Notifications list instead.
                        If co.ActiveConnection Then
                            Dim t As New Threading.Thread(AddressOf notify.Send)
                            t.Start()
                        Else
                            co.Notifications.Add(notify)
                        End If
                    End If
                Catch
                End Try
            Next

            ' bFound only records that a name matched. Whether the send succeeds is not known
            ' here, because Send runs later on its own thread.
            If Not bFound Then Throw New Exception("Player " & name & " is not connected.")

            LogEvent("Player " & name & " folder synchronization initiated", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("SynchronizeFolder: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Confirms that value is one of the players registered under ConnectionID, matching on DBID,
    ''' then raises a playlist-info event through _notify with the caller's own value object.
    ''' </summary>
    Public Sub UpdatePlaylistInfo(ByVal ConnectionID As System.Guid, ByVal value As IServer.Player, ByVal CurrentPlaylistName As String, ByVal CurrentPlaylistFilename As String, ByVal CurrentPlaylistSequence As String, ByVal CurrentTelevisionChannel As Double, ByVal NextPlaylistName As String, ByVal NextPlaylistAt As Date) Implements IServer.UpdatePlaylistInfo
        Try
            'Check if already connected
            Dim bFound As Boolean = False
            ' The scan holds a lock on the player collection, so it does not run while other code
            ' holding the same lock changes it. The lock is released before the event is raised.
            SyncLock Players(ConnectionID)
                Dim _players As Collection = Players(ConnectionID)
                ' A VB Collection is 1-based, hence 1 To Count. An empty collection skips the
                ' loop, leaves bFound False and produces the "does not exist" error.
                For i As Integer = 1 To _players.Count
                    Dim _compare As Player = _players(i)

                    If _compare.DBID = value.DBID Then
                        bFound = True
                        Exit For
                    End If
                Next
            End SyncLock

            'Not connected
            If Not bFound Then Throw New Exception("Player " & value.Name & " does not exist.")
            _notify.PlayerPlaylistInfoEvent(value, CurrentPlaylistName, CurrentPlaylistFilename, CurrentPlaylistSequence, NextPlaylistName, NextPlaylistAt)

        Catch ex As Exception
            LogEvent("UpdatePlaylistInfo: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' The attribute marks the method as non-user code, so the debugger steps over it.
    ''' </summary>
    <DebuggerNonUserCode()>
    Public Sub UpdateThumbnail(ByVal ConnectionID As System.Guid, ByVal value As IServer.Player, ByVal Thumbnail() As Byte) Implements IServer.UpdateThumbnail
        Try
            'Check if already connected
            Dim bFound As Boolean = False
            ' _compare keeps the matched player after Exit For. That stored object, not the
            ' caller's value, goes to SaveThumbnailFile, so the file name and FTP settings come
            ' from the server's copy.
            Dim _compare As Player
            Dim _players As Collection = Players(ConnectionID)
            For i As Integer = 1 To _players.Count
                _compare = _players(i)

                If _compare.DBID = value.DBID Then
                    bFound = True
                    Exit For
                End If
            Next

            'Not connected
            If Not bFound Then Throw New Exception("Player " & value.Name & " does not exist.")

            ' Save and upload failures are swallowed here so the thumbnail event below still fires
            ' with the received bytes.
            Try
                SaveThumbnailFile(ConnectionID, _compare, Thumbnail)
            Catch ex As Exception
            End Try

            _notify.PlayerThumbnailEvent(value, Thumbnail)
        Catch ex As Exception
            ' The connection ID is included in the log line so a failing client can be identified.
            LogEvent("UpdateThumbnail: " & ConnectionID.ToString & " " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False for a caller that is not logged on. If an exception is caught, the function
    ''' falls through and returns the Boolean default, False.
    ''' </summary>
    Public Function ThumbnailNeeded(ByVal ConnectionID As System.Guid) As Boolean Implements IServer.ThumbnailNeeded
        Try
            If LoggedOn(ConnectionID) Then
                'First connection is the Plug-in
                If _schedulerapplications.Count > 0 Then
                    Return True
                Else
                    ' With no scheduler application registered, the answer is the cached flag
                    ' maintained by CalculateThumbnailNeeded.
                    Return _thumbnailNeeded
                End If
            Else
                Return False
            End If
        Catch ex As Exception

        Finally

        End Try
    End Function

    ''' <summary>
    ''' In this method the flag is only ever set to True, never cleared. Once any player has
    ''' FTPUpload, or the mode is All, the flag stays True.
    ''' </summary>
    Private Sub CalculateThumbnailNeeded(ByVal ConnectionID As Guid)
        Try
            Dim _players As Collection = Players(ConnectionID)
            For Each _pl As Player In _players
                If _pl.FTPUpload Then _thumbnailNeeded = True
            Next

            ' CInt on the setting throws if it is missing or not numeric. The empty Catch then
            ' leaves the flag unchanged.
            If CInt(GetSetting(_SystemGuid, "FTP upload mode")) = FTPUploadPlayersMode.All Then _thumbnailNeeded = True
        Catch ex As Exception

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Decodes the serialized Bitmap, writes it as a JPEG under the temp Thumbnails folder, then
    ''' queues an FTP upload chosen by the upload mode. Decode or write errors are rethrown, while
    ''' FTP setup errors are ignored.
    ''' </summary>
    Private Sub SaveThumbnailFile(ByVal ConnectionID As System.Guid, ByVal pl As Player, ByVal Thumbnail() As Byte)
        Try
            ' DeleteThumbnailFile builds the same folder path, so the two methods agree on where
            ' the file lives.
            Dim _dirTemp As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & ccProgramCompany & "\" & ccProgramName & "\Thumbnails"

            If Not System.IO.Directory.Exists(_dirTemp) Then
                System.IO.Directory.CreateDirectory(_dirTemp)
            End If

            ' Replacing "/" keeps the name a single file. For example, player "Hall/Left" gives
            ' "Hall_Left" plus the thumbnail extension, not a subfolder.
            Dim _filename As String = _dirTemp & "\" & pl.Name.Replace("/", "_") & ccThumbnailExtension

            If System.IO.Directory.Exists(_dirTemp) Then
                Dim ms As New System.IO.MemoryStream(Thumbnail)
                Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                ' With this binder, a stream naming any type other than Bitmap raises
                ' SerializationException, which reaches the outer Catch and is rethrown.
                bf.Binder = New ThumbnailBitmapBinder()
                Dim b As Bitmap = bf.Deserialize(ms)

                If System.IO.File.Exists(_filename) Then System.IO.File.Delete(_filename)
                Dim jpg As New System.IO.MemoryStream
                ' The image is re-encoded as JPEG whatever format the sender used.
                b.Save(jpg, Imaging.ImageFormat.Jpeg)
                System.IO.File.WriteAllBytes(_filename, jpg.ToArray)
                jpg.Dispose()
                b.Dispose()
                ms.Dispose()

                'Upload to the players FTP Site
                Try
                    Dim _create As New tCreateFTPThumbnail
                    ' The mode is a system-wide setting read under _SystemGuid, while All mode
                    ' takes the server and credentials from the caller's ConnectionID settings.
                    Dim _mode As FTPUploadPlayersMode = CInt(GetSetting(_SystemGuid, "FTP upload mode"))
                    Dim bUpload As Boolean = False

                    ' All uploads every player with the connection-level settings.
                    ' UsePlayerSettings uploads only players with FTPUpload set, using their own
                    ' settings. Any other mode value leaves bUpload False, so nothing is uploaded.
                    Select Case _mode
                        Case FTPUploadPlayersMode.All
                            _create.Server = GetSetting(ConnectionID, "FTP server")
                            _create.Folder = GetSetting(ConnectionID, "FTP folder")
                            _create.Username = GetSetting(ConnectionID, "FTP username")
                            _create.Password = GetSetting(ConnectionID, "FTP password")
                            Dim _name As String = pl.Name
                            If _name.Contains("/") Then _name = _name.Replace("/", "_")
                            ' GetFileNameWithoutExtension drops everything from the last dot.
                            ' Player "Lobby.v2" is uploaded as "Lobby" plus the extension, while
                            ' the local file keeps "Lobby.v2".
                            _create.Filename = System.IO.Path.GetFileNameWithoutExtension(_name) & ccThumbnailExtension
                            bUpload = True

                        Case FTPUploadPlayersMode.UsePlayerSettings
                            If pl.FTPUpload Then
                                _create.Server = pl.FTPServer
                                _create.Folder = pl.FTPFolder
                                _create.Username = pl.FTPUsername
                                _create.Password = pl.FTPPassword

                                ' A non-empty FTPFilename is used verbatim with the extension
                                ' appended, so "front" becomes "front" plus the thumbnail
                                ' extension.
                                If pl.FTPFilename <> "" Then
                                    _create.Filename = pl.FTPFilename & ccThumbnailExtension
                                Else
                                    Dim _name As String = pl.Name
                                    If _name.Contains("/") Then _name = _name.Replace("/", "_")
                                    _create.Filename = System.IO.Path.GetFileNameWithoutExtension(_name) & ccThumbnailExtension
                                End If

                                bUpload = True
                            End If
                    End Select

                    If bUpload Then
                        ' The upload bytes are read back from the saved file, so the remote copy
                        ' matches what was written locally.
                        _create.Thumbnail = System.IO.File.ReadAllBytes(_filename)
                        ' The upload runs on its own thread. This method returns without waiting,
                        ' and the upload's result is not reported here.
                        Dim t As New Threading.Thread(AddressOf _create.Create)
                        t.Start()
                    End If
                Catch
                End Try
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Only lets a serialized Bitmap through when reading thumbnail data.
    ''' </summary>
    Private NotInheritable Class ThumbnailBitmapBinder
        Inherits System.Runtime.Serialization.SerializationBinder

        ''' <summary>
        ''' Matching uses the full type name only and ignores assemblyName. A Bitmap entry therefore
        ''' always resolves to the local System.Drawing.Bitmap type, and any other name throws.
        ''' </summary>
        Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type
            If typeName = GetType(Bitmap).FullName Then Return GetType(Bitmap)
            Throw New System.Runtime.Serialization.SerializationException("Unexpected type " & typeName & " in thumbnail data.")
        End Function
    End Class

    ''' <summary>
    ''' Local removal and remote removal sit in separate Try blocks. A failure in the first,
    ''' including the logon check, is swallowed and the FTP deletion still runs.
    ''' </summary>
    Private Sub DeleteThumbnailFile(ByVal ConnectionID As System.Guid, ByVal pl As Player)
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
            Dim _dirTemp As String = My.Computer.FileSystem.SpecialDirectories.Temp & "\" & ccProgramCompany & "\" & ccProgramName & "\Thumbnails"

            If Not System.IO.Directory.Exists(_dirTemp) Then
                System.IO.Directory.CreateDirectory(_dirTemp)
            End If

            ' The same name rule as SaveThumbnailFile is used, so the file deleted is the one that
            ' method wrote.
            Dim _filename As String = _dirTemp & "\" & pl.Name.Replace("/", "_") & ccThumbnailExtension
            If System.IO.Directory.Exists(_dirTemp) Then
                If System.IO.File.Exists(_filename) Then
                    System.IO.File.Delete(_filename)
                End If
            End If
        Catch
        End Try

        Try
            Dim _delete As New tDeleteFTPThumbnail
            Dim _mode As FTPUploadPlayersMode = CInt(GetSetting(_SystemGuid, "FTP upload mode"))
            Dim bDelete As Boolean = False
            ' The mode choice mirrors SaveThumbnailFile, so the remote name targeted here is the
            ' one that was uploaded.
            Select Case _mode
                Case FTPUploadPlayersMode.All
                    _delete.Server = GetSetting(ConnectionID, "FTP server")
                    _delete.Folder = GetSetting(ConnectionID, "FTP folder")
                    _delete.Username = GetSetting(ConnectionID, "FTP username")
                    _delete.Password = GetSetting(ConnectionID, "FTP password")
                    _delete.Filename = System.IO.Path.GetFileNameWithoutExtension(pl.Name.Replace("/", "_")) & ccThumbnailExtension
                    bDelete = True

                Case FTPUploadPlayersMode.UsePlayerSettings
                    If pl.FTPUpload Then
                        _delete.Server = pl.FTPServer
                        _delete.Folder = pl.FTPFolder
                        _delete.Username = pl.FTPUsername
                        _delete.Password = pl.FTPPassword

                        If pl.FTPFilename <> "" Then
                            _delete.Filename = pl.FTPFilename & ccThumbnailExtension
                        Else
                            _delete.Filename = System.IO.Path.GetFileNameWithoutExtension(pl.Name.Replace("/", "_")) & ccThumbnailExtension
                        End If

                        bDelete = True
                    End If
            End Select

            If bDelete Then
                ' The deletion runs on a background thread, and its outcome is not awaited.
                Dim t As New Threading.Thread(AddressOf _delete.Delete)
                t.Start()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Deletes .jpg files in fldr whose LastWriteTime is more than threshold seconds ago. The
    ''' player whose name matches the file also has its FTP copy removed.
    ''' </summary>
    Private Sub CheckForThumbnailDeletes(ByVal ConnectionID As Guid, fldr As String, threshold As Double)
        Try
            ' Create containing folder object.
            Dim directory As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(fldr)
            ' Get files in top directory only.
            Dim _files() As System.IO.FileInfo = directory.GetFiles("*.jpg", System.IO.SearchOption.TopDirectoryOnly)

            For Each _fi As System.IO.FileInfo In _files
                Try
                    ' With threshold 3600, a file last written at 10:00 qualifies once Now is past
                    ' 11:00.
                    If _fi.LastWriteTime.AddSeconds(threshold) < Now Then
                        System.IO.File.Delete(_fi.FullName)

                        Try
                            ' Players are looked up under _SystemGuid. A file matches when its
                            ' base name equals the player name with "/" replaced by "_".
                            For Each pl As Player In Players(_SystemGuid)
                                If System.IO.Path.GetFileNameWithoutExtension(_fi.FullName) = pl.Name.Replace("/", "_") Then

                                    Dim _delete As New tDeleteFTPThumbnail
                                    Dim _mode As FTPUploadPlayersMode = CInt(GetSetting(_SystemGuid, "FTP upload mode"))

                                    Dim bDelete As Boolean
                                    Select Case _mode
                                        Case FTPUploadPlayersMode.All
                                            _delete.Server = GetSetting(ConnectionID, "FTP server")
                                            _delete.Folder = GetSetting(ConnectionID, "FTP folder")
                                            _delete.Username = GetSetting(ConnectionID, "FTP username")
                                            _delete.Password = GetSetting(ConnectionID, "FTP password")
                                            ' In All mode the remote name is the local file's base
                                            ' name plus the thumbnail extension.
                                            _delete.Filename = System.IO.Path.GetFileNameWithoutExtension(_fi.FullName) & ccThumbnailExtension
                                            bDelete = True

                                        Case FTPUploadPlayersMode.UsePlayerSettings
                                            If pl.FTPUpload Then
                                                _delete.Server = pl.FTPServer
                                                _delete.Folder = pl.FTPFolder
                                                _delete.Username = pl.FTPUsername
                                                _delete.Password = pl.FTPPassword

                                                If pl.FTPFilename <> "" Then
                                                    _delete.Filename = pl.FTPFilename & ccThumbnailExtension
                                                Else
                                                    _delete.Filename = System.IO.Path.GetFileNameWithoutExtension(_fi.FullName) & ccThumbnailExtension
                                                End If

                                                bDelete = True
                                            End If
                                    End Select

                                    If bDelete Then
                                        Dim t As New Threading.Thread(AddressOf _delete.Delete)
                                        t.Start()
                                    End If

                                    ' Only the first player whose name matches the file is
                                    ' processed.
                                    Exit For
                                End If
                            Next
                        Catch
                        End Try

                        Exit For
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Creates a folder under the home folder. For example, home "D:\Home" with folder "Media"
    ''' creates "D:\Home\Media".
    ''' </summary>
    Public Sub HomeCreateFolder(ByVal ConnectionID As Guid, folder As String) Implements IServer.HomeCreateFolder
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            ' Appending "" turns a Nothing setting into "", so a missing HomeFolder gives the "No
            ' home folder" error.
            Dim _hmfld As String = GetSetting("*", "HomeFolder") & ""
            If _hmfld = "" Then Throw New Exception("No home folder set for your environment.")
            If folder & "" = "" Then Throw New Exception("Folder cannot be empty.")

            ' The separator is added so that "D:\Home" and "Media" join as "D:\Home\Media" and not
            ' "D:\HomeMedia".
            If Not _hmfld.EndsWith("\") Then _hmfld = _hmfld & "\"
            Dim _fld As String = _hmfld & folder
            ' The containment check runs before any existence test or disk change, so a path that
            ' escapes the home folder fails first.
            CheckInsideHomeFolder(_hmfld, _fld)
            If System.IO.Directory.Exists(_fld) Then Throw New Exception("Folder " & folder & " does already exist.")

            ' CreateDirectory also creates missing parent folders, so folder "a\b" creates both
            ' levels.
            System.IO.Directory.CreateDirectory(_fld)
        Catch ex As Exception
            ' Home* methods rethrow without logging, unlike the player and group methods.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Both the old and the new path must resolve inside the home folder. Directory.Move fails if
    ''' the target already exists, and that message is passed back to the caller.
    ''' </summary>
    Public Sub HomeRenameFolder(ByVal ConnectionID As Guid, OldFolder As String, NewFolder As String) Implements IServer.HomeRenameFolder
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            Dim _hmfld As String = GetSetting("*", "HomeFolder") & ""
            If _hmfld = "" Then Throw New Exception("No home folder set for your environment.")
            If OldFolder & "" = "" Or NewFolder & "" = "" Then Throw New Exception("Folder cannot be empty.")

            If Not _hmfld.EndsWith("\") Then _hmfld = _hmfld & "\"
            Dim _fld As String = _hmfld & OldFolder
            Dim _fldNew As String = _hmfld & NewFolder
            CheckInsideHomeFolder(_hmfld, _fld)
            CheckInsideHomeFolder(_hmfld, _fldNew)
            If Not System.IO.Directory.Exists(_fld) Then Throw New Exception("Folder " & OldFolder & " does not exist.")

            System.IO.Directory.Move(_fld, _fldNew)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Public Sub HomeDeleteFolder(ByVal ConnectionID As Guid, folder As String) Implements IServer.HomeDeleteFolder
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            Dim _hmfld As String = GetSetting("*", "HomeFolder") & ""
            If _hmfld = "" Then Throw New Exception("No home folder set for your environment.")
            If folder & "" = "" Then Throw New Exception("Folder cannot be empty.")

            If Not _hmfld.EndsWith("\") Then _hmfld = _hmfld & "\"
            Dim _fld As String = _hmfld & folder
            CheckInsideHomeFolder(_hmfld, _fld)
            If Not System.IO.Directory.Exists(_fld) Then Throw New Exception("Folder " & folder & " does not exist.")

            ' Without the recursive flag, Directory.Delete only removes an empty folder. A
            ' non-empty one raises an IOException whose message reaches the caller.
            System.IO.Directory.Delete(_fld)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a new file into an existing folder. For example, folder "Media" with filename "a.jpg"
    ''' gives "D:\Home\Media\a.jpg".
    ''' </summary>
    Public Sub HomeAddFile(ByVal ConnectionID As Guid, folder As String, filename As String, ByVal file() As Byte) Implements IServer.HomeAddFile
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            Dim _hmfld As String = GetSetting("*", "HomeFolder") & ""
            If _hmfld = "" Then Throw New Exception("No home folder set for your environment.")
            If folder & "" = "" Then Throw New Exception("Folder cannot be empty.")
            If filename & "" = "" Then Throw New Exception("File cannot be empty.")

            If Not _hmfld.EndsWith("\") Then _hmfld = _hmfld & "\"
            Dim _fld As String = _hmfld & folder
            If Not _fld.EndsWith("\") Then _fld = _fld & "\"
            Dim _fil As String = _fld & filename
            ' The check is made on the full file path, so a traversal hidden in either folder or
            ' filename is rejected.
            CheckInsideHomeFolder(_hmfld, _fil)
            If Not System.IO.Directory.Exists(_fld) Then Throw New Exception("Folder " & folder & " does not exist.")

            If System.IO.File.Exists(_fil) Then Throw New Exception("File " & filename & " does already exist.")

            ' FileMode.Create would overwrite, but the Exists check above already refuses existing
            ' files. Finally closes the stream even if Write fails.
            Dim fi As System.IO.FileStream = New System.IO.FileStream(_fil, System.IO.FileMode.Create)
            Try
                fi.Write(file, 0, file.Length)
            Finally
                fi.Close()
            End Try
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The old and new names live in the same folder, and both are checked for containment.
    ''' File.Move fails if the new name already exists.
    ''' </summary>
    Public Sub HomeRenameFile(ByVal ConnectionID As Guid, folder As String, oldfilename As String, newfilename As String) Implements IServer.HomeRenameFile
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            Dim _hmfld As String = GetSetting("*", "HomeFolder") & ""
            If _hmfld = "" Then Throw New Exception("No home folder set for your environment.")
            If folder & "" = "" Then Throw New Exception("Folder cannot be empty.")
            If oldfilename & "" = "" Or newfilename & "" = "" Then Throw New Exception("File cannot be empty.")

            If Not _hmfld.EndsWith("\") Then _hmfld = _hmfld & "\"
            Dim _fld As String = _hmfld & folder
            If Not _fld.EndsWith("\") Then _fld = _fld & "\"
            Dim _fil As String = _fld & oldfilename
            Dim _filnew As String = _fld & newfilename
            CheckInsideHomeFolder(_hmfld, _fil)
            CheckInsideHomeFolder(_hmfld, _filnew)
            If Not System.IO.File.Exists(_fil) Then Throw New Exception("File " & oldfilename & " does not exist.")

            System.IO.File.Move(_fil, _filnew)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Public Sub HomeDeleteFile(ByVal ConnectionID As Guid, folder As String, filename As String) Implements IServer.HomeDeleteFile
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            Dim _hmfld As String = GetSetting("*", "HomeFolder") & ""
            If _hmfld = "" Then Throw New Exception("No home folder set for your environment.")
            If folder & "" = "" Then Throw New Exception("Folder cannot be empty.")
            If filename & "" = "" Then Throw New Exception("File cannot be empty.")

            If Not _hmfld.EndsWith("\") Then _hmfld = _hmfld & "\"
            Dim _fld As String = _hmfld & folder
            If Not _fld.EndsWith("\") Then _fld = _fld & "\"
            Dim _fil As String = _fld & filename
            CheckInsideHomeFolder(_hmfld, _fil)
            If Not System.IO.File.Exists(_fil) Then Throw New Exception("File " & filename & " does not exist.")

            System.IO.File.Delete(_fil)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Both sides go through Path.GetFullPath, so ".." segments are resolved before comparing. The
    ''' base gets a trailing separator (the system's: GetFullPath gives "/" under Mono) so a sibling
    ''' such as "D:\Home2\x" does not pass for home "D:\Home". A request naming the home folder
    ''' itself, e.g. ".", resolves to "D:\Home" without the separator and is rejected too.
    ''' </summary>
    Private Shared Sub CheckInsideHomeFolder(ByVal homeFolder As String, ByVal path As String)
        Dim _base As String = System.IO.Path.GetFullPath(homeFolder)
        If Not _base.EndsWith(System.IO.Path.DirectorySeparatorChar) Then _base = _base & System.IO.Path.DirectorySeparatorChar
        Dim _full As String = System.IO.Path.GetFullPath(path)
        ' The comparison ignores case, so "d:\home\x" passes for base "D:\Home\".
        If Not _full.StartsWith(_base, StringComparison.OrdinalIgnoreCase) Then Throw New Exception("Path is outside the home folder.")
    End Sub

    ''' <summary>
    ''' Wraps every drive from DriveInfo.GetDrives in a 1-based VB Collection, in the order the
    ''' system returns them.
    ''' </summary>
    Public Function HomeDriveInfo(ByVal ConnectionID As Guid) As Microsoft.VisualBasic.Collection
        Dim _drives As New Microsoft.VisualBasic.Collection

        Dim allDrives() As System.IO.DriveInfo = System.IO.DriveInfo.GetDrives()
        Dim d As System.IO.DriveInfo

        For Each d In allDrives
            _drives.Add(d)
        Next

        Return _drives
    End Function

    Public Function Groups(ByVal ConnectionID As System.Guid) As Collection Implements IServer.Groups
        Dim dt As DataTable = Nothing

        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
            Dim _groups As New Collection
            ' Rows are read in name order, so callers receive the groups sorted by name.
            dt = Database.GetDataText(_DatabaseConnstr, "tblgroups", "select * from tblgroups order by name")

            For Each dr As DataRow In dt.Rows
                Dim newGroup As New Group
                newGroup.DBID = dr.Item("ID")
                newGroup.Name = dr.Item("Name")
                ' Appending "" maps a DBNull description to an empty string, while ID and Name are
                ' assigned directly.
                newGroup.Description = dr.Item("Description") & ""
                _groups.Add(newGroup)
            Next

            Return _groups
        Catch ex As Exception
            LogEvent("Groups: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                ' The Finally block disposes the table on both the success and the error path.
                If dt IsNot Nothing Then dt.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Rejects a duplicate name, inserts the row through a command-builder update, then reads back
    ''' the new ID by name and raises a Group added event.
    ''' </summary>
    Public Sub AddGroup(ByVal ConnectionID As System.Guid, ByVal value As IServer.Group) Implements IServer.AddGroup
        Dim dt As DataTable = Nothing
        Dim dr As DataRow
        Dim cmd As System.Data.OleDb.OleDbCommand
        Dim da As System.Data.OleDb.OleDbDataAdapter
        Dim cb As System.Data.OleDb.OleDbCommandBuilder

        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
            Dim iTop As Integer = Groups(ConnectionID).Count

            For i As Integer = 1 To iTop
                ' The comparison is case-insensitive, so "Sales" and "sales" count as the same
                ' group.
                If DirectCast(Groups(ConnectionID)(i), Group).Name.ToLower() = value.Name.ToLower Then
                    Throw New Exception("Group " & value.Name & " does already exists.")
                End If
            Next

            cmd = New System.Data.OleDb.OleDbCommand()
            cmd.CommandType = CommandType.TableDirect
            cmd.CommandText = "tblgroups"
            cmd.Connection = New System.Data.OleDb.OleDbConnection(_DatabaseConnstr)
            da = New System.Data.OleDb.OleDbDataAdapter(cmd)
            cb = New System.Data.OleDb.OleDbCommandBuilder(da)
            ' The generated SQL wraps table and column names in brackets, so names that are
            ' reserved words still work.
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            dt = New DataTable
            ' Fill supplies the schema that NewRow and the command builder's generated INSERT
            ' depend on.
            da.Fill(dt)

            dr = dt.NewRow
            dr("Name") = value.Name
            dr("Description") = value.Description
            dt.Rows.Add(dr)
            ' Update sends only rows in the Added state, which here is the single new row, as an
            ' INSERT.
            da.Update(dt)
            cmd.Connection.Close()
            cmd.Connection.Dispose()

            'get back new row's ID
            cmd.CommandType = CommandType.Text
            ' OleDb binds "?" placeholders by position, so the name given to the parameter is only
            ' a label.
            cmd.CommandText = "SELECT * FROM tblgroups " & "WHERE Name=?"
            cmd.Parameters.AddWithValue("Name", value.Name)
            cmd.Connection = New System.Data.OleDb.OleDbConnection(_DatabaseConnstr)
            da = New System.Data.OleDb.OleDbDataAdapter(cmd)
            dt = New DataTable
            da.Fill(dt)
            ' The ID is taken from the first row with that name, which relies on the uniqueness
            ' check at the top.
            value.DBID = dt.Rows(0).Item("ID")
            cmd.Connection.Close()
            cmd.Connection.Dispose()

            ' The event is raised after DBID has been set, so listeners receive the new ID.
            _notify.GroupEvent(Me, Notifications.EventAction.Added, value)
            LogEvent("Group " & value.Name & " added", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("AddGroup: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            ' Each disposal has its own Try, so one failure does not skip the others.
            Try
                If dt IsNot Nothing Then dt.Dispose()
            Catch ex As Exception
            End Try
            Try
                If cmd IsNot Nothing Then cmd.Dispose()
            Catch ex As Exception
            End Try
            Try
                If da IsNot Nothing Then da.Dispose()
            Catch ex As Exception
            End Try
            Try
                If cb IsNot Nothing Then cb.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Sub

End Class
