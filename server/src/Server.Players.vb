Imports System.Collections
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.Threading

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

#Region "Private Variables"
#End Region

#Region "Properties"

#End Region

#Region "Subs and Funcs"

#Region "Players"
    ''' <summary>
    ''' Builds one Player per row of the players table, in name order, and caps the list at the
    ''' licence capacity. The table is cached on the class and shared by all callers: it is read
    ''' from the database only when _ReloadTblPlayers is set or nothing has been cached yet. After
    ''' that, each call converts a copy of the cache, so the cache itself is neither changed nor
    ''' disposed here.
    ''' </summary>
    Public Function Players(ByVal ConnectionID As Guid) As Collection Implements IServer.Players
        ' Declared outside the Try so that the Finally can dispose whichever copy was made last,
        ' whether by the first pass or by the retry in the Catch.
        Dim _table As DataTable = Nothing
        ' Checked before the Try: its Catch reads the players again.
        If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
        Try
            Dim _result As New Collection
            ' Both licence checks throw into the Catch, which repeats them. A missing licence, or
            ' one with zero capacity, therefore ends in an exception with the same message after
            ' two log entries.
            If _licenseinfo Is Nothing Then
                Throw New Exception("LicenseInfo is nothing")
            End If
            If _licenseinfo.Capacity = 0 Then
                Throw New Exception("License problem")
            End If
            ' The flag is cleared before CalculateThumbnailNeeded runs, as it is after every
            ' reload. AddPlayer sets the flag after inserting a row, so the next call here sees
            ' the new player.
            If _ReloadTblPlayers = True Or _CachedTblPlayers Is Nothing Then
                _CachedTblPlayers = GetDataText(_DatabaseConnstr, "tblplayers", "select * from tblplayers order by name")
                _ReloadTblPlayers = False
                CalculateThumbnailNeeded(ConnectionID)
            End If
            ' DataTable.Copy duplicates both structure and rows, so disposing _table in the
            ' Finally leaves the shared cache usable by later calls.
            _table = _CachedTblPlayers.Copy
            ' Counts only players whose name has no slash. Only these are charged against the
            ' licence capacity.
            Dim counter As Double = 0


            If _table Is Nothing Then Throw New Exception("Player: datatable is nothing")
            For Each _row As DataRow In _table.Rows
                Dim _newPlayer As New Player
                ' CType and CBool throw on a DBNull value, so a null in any numeric or Boolean
                ' column read this way sends control to the Catch. Text columns instead have ""
                ' appended, which turns DBNull into an empty string.
                _newPlayer.DBID = CType(_row.Item("ID"), Double)
                _newPlayer.Name = _row.Item("Name") & ""
                _newPlayer.Description = _row.Item("Description") & ""

                _newPlayer.SoundEnabled = CBool(_row.Item("SoundEnabled"))
                _newPlayer.SoundVolume = CType(_row.Item("SoundVolume"), Double)

                _newPlayer.ProgramType = CType(_row.Item("ProgramType"), Double)
                _newPlayer.HideRecycleBin = CType(_row.Item("HideRecycleBin"), Boolean)
                _newPlayer.AutoLogon = CBool(_row.Item("AutoLogon"))
                _newPlayer.AutoLogonUsername = _row.Item("AutoLogonUsername") & ""
                _newPlayer.AutoLogonPassword = _row.Item("AutoLogonPassword") & ""

                _newPlayer.MonitorEnergySaveMode = CBool(_row.Item("MonitorEnergySaveMode"))
                _newPlayer.MonitorScreenCapture = CType(_row.Item("MonitorScreenCapture"), Double)
                _newPlayer.DisplayMonitor = CType(_row.Item("DisplayMonitor"), Double)
                _newPlayer.PowerPointObjectResize = CBool(_row.Item("PowerPointObjectResize"))
                _newPlayer.FolderSynchronization = CBool(_row.Item("FolderSynchronization"))
                _newPlayer.SynchronizeSchedule = CType(_row.Item("SynchronizeSchedule"), Double)
                _newPlayer.SynchronizeAt = CType(_row.Item("SynchronizeAt"), Double)
                _newPlayer.TVInput = CType(_row.Item("TVInput"), Double)
                _newPlayer.FTPUpload = CBool(_row.Item("FTPUpload"))
                _newPlayer.FTPServer = _row.Item("FTPServer") & ""
                _newPlayer.FTPFolder = _row.Item("FTPFolder") & ""
                _newPlayer.FTPUsername = _row.Item("FTPUsername") & ""
                _newPlayer.FTPPassword = _row.Item("FTPPassword") & ""
                _newPlayer.FTPFilename = _row.Item("FTPFilename") & ""
                _newPlayer.LogUsage = CBool(_row.Item("LogUsage"))
                _newPlayer.HomeFolder = _row.Item("HomeFolder") & ""
                _newPlayer.TempFolder = _row.Item("TempFolder") & ""
                ' A null colour becomes black. Otherwise the stored text is parsed by
                ' ColorTranslator.FromHtml, the counterpart of the ToHtml call AddPlayer uses to
                ' store it.
                If IsDBNull(_row.Item("backcolor")) = False Then
                    _newPlayer.BackColor = System.Drawing.ColorTranslator.FromHtml(CType(_row.Item("backColor"), String))
                Else
                    _newPlayer.BackColor = Drawing.Color.Black
                End If
                _newPlayer.Version = _row.Item("Version") & ""
                ' A null ScreenWidth, ScreenHeight or PlaylistSignalWait leaves that property as
                ' the new Player object already has it, instead of throwing.
                If IsDBNull(_row.Item("ScreenWidth")) = False Then
                    _newPlayer.ScreenWidth = CType(_row.Item("ScreenWidth"), Integer)
                End If
                If IsDBNull(_row.Item("ScreenHeight")) = False Then
                    _newPlayer.ScreenHeight = CType(_row.Item("ScreenHeight"), Integer)
                End If
                _newPlayer.LogFileFolder = _row.Item("Logfilefolder") & ""
                _newPlayer.StorageFolder = _row.Item("Storagefolder") & ""
                _newPlayer.OperatingSystem = _row.Item("OperatingSystem") & ""
                _newPlayer.ExcludeFromMaintenance = CType(_row.Item("ExcludeFromMaintenance"), Boolean)
                _newPlayer.PlaylistSendSignals = CType(_row.Item("PlaylistSendSignals"), Boolean)
                _newPlayer.PlaylistSignalCOMPort = _row.Item("PlaylistSignalCOMPort") & ""
                _newPlayer.PlaylistSignalBegin = _row.Item("PlaylistSignalBegin") & ""
                _newPlayer.PlaylistSignalEnd = _row.Item("PlaylistSignalEnd") & ""
                _newPlayer.PlaylistSignalSource = _row.Item("PlaylistSignalsource") & ""
                If IsDBNull(_row.Item("PlaylistSignalWait")) = False Then
                    _newPlayer.PlaylistSignalWait = CType(_row.Item("PlaylistSignalWait"), Double)
                End If
                ' The stored remote folder is used as it is if it exists on this machine. Failing
                ' that, its MappedName form is tried. If neither exists, RemoteFolder is left
                ' unset, so the result depends on what is reachable from the server at call time.
                If System.IO.Directory.Exists(_row.Item("remotefolder") & "") Then
                    _newPlayer.RemoteFolder = _row.Item("remotefolder") & ""
                Else
                    If System.IO.Directory.Exists(MappedName(_row.Item("remotefolder") & "")) Then
                        _newPlayer.RemoteFolder = MappedName(_row.Item("remotefolder") & "")
                    End If
                End If
                _newPlayer.LocalFolder = _row.Item("LocalFolder") & ""
                ' Take capacity 2 and names A, B/x, C, D in that order. The counter goes 1, 1, 2,
                ' 3, so A, B/x and C are returned and D is not. Once the counter passes the
                ' capacity, later rows are left out even when their names contain a slash.
                If _newPlayer.Name.Contains("/") = False Then
                    counter = counter + 1
                End If
                If counter <= _licenseinfo.Capacity Then
                    _result.Add(_newPlayer)
                End If
            Next
            Return _result
        Catch ex As Exception
            ' When an inner exception is present, its full text is appended after the message.
            LogEvent("Players: " & ex.Message & " " & If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), EventLogEntryType.Error, False, Me)
            ' The retry repeats the same conversion with numbered debug messages between steps, so
            ' the log shows where it stops. It copies the cache as it stands and does not reload
            ' it. A row that failed to convert above fails the same way here, and if nothing was
            ' ever cached the Copy call throws.
            Try
                LogDebug("Players retry 1")
                Dim _result As New Collection
                If _licenseinfo Is Nothing Then
                    Throw New Exception("LicenseInfo is nothing")
                End If
                If _licenseinfo.Capacity = 0 Then
                    Throw New Exception("License problem")
                End If
                LogDebug("Players 2")
                _table = _CachedTblPlayers.Copy
                Dim counter As Double = 0
                LogDebug("Players 3")

                If _table Is Nothing Then Throw New Exception("Player: datatable is nothing")
                For Each _row As DataRow In _table.Rows
                    ' Logs each player's name before converting it, so the last such log line
                    ' names the row that broke the conversion.
                    LogDebug("Players 4 " & _row.Item("name") & "")
                    Dim _newPlayer As New Player
                    _newPlayer.DBID = CType(_row.Item("ID"), Double)
                    _newPlayer.Name = _row.Item("Name") & ""
                    _newPlayer.Description = _row.Item("Description") & ""

                    _newPlayer.SoundEnabled = CBool(_row.Item("SoundEnabled"))
                    _newPlayer.SoundVolume = CType(_row.Item("SoundVolume"), Double)

                    _newPlayer.ProgramType = CType(_row.Item("ProgramType"), Double)
                    _newPlayer.HideRecycleBin = CType(_row.Item("HideRecycleBin"), Boolean)
                    _newPlayer.AutoLogon = CBool(_row.Item("AutoLogon"))
                    _newPlayer.AutoLogonUsername = _row.Item("AutoLogonUsername") & ""
                    _newPlayer.AutoLogonPassword = _row.Item("AutoLogonPassword") & ""

                    _newPlayer.MonitorEnergySaveMode = CBool(_row.Item("MonitorEnergySaveMode"))
                    _newPlayer.MonitorScreenCapture = CType(_row.Item("MonitorScreenCapture"), Double)
                    _newPlayer.DisplayMonitor = CType(_row.Item("DisplayMonitor"), Double)
                    _newPlayer.PowerPointObjectResize = CBool(_row.Item("PowerPointObjectResize"))
                    _newPlayer.FolderSynchronization = CBool(_row.Item("FolderSynchronization"))
                    _newPlayer.SynchronizeSchedule = CType(_row.Item("SynchronizeSchedule"), Double)
                    _newPlayer.SynchronizeAt = CType(_row.Item("SynchronizeAt"), Double)
                    _newPlayer.TVInput = CType(_row.Item("TVInput"), Double)
                    _newPlayer.FTPUpload = CBool(_row.Item("FTPUpload"))
                    _newPlayer.FTPServer = _row.Item("FTPServer") & ""
                    _newPlayer.FTPFolder = _row.Item("FTPFolder") & ""
                    _newPlayer.FTPUsername = _row.Item("FTPUsername") & ""
                    _newPlayer.FTPPassword = _row.Item("FTPPassword") & ""
                    _newPlayer.FTPFilename = _row.Item("FTPFilename") & ""
                    _newPlayer.LogUsage = CBool(_row.Item("LogUsage"))
                    _newPlayer.HomeFolder = _row.Item("HomeFolder") & ""
                    _newPlayer.TempFolder = _row.Item("TempFolder") & ""
                    If IsDBNull(_row.Item("backcolor")) = False Then
                        _newPlayer.BackColor = System.Drawing.ColorTranslator.FromHtml(CType(_row.Item("backColor"), String))
                    Else
                        _newPlayer.BackColor = Drawing.Color.Black
                    End If
                    _newPlayer.Version = _row.Item("Version") & ""
                    If IsDBNull(_row.Item("ScreenWidth")) = False Then
                        _newPlayer.ScreenWidth = CType(_row.Item("ScreenWidth"), Integer)
                    End If
                    If IsDBNull(_row.Item("ScreenHeight")) = False Then
                        _newPlayer.ScreenHeight = CType(_row.Item("ScreenHeight"), Integer)
                    End If
                    _newPlayer.LogFileFolder = _row.Item("Logfilefolder") & ""
                    _newPlayer.StorageFolder = _row.Item("Storagefolder") & ""
                    _newPlayer.OperatingSystem = _row.Item("OperatingSystem") & ""
                    _newPlayer.ExcludeFromMaintenance = CType(_row.Item("ExcludeFromMaintenance"), Boolean)
                    _newPlayer.PlaylistSendSignals = CType(_row.Item("PlaylistSendSignals"), Boolean)
                    _newPlayer.PlaylistSignalCOMPort = _row.Item("PlaylistSignalCOMPort") & ""
                    _newPlayer.PlaylistSignalBegin = _row.Item("PlaylistSignalBegin") & ""
                    _newPlayer.PlaylistSignalEnd = _row.Item("PlaylistSignalEnd") & ""
                    _newPlayer.PlaylistSignalSource = _row.Item("PlaylistSignalsource") & ""
                    If IsDBNull(_row.Item("PlaylistSignalWait")) = False Then
                        _newPlayer.PlaylistSignalWait = CType(_row.Item("PlaylistSignalWait"), Double)
                    End If
                    If System.IO.Directory.Exists(_row.Item("remotefolder") & "") Then
                        _newPlayer.RemoteFolder = _row.Item("remotefolder") & ""
                    Else
                        If System.IO.Directory.Exists(MappedName(_row.Item("remotefolder") & "")) Then
                            _newPlayer.RemoteFolder = MappedName(_row.Item("remotefolder") & "")
                        End If
                    End If
                    _newPlayer.LocalFolder = _row.Item("LocalFolder") & ""
                    If _newPlayer.Name.Contains("/") = False Then
                        counter = counter + 1
                    End If
                    LogDebug("Players 5")
                    If counter <= _licenseinfo.Capacity Then
                        _result.Add(_newPlayer)
                    End If
                Next
                LogDebug("Players 6")
                Return _result
            Catch exx As Exception
                LogEvent("Players RETRY: " & exx.Message & " " & If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), EventLogEntryType.Error, False, Me)
            End Try

            ' Reached only when the retry also failed. The caller receives a new exception
            ' carrying the first attempt's message, not the retry's.
            Throw New Exception(ex.Message)
        Finally
            Try
                ' Only the copy is disposed. The inner Try keeps a disposal error from replacing
                ' an exception that is already on its way out.
                If _table Is Nothing = False Then _table.Dispose()
            Catch exx As Exception

            End Try
        End Try
    End Function
    ''' <summary>
    ''' Stores a new player row after the licence and duplicate-name checks, reads the new ID back
    ''' into value.DBID, marks the players cache for reload and notifies clients. A name containing
    ''' a slash skips both the licence check and the in-memory duplicate check. The database check
    ''' for an exact name match still applies to it.
    ''' </summary>
    Public Sub AddPlayer(ByVal ConnectionID As Guid, ByVal value As IServer.Player) Implements IServer.AddPlayer
        Dim _table As DataTable = Nothing
        Dim _row As DataRow = Nothing
        Dim _command As OleDbCommand = Nothing
        Dim _dataadapter As OleDbDataAdapter = Nothing
        Dim _commandBuilder As OleDbCommandBuilder = Nothing
        Try
            ' Checked inside the Try, so a refused call is also logged as an AddPlayer error
            ' before being rethrown.
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            LogDebug("AddPlayer " & value.Name)
            If value.Name.Contains("/") = False Then
                Dim _count As Double = 0
                ' Iterates a shallow copy of the shared table of player application connections,
                ' so entries added or removed meanwhile do not disturb the loop. Each entry's
                ' value is read late-bound as a ConnectionInfo.
                For Each _entry As Object In CType(ModServer._playerapplications.Clone, Hashtable)
                    Dim _connection As ConnectionInfo = _entry.value
                    ' Connections whose name contains a slash are not counted. Nor is a connection
                    ' with the new player's own name, ignoring case. With capacity 3 and
                    ' connections A, B and Lobby, adding "lobby" gives a count of 2 and passes,
                    ' while adding "Hall" gives 3 and is refused.
                    If _connection.Name.Contains("/") = False Then
                        If _connection.Name.ToLower <> value.Name.ToLower Then
                            _count = _count + 1
                        End If
                    End If
                Next
                LogDebug("Number of players: " & _count)
                LogDebug("Number of MaxPlayers: " & _licenseinfo.Capacity)
                If _count >= _licenseinfo.Capacity Then
                    ' The refusal waits five seconds before the exception is thrown. The two
                    ' messages differ only in singular or plural wording.
                    Thread.Sleep(5000)
                    If _licenseinfo.Capacity = 1 Then
                        Throw New Exception("License problem. You can have only " & _licenseinfo.Capacity & " player defined on this server.")
                    Else
                        Throw New Exception("License problem. You can have only " & _licenseinfo.Capacity & " players defined on this server.")
                    End If
                End If

                ' The loop bound is evaluated once. Players is then called again for every item,
                ' and each call copies the cached table. The name comparison ignores case, so
                ' "Lobby" and "lobby" count as duplicates.
                For _i As Integer = 1 To Players(ConnectionID).Count
                    Dim _player As Player = CType(Players(ConnectionID).Item(_i), Player)
                    LogDebug("Existing player: " & _player.Name)
                    If _player.Name.ToLower = value.Name.ToLower Then
                        Throw New Exception("Player " & value.Name & " does already exists.")
                    End If
                Next
            End If

            ' The database check matches the name as passed in. OLE DB binds the ? placeholder by
            ' position, so the parameter's name is not used.
            _command = New OleDbCommand
            _command.CommandType = CommandType.Text
            _command.CommandText = "SELECT * FROM tblplayers WHERE Name=?"
            _command.Parameters.AddWithValue("@Name", value.Name)
            _command.Connection = New OleDbConnection(_DatabaseConnstr)

            _dataadapter = New OleDbDataAdapter(_command)
            _table = New DataTable
            _dataadapter.Fill(_table)
            If _table.Rows.Count = 0 Then
                ' A fresh command is created here, so its parameter collection starts empty. That
                ' is what lets the read-back below add a single Name parameter for its one
                ' placeholder.
                _command = New OleDbCommand
                ' TableDirect fills the whole players table so that NewRow has every column and
                ' the command builder can generate the INSERT. The brackets quote column names in
                ' that statement.
                _command.CommandType = CommandType.TableDirect
                _command.CommandText = "tblplayers"
                _command.Connection = New OleDbConnection(_DatabaseConnstr)

                _dataadapter = New OleDbDataAdapter(_command)
                _commandBuilder = New OleDbCommandBuilder(_dataadapter)
                _commandBuilder.QuotePrefix = "["
                _commandBuilder.QuoteSuffix = "]"
                _table = New DataTable

                _dataadapter.Fill(_table)

                _row = _table.NewRow
                _row.Item("Name") = value.Name
                _row.Item("Description") = value.Description
                _row.Item("SoundEnabled") = value.SoundEnabled
                _row.Item("SoundVolume") = value.SoundVolume

                _row.Item("ProgramType") = value.ProgramType
                _row.Item("HideRecycleBin") = value.HideRecycleBin
                _row.Item("AutoLogon") = value.AutoLogon
                _row.Item("AutoLogonUsername") = value.AutoLogonUsername
                _row.Item("AutoLogonPassword") = value.AutoLogonPassword

                _row.Item("MonitorEnergySaveMode") = value.MonitorEnergySaveMode
                _row.Item("MonitorScreenCapture") = value.MonitorScreenCapture
                _row.Item("DisplayMonitor") = value.DisplayMonitor
                _row.Item("PowerPointObjectResize") = value.PowerPointObjectResize
                _row.Item("FolderSynchronization") = value.FolderSynchronization
                _row.Item("SynchronizeSchedule") = value.SynchronizeSchedule
                _row.Item("SynchronizeAt") = value.SynchronizeAt
                _row.Item("TVInput") = value.TVInput
                _row.Item("FTPUpload") = value.FTPUpload
                _row.Item("FTPServer") = value.FTPServer
                _row.Item("FTPFolder") = value.FTPFolder
                _row.Item("FTPUsername") = value.FTPUsername
                _row.Item("FTPPassword") = value.FTPPassword
                _row.Item("FTPFilename") = value.FTPFilename
                _row.Item("RemoteFolder") = value.RemoteFolder
                _row.Item("LocalFolder") = value.LocalFolder
                _row.Item("LogUsage") = value.LogUsage
                _row.Item("HomeFolder") = value.HomeFolder
                _row.Item("TempFolder") = value.TempFolder
                ' An empty colour leaves BackColor out of the row. Players reads a null BackColor
                ' back as black.
                If value.BackColor <> Drawing.Color.Empty Then
                    _row.Item("BackColor") = System.Drawing.ColorTranslator.ToHtml(value.BackColor)
                End If
                _row.Item("Version") = value.Version
                _row.Item("ScreenWidth") = value.ScreenWidth
                _row.Item("ScreenHeight") = value.ScreenHeight
                _row.Item("LogFileFolder") = value.LogFileFolder
                _row.Item("storageFolder") = value.StorageFolder
                _row.Item("OperatingSystem") = value.OperatingSystem
                _row.Item("ExcludeFromMaintenance") = value.ExcludeFromMaintenance
                _row.Item("PlaylistSendSignals") = value.PlaylistSendSignals
                _row.Item("PlaylistSignalCOMPort") = value.PlaylistSignalCOMPort
                _row.Item("PlaylistSignalBegin") = value.PlaylistSignalBegin
                _row.Item("PlaylistSignalEnd") = value.PlaylistSignalEnd
                _row.Item("PlaylistSignalSource") = value.PlaylistSignalSource
                _row.Item("PlaylistSignalWait") = value.PlaylistSignalWait


                _table.Rows.Add(_row)
                ' Update sends the one added row as an INSERT. The connection is then closed and
                ' disposed before the same command object is pointed at a new one.
                _dataadapter.Update(_table)
                _command.Connection.Close()
                _command.Connection.Dispose()


                _command.CommandType = CommandType.Text
                _command.CommandText = "SELECT * FROM tblplayers WHERE Name=?"
                _command.Parameters.AddWithValue("@Name", value.Name)
                _command.Connection = New OleDbConnection(_DatabaseConnstr)
                _dataadapter = New OleDbDataAdapter(_command)
                _table = New DataTable
                _dataadapter.Fill(_table)


                _command.Connection.Close()
                _command.Connection.Dispose()

                ' The ID is read back by name, which finds the row just inserted because the name
                ' was checked as absent first. Rows(0) throws if nothing matches, and the Catch
                ' logs and rethrows.
                value.DBID = CType(_table.Rows(0).Item("ID"), Double)
                ' Forces the next Players call to reload from the database so the new row is
                ' included, then runs CalculateThumbnailNeeded as Players does after each reload.
                _ReloadTblPlayers = True
                CalculateThumbnailNeeded(ConnectionID)
            Else
                Throw New Exception("Player " & value.Name & " does already exist.")
            End If
            ' Reached only after a successful insert, because the Else branch throws. Clients
            ' receive value with its DBID already set.
            _notify.PlayerEvent(Me, Notifications.EventAction.Added, CType(value, Player))
            LogEvent("Player " & value.Name & " added", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("AddPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' Only the message is passed on; the original exception type and stack are lost.
            Throw New Exception(ex.Message)
        Finally
            Try
                ' Disposal errors are swallowed one at a time so that the remaining objects are
                ' still disposed and any exception already thrown is not replaced.
                If _table Is Nothing = False Then _table.Dispose()
            Catch exx As Exception

            End Try
            Try
                If _command Is Nothing = False Then _command.Dispose()
            Catch exx As Exception

            End Try
            Try
                If _dataadapter Is Nothing = False Then _dataadapter.Dispose()
            Catch exx As Exception

            End Try
            Try
                If _commandBuilder Is Nothing = False Then _commandBuilder.Dispose()
            Catch exx As Exception

            End Try
        End Try
    End Sub
#End Region


#End Region

End Class
