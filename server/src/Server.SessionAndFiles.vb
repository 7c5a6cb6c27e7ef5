Imports System.Runtime.Remoting.Lifetime
Imports System.IO
Imports System.Net.Mail
Imports System.Security.Cryptography


Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

    ''' <summary>
    ''' The published server lives as long as the process: its lease never runs out.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Dim lease As ILease = CType(MyBase.InitializeLifetimeService(), ILease)
        ' A lease's times can only be set while it is still in the Initial state, so the check
        ' keeps a later call from throwing; a zero initial lease time is the remoting setting for
        ' a lease that never expires.
        If lease.CurrentState = LeaseState.Initial Then lease.InitialLeaseTime = TimeSpan.Zero
        Return lease
    End Function

    ''' <summary>
    ''' Errors are logged and never rethrown, so a caller gets no sign that a disconnect failed,
    ''' including for an ID that was not logged on.
    ''' </summary>
    Public Sub Disconnect(ByVal ConnectionID As Guid) Implements IServer.Disconnect
        Try
            ListAllPlayerConnections()

            ' The system ID counts as logged on in LoggedOn but sits in none of the three tables,
            ' so for it no branch below matches and nothing is removed.
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            ' The name is read before any removal because the ConnectionInfo is gone from its
            ' table once the entry is removed. If no table holds the ID, the name stays "".
            Dim name As String = ""

            If _schedulerapplications.Contains(ConnectionID) Then
                Dim ci As ConnectionInfo = CType(_schedulerapplications.Item(ConnectionID), ConnectionInfo)
                name = ci.Name
            ElseIf _playerapplications.Contains(ConnectionID) Then
                Dim ci As ConnectionInfo = CType(_playerapplications.Item(ConnectionID), ConnectionInfo)
                name = ci.Name
            ElseIf _sdkapplications.Contains(ConnectionID) Then
                Dim ci As ConnectionInfo = CType(_sdkapplications.Item(ConnectionID), ConnectionInfo)
                name = ci.Name
            End If

            ' The tables are checked in the same order as above, so an ID found in more than one
            ' table is named and removed only from the first of scheduler, player, SDK.
            If _schedulerapplications.Contains(ConnectionID) Then
                _schedulerapplications.Remove(ConnectionID)
                _alivetimestamps.Remove(ConnectionID)
                LogEvent("Scheduler " + name + " disconnected", EventLogEntryType.Information, False, Me)
            ElseIf _playerapplications.Contains(ConnectionID) Then
                _playerapplications.Remove(ConnectionID)
                LogEvent("Player " + name + " disconnected", EventLogEntryType.Information, True, Me)
                _alivetimestamps.Remove(ConnectionID)

                ' Failures while finding the player's ID or notifying are swallowed, so the player
                ' is still removed and logged as disconnected.
                Try
                    _notify.PlayerDisonnected(GetPlayerID(name))
                Catch
                End Try
            ElseIf _sdkapplications.Contains(ConnectionID) Then
                _sdkapplications.Remove(ConnectionID)
                LogEvent("SDK " + name + " disconnected", EventLogEntryType.Information, False, Me)
                _alivetimestamps.Remove(ConnectionID)
            End If
        Catch ex As Exception
            LogEvent("Disconnect: " + ex.Message, EventLogEntryType.Error, False, Me)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Not logged on means the ID is in none of the three connection tables and differs from the
    ''' system ID. The Guids are compared through their string forms, and any error gives False.
    ''' </summary>
    Private Function LoggedOn(ByVal ConnectionID As Guid) As Boolean
        Try
            ' Plain And evaluates all four conditions even when the first already decides the
            ' result.
            If _schedulerapplications.Contains(ConnectionID) = False _
                And _playerapplications.Contains(ConnectionID) = False _
                And _sdkapplications.Contains(ConnectionID) = False _
                And _SystemGuid.ToString <> ConnectionID.ToString _
                Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function SystemTime() As Date Implements IServer.SystemTime
        Try
            ' UTC is returned so that clients in other time zones get the same instant.
            Return Date.UtcNow()
        Catch ex As Exception
            LogEvent("SystemTime: " + ex.Message, EventLogEntryType.Error, False, Me)

            Throw New Exception(ex.Message)
        End Try
    End Function

    Private Sub SendCurrentTime(ByVal playername As String)
        'THIS FUNCTION CANNOT YET BE CALLED BY PLAYERAPPLICATIONS
        'Returns nothing
        'Throws an exception if the function fails
        Try
            Dim hasplayer As Boolean = False

            ' Enumerating a clone keeps another thread adding or removing connections from ending
            ' the loop with an enumeration error. Names match case-insensitively, so "Lobby" and
            ' "lobby" are the same player.
            For Each playerconnectioninfo In CType(_playerapplications.Clone, Hashtable)
                Try
                    Dim p As ConnectionInfo = CType(playerconnectioninfo.value, ConnectionInfo)
                    Dim playerapplication As IPlayerApplication = p.PlayerApplication

                    If p.Name.ToLower = playername.ToLower Then
                        ' The flag is set before the time is sent, so a player whose call throws
                        ' is still counted as found and no "not connected" error follows.
                        hasplayer = True
                        ' An active connection gets the time directly through its application
                        ' object. Otherwise the time goes through _notify.
                        If p.ActiveConnection = True Then
                            LogDebug("SendCurrentTime " + playername + " UTC = " + Date.UtcNow)
                            playerapplication.SetSystemTime(Date.UtcNow)
                        Else
                            _notify.SetSystemTime(Me, p.Name, Date.UtcNow)
                        End If
                    End If
                Catch
                    'ignore players that causes errors.
                End Try
            Next

            If hasplayer = False Then Throw New Exception("Player " + playername + " is not connected.")
        Catch ex As Exception
            ' Only the message is passed on in a plain Exception, so callers see the text but not
            ' the original exception type.
            Throw New Exception(ex.Message)
        Finally

        End Try
    End Sub

    Public Sub IsAlive(ByVal ConnectionID As Guid) Implements IServer.IsAlive
        Try
            Try
                ' The player connection list is updated before the logon check, matching the order
                ' used in Disconnect.
                ListAllPlayerConnections()

                If LoggedOn(ConnectionID) = False Then
                    LogDebug("IsAlive: You are not logged on: " + ConnectionID.ToString)
                    Throw New Exception("You are not logged on.")
                End If

                ' Expiry is compared with local time, not UTC. A license that is valid until 10:00
                ' fails every heartbeat after 10:00 local time.
                If Date.Compare(_licenseinfo.LicenseValidUntil, [Now]) < 0 Then
                    Throw New Exception("License problem. License has expired.")
                End If

                ' A logged-on client without a timestamp entry is treated as not connected and
                ' gets an exception. Only clients that have a timestamp get it refreshed.
                If _alivetimestamps.Contains(ConnectionID) Then
                    _alivetimestamps(ConnectionID) = Date.UtcNow

                    ' Only player connections report liveness onward. Their connection name is
                    ' looked up in the player list to find the database ID.
                    If _playerapplications.Contains(ConnectionID) Then
                        Dim c As ConnectionInfo = CType(_playerapplications(ConnectionID), ConnectionInfo)
                        Dim PlayerName As String = c.Name

                        'find database ID of player 
                        Dim playerlist As Collection = Me.Players(ConnectionID)
                        LogDebug("IsAlive " + ConnectionID.ToString + " Player " + c.Name)
                        ' The Collection is 1-based. Every player whose name matches, ignoring
                        ' case, is reported alive, so duplicate names give more than one
                        ' notification.
                        For i = 1 To playerlist.Count
                            Dim p As Player = CType(playerlist.Item(i), Player)
                            If p.Name.ToLower = PlayerName.ToLower Then
                                _notify.IsAlive(p.DBID)
                            End If
                        Next
                    End If
                Else
                    LogDebug("IsAlive _alivetimestamps does not contain clientid " + ConnectionID.ToString)
                    Throw New Exception("Client " + ConnectionID.ToString + " is not connected to server.")
                End If
            Catch ex As Exception
                LogDebug("IsAlive: " + ex.Message)
                Throw New Exception(ex.Message)
            End Try
        Finally

        End Try
    End Sub

    Public Sub LogPlayerMessage(ByVal ConnectionID As Guid, ByVal EventType As EventLogEntryType, ByVal name As String, ByVal s As String) Implements IServer.LogPlayerMessage
        Try
            ' The message is forwarded unchanged after the logon check. Any failure is logged on
            ' the server and passed back to the caller.
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            _notify.LogPlayerMessage(EventType, name, s)
        Catch ex As Exception
            LogEvent("LogPlayerMessage: " + ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally

        End Try
    End Sub

    Public Function GetFile(ByVal ConnectionID As Guid, ByVal FileName As String, offset As Integer, count As Integer) As Byte() Implements IServer.GetFile
        Dim fs As IO.FileStream = Nothing
        Try
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If
            ' The path is checked against the served folders and files before it is opened, so a
            ' logged-on client can only read files that ServedFile accepts.
            If ServedFile(FileName) = False Then
                Throw New Exception("File " + FileName + " is not in a folder the server serves.")
            End If

            Dim offs As Long

            ' FileShare.ReadWrite lets the file be read while another process is still writing it.
            fs = New IO.FileStream(FileName, FileMode.Open, _
            FileAccess.Read, FileShare.ReadWrite)
            Dim br As New BinaryReader(fs)

            ' A negative offset is a block number in units of count. For example, offset -3 with
            ' count 1024 starts at byte 3072, and offset 500 starts at byte 500.
            If offset >= 0 Then
                offs = offset
            Else
                offs = CLng(Math.Abs(offset)) * count
            End If

            br.BaseStream.Position = offs
            Dim arr(count - 1) As Byte
            ' ReadBytes returns fewer than count bytes near the end of the file and an empty array
            ' at or past the end, so the result can be shorter than requested.
            arr = br.ReadBytes(count)
            Dim ms As New MemoryStream(arr)
            GetFile = ms.ToArray

            fs.Close()
            ms.Close()
        Catch ex As Exception
            LogEvent("GetFile: " + FileName + " " + ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            ' Closing again here covers the error path. Closing a stream that is already closed
            ' has no effect.
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Function

    ''' <summary>
    ''' The files GetFile hands out: those in the home folder, in a player's remote
    ''' (synchronization) folder or in a playlist item's folder, with their subfolders, and each
    ''' playlist item's own file. Stored and mapped names both count, as Players and PlaylistItems
    ''' give either. A stored name that is no path (a web address, an empty one) serves nothing.
    ''' </summary>
    Private Function ServedFile(ByVal FileName As String) As Boolean
        ' The full form of the requested name is compared, so relative paths and ".." segments are
        ' resolved before matching.
        Dim full As String = Path.GetFullPath(FileName)
        Dim folders As New ArrayList
        folders.Add(GetSetting("*", "HomeFolder") & "")
        Using dt As DataTable = Database.GetDataText(_DatabaseConnstr, "served", "SELECT Folder, Filename FROM TblPlaylistItems UNION ALL SELECT RemoteFolder, Null FROM TblPlayers")
            For Each dr As DataRow In dt.Rows
                ' A playlist item's own file is matched directly under both its stored and mapped
                ' name. A name that GetFullPath rejects is skipped by the empty Catch.
                For Each name As String In {dr("Filename") & "", MappedName(dr("Filename") & "")}
                    Try
                        If String.Equals(Path.GetFullPath(name), full, StringComparison.OrdinalIgnoreCase) Then Return True
                    Catch
                    End Try
                Next
                ' Each row contributes its folder under both names. For player rows the folder is
                ' RemoteFolder, and the Filename column is Null, so it matches nothing above.
                folders.Add(dr("Folder") & "")
                folders.Add(MappedName(dr("Folder") & ""))
            Next
        End Using
        ' The first folder that accepts the path without throwing serves the file. The original
        ' FileName is passed, not the resolved full path.
        For Each name As String In folders
            Try
                ' The home folder's own guard: it throws for a path outside the folder.
                CheckInsideHomeFolder(name, FileName)
                Return True
            Catch
            End Try
        Next
        Return False
    End Function

    Public Sub PutFile(ByVal ConnectionID As Guid, ByVal playername As String, ByVal filename As String, ByVal file As System.Byte()) Implements IServer.PutFile
        'Sends a file to a player
        'THIS FUNCTION CANNOT YET BE CALLED BY PLAYERAPPLICATIONS
        'Returns nothing
        'Throws an exception if the function fails
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim hasplayer As Boolean = False

            ' The clone is used only for its keys, and the entry is reread from the live table. A
            ' player removed in the meantime yields Nothing, which throws and is skipped by the
            ' Catch.
            For Each playerconnectioninfo In CType(_playerapplications.Clone, Hashtable)
                Try
                    Dim p As ConnectionInfo = CType(_playerapplications.Item(playerconnectioninfo.key), ConnectionInfo)
                    Dim playerapplication As IPlayerApplication = p.PlayerApplication

                    If p.Name.ToLower = playername.ToLower Then
                        If p.ActiveConnection = True Then
                            ' The player counts as reached before the transfer runs, so a transfer
                            ' that throws still ends with the "sent" log entry below.
                            hasplayer = True
                            playerapplication.PutFile(filename, file)
                        Else
                            hasplayer = True
                            _notify.Putfile(Me, p.Name, filename, file)
                        End If
                    End If
                Catch
                    'ignore players that causes errors - this player lost activeconnection
                End Try
            Next

            If hasplayer = False Then Throw New Exception("Player " + playername + " is not connected.")

            LogEvent("Player " + playername + " file " + filename + " sent", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("PutFile: " + ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally

        End Try
    End Sub

    Public Function FileInfo(ByVal ConnectionID As Guid, ByVal filename As String) As IOFileInfo Implements IServer.FileInfo
        'Returns information about a file or web stream
        'Returns fileinfo, or nothing for non existing files in local file system
        'Throws an exception if the function fails
        Try
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            If Not File.Exists(filename) AndAlso Not filename.ToUpper.StartsWith("HTTP://") Then
                LogDebug("Cannot locate file " + filename + " on the server.")
                Return Nothing
            End If

            Dim ret As New IOFileInfo

            If Not filename.ToUpper.StartsWith("HTTP://") Then
                Dim i As New IO.FileInfo(filename)
                ret.Name = i.Name
                ret.FullName = i.FullName
                ret.CreationTimeUTC = i.CreationTimeUtc
                ret.LastAccessTimeUTC = i.LastAccessTimeUtc
                ret.LastWriteTimeUTC = i.LastWriteTimeUtc
                ret.Attributes = i.Attributes
            Else
                ' A web stream gets only a name. Its timestamps and attributes keep the defaults
                ' of IOFileInfo.
                ret.Name = filename
                ret.FullName = filename
            End If

            Return ret
        Catch ex As Exception
            LogEvent("FileInfo: " + ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally

        End Try
    End Function

    Public Function FolderInfo(ByVal ConnectionID As Guid, ByVal folder As String, ByVal IncludeSubFolders As Boolean) As IODirectoryInfo Implements IServer.FolderInfo
        'Returns information about a folder
        'Returns fileinfo
        'Throws an exception if the function fails
        Try
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            ' An empty folder name lists the root of drive C.
            If folder = "" Then
                folder = "C:\"
            End If

            Dim di As New DirectoryInfo(folder)
            Dim c As Collection = AddFilesOfFolder(folder, IncludeSubFolders)
            Dim ret As New IODirectoryInfo
            ret.Name = di.Name
            ret.Exists = di.Exists

            ' With no files, the bounds 0 To -1 give an empty array rather than an error.
            Dim files(0 To c.Count - 1) As IOFileInfo

            ' The array is sized for all subfolders, hidden and system ones included, and is
            ' trimmed after filtering.
            Dim subDirs(0 To di.GetDirectories.Length - 1) As IODirectoryInfo

            Dim cnt As Double = 0
            For Each d In c
                files(cnt) = d
                cnt += 1
            Next

            ret.Files = files

            cnt = 0
            ' GetDirectories is read a second time here, so a folder created between the two calls
            ' can overflow the array and raise an error, which is logged and rethrown.
            For Each dirInfo In di.GetDirectories
                Dim hidden As Boolean
                Dim issystem As Boolean

                hidden = (dirInfo.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden
                issystem = (dirInfo.Attributes And FileAttributes.System) = FileAttributes.System

                If Not (hidden Or issystem) Then
                    Dim subDir As New IODirectoryInfo

                    subDir.Name = dirInfo.FullName
                    subDir.Exists = dirInfo.Exists
                    subDir.CreationTimeUtc = dirInfo.CreationTimeUtc

                    subDirs(cnt) = subDir
                    cnt += 1
                End If
            Next


            ' This shrinks the array to the visible subfolders. If all are hidden or system, cnt
            ' is 0, the bounds become 0 To -1 and the array is empty.
            ReDim Preserve subDirs(0 To cnt - 1)

            ret.Directories = subDirs

            Return ret
        Catch ex As Exception
            LogEvent("FolderInfo: " + ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Files of this folder come first, sorted by full path and without hidden or system files,
    ''' followed by the files of each subfolder in turn, recursively and depth-first.
    ''' </summary>
    Private Function AddFilesOfFolder(ByVal folder As String, ByVal IncludeSubFolders As Boolean) As Collection
        'Adds all files of a folder

        'Returns a collection with all files of folder
        'Throws an exception if the function fails
        Try
            Dim d As New DirectoryInfo(folder)

            Dim c As New Collection

            Try
                ' A folder that cannot be read contributes no files of its own, but its subfolders
                ' are still tried below.
                Dim f() As IO.FileInfo = d.GetFiles

                Dim s As New SortedList 'sorta rader efter fail namn.
                For Each l As IO.FileInfo In f
                    ' The keys are full paths, which are unique within one folder, so Add cannot
                    ' meet a duplicate key here.
                    s.Add(l.FullName, l)
                Next

                For Each a As IO.FileInfo In s.Values
                    Dim hidden As Boolean
                    Dim issystem As Boolean

                    hidden = (a.Attributes And FileAttributes.Hidden) = FileAttributes.Hidden
                    issystem = (a.Attributes And FileAttributes.System) = FileAttributes.System

                    If Not (hidden Or issystem) Then
                        Dim fi As New IOFileInfo

                        fi.Name = a.Name
                        fi.FullName = a.FullName
                        fi.CreationTimeUTC = a.CreationTimeUtc
                        fi.LastAccessTimeUTC = a.LastAccessTimeUtc
                        fi.LastWriteTimeUTC = a.LastWriteTimeUtc
                        fi.Attributes = a.Attributes

                        c.Add(fi)
                    End If
                Next
            Catch
                'catch no access exeptions - path too long exeptions
            End Try

            Try
                If IncludeSubFolders Then
                    ' Every subfolder is descended into, hidden and system ones included. Only
                    ' files are filtered by those attributes, and an error stops the remaining
                    ' subfolders of this level.
                    For Each di As DirectoryInfo In d.GetDirectories()
                        For Each f As Object In AddFilesOfFolder(di.FullName, IncludeSubFolders)
                            c.Add(f)
                        Next
                    Next
                End If
            Catch

            End Try

            Return c
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' The demo and licensed flags require a logged-on ID. The end date and capacity properties
    ''' below return their value for any ID.
    ''' </summary>
    Public ReadOnly Property IsDemo(ByVal ConnectionID As Guid) As Boolean Implements IServer.IsDemo
        Get
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Return _licenseinfo.IsDemo
        End Get
    End Property

    Public ReadOnly Property IsLicensed(ByVal ConnectionID As Guid) As Boolean Implements IServer.IsLicensed
        Get
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Return _licenseinfo.isLicensed
        End Get
    End Property

    Public ReadOnly Property EndDate(ByVal ConnectionID As Guid) As Date Implements IServer.EndDate
        Get
            Return _licenseinfo.LicenseValidUntil
        End Get
    End Property

    Public ReadOnly Property MaxSchedulers(ByVal ConnectionID As Guid) As Double Implements IServer.MaxSchedulers
        Get
            Return _licenseinfo.Capacity
        End Get
    End Property

    ''' <summary>
    ''' The same license capacity serves as the limit for both players and schedulers.
    ''' </summary>
    Public ReadOnly Property MaxPlayers(ByVal ConnectionID As Guid) As Double Implements IServer.MaxPlayers
        Get
            Return _licenseinfo.Capacity
        End Get
    End Property

    Public Sub ActivateLicense(ByVal code As String) Implements IServer.ActivateLicense

    End Sub

    Public Function DeactivateLicense() As String Implements IServer.DeactivateLicense

    End Function

    Public Function TickerText(ConnectionID As System.Guid, tickerid As Double) As String Implements IServer.TickerText
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            ' The Hashtable key is a boxed Double, so only the same numeric value finds the
            ' ticker. An unknown ID falls through and returns Nothing.
            If _tickertexts.Contains(tickerid) Then
                Dim t As TickerRuntime = CType(_tickertexts(tickerid), TickerRuntime)
                Return t.RuntimeText
            End If
        Catch ex As Exception
            LogEvent("TickerText: " + ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally

        End Try
    End Function

End Class
