Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Collections
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net.Mail
Imports Microsoft.Win32
Imports System.Drawing

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

#Region "Players"

    ''' <summary>
    ''' Updates one player's stored settings from a Player sent by a logged-on client. It checks
    ''' that the player is visible to this connection and validates the folders. It then overwrites
    ''' the tblplayers row with the same ID, handles thumbnails, notifies listeners and logs. Any
    ''' failure is logged and rethrown as a new Exception that carries only the original message.
    ''' </summary>
    Public Sub EditPlayer(ConnectionID As System.Guid, value As ValneRio.IPoint.IServer.Player) Implements ValneRio.IPoint.IServer.EditPlayer

        Dim dtTable As DataTable = Nothing
        Dim drRow As DataRow
        Dim cmdQuery As OleDbCommand = Nothing
        Dim adQuery As OleDbDataAdapter = Nothing
        Dim cbCommandbuilder As OleDbCommandBuilder = Nothing

        Try
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Dim objPlayers As Collection
            Dim PlayerExist As Boolean = False
            Dim iCount As Integer
            Dim I As Integer
            Dim ftpUploadMode As String

            ' The player is looked up by DBID among those Players returns for this connection. VB
            ' Collection indexes start at 1, hence the loop from 1 to Count. A player whose ID
            ' exists in the table but not in this list is refused.
            objPlayers = Players(ConnectionID)
            iCount = objPlayers.Count

            For I = 1 To iCount
                If CType(objPlayers.Item(I), Player).DBID = value.DBID Then
                    PlayerExist = True
                    Exit For
                End If
            Next
            If PlayerExist = False Then
                Throw New Exception("Player " & value.Name & " does not exist.")
            End If

            ' An empty RemoteFolder skips the check. Otherwise the path is kept if it exists as
            ' given. If it does not, the form MappedName returns is tried, and when that exists it
            ' replaces value.RemoteFolder, so the database stores the form that resolved.
            If value.RemoteFolder <> "" AndAlso Directory.Exists(value.RemoteFolder) = False Then
                If Directory.Exists(MappedName(value.RemoteFolder)) = False Then
                    Throw New Exception("Remote folder " & value.RemoteFolder & " does not exist!")
                Else
                    value.RemoteFolder = MappedName(value.RemoteFolder)
                End If
            End If

            ' The test trims and lowercases first, so " C:\ " is rejected as "c:\". Other paths,
            ' including "c:" without the backslash, pass.
            If value.LocalFolder <> "" AndAlso value.LocalFolder.ToLower.Trim = "c:\" Then
                Throw New Exception("Local folder " & value.LocalFolder & " is not possible!")
            End If

            cmdQuery = New OleDbCommand

            cmdQuery.CommandType = CommandType.Text
            ' OleDb binds ? placeholders by position, not by name, so the single parameter added
            ' next is the one the ID placeholder receives.
            cmdQuery.CommandText = "SELECT * FROM tblplayers WHERE ID=?"
            cmdQuery.Parameters.AddWithValue("ID", value.DBID)
            ' The connection is not opened here. Fill and Update open a closed connection
            ' themselves and close it again when done.
            cmdQuery.Connection = New OleDbConnection(_DatabaseConnstr)

            adQuery = New OleDbDataAdapter(cmdQuery)
            ' The command builder derives the UPDATE statement from this SELECT's schema, which
            ' needs tblplayers to return a primary or unique key column.
            cbCommandbuilder = New OleDbCommandBuilder(adQuery)

            ' Bracket quoting lets generated statements use column names such as Name or Version
            ' that can clash with Jet keywords.
            cbCommandbuilder.QuotePrefix = "["
            cbCommandbuilder.QuoteSuffix = "]"

            dtTable = New DataTable

            adQuery.Fill(dtTable)

            'now eddit the table and copy to the database
            drRow = dtTable.Rows(0)

            ' Each listed column is overwritten from value, so the caller must send a complete
            ' Player: a field left at its default is written as that default.
            drRow.Item("Name") = value.Name
            drRow.Item("Description") = value.Description
            drRow.Item("SoundEnabled") = value.SoundEnabled
            drRow.Item("SoundVolume") = value.SoundVolume
            drRow.Item("ProgramType") = value.ProgramType
            drRow.Item("HideRecycleBin") = value.HideRecycleBin
            drRow.Item("AutoLogon") = value.AutoLogon
            drRow.Item("AutoLogonUsername") = value.AutoLogonUsername
            drRow.Item("AutoLogonPassword") = value.AutoLogonPassword
            drRow.Item("MonitorEnergySaveMode") = value.MonitorEnergySaveMode
            drRow.Item("MonitorScreenCapture") = value.MonitorScreenCapture
            drRow.Item("DisplayMonitor") = value.DisplayMonitor
            drRow.Item("PowerPointObjectResize") = value.PowerPointObjectResize
            drRow.Item("FolderSynchronization") = value.FolderSynchronization
            drRow.Item("SynchronizeSchedule") = value.SynchronizeSchedule
            drRow.Item("SynchronizeAt") = value.SynchronizeAt
            drRow.Item("TVInput") = value.TVInput
            drRow.Item("FTPUpload") = value.FTPUpload
            drRow.Item("FTPServer") = value.FTPServer
            drRow.Item("FTPFolder") = value.FTPFolder
            drRow.Item("FTPUsername") = value.FTPUsername
            drRow.Item("FTPPassword") = value.FTPPassword
            drRow.Item("FTPFilename") = value.FTPFilename
            drRow.Item("RemoteFolder") = value.RemoteFolder
            drRow.Item("LocalFolder") = value.LocalFolder
            drRow.Item("LogUsage") = value.LogUsage
            drRow.Item("HomeFolder") = value.HomeFolder
            drRow.Item("TempFolder") = value.TempFolder
            ' A BackColor equal to the default, empty Color leaves the stored column untouched.
            ' Otherwise it is stored as HTML text, e.g. Color.Red as "Red" and an unnamed color
            ' with RGB 255,0,0 as "#FF0000".
            If value.BackColor <> Nothing Then drRow.Item("BackColor") = ColorTranslator.ToHtml(value.BackColor)
            drRow.Item("Version") = value.Version
            drRow.Item("ScreenWidth") = value.ScreenWidth
            drRow.Item("ScreenHeight") = value.ScreenHeight
            drRow.Item("LogFileFolder") = value.LogFileFolder
            drRow.Item("StorageFolder") = value.StorageFolder
            drRow.Item("OperatingSystem") = value.OperatingSystem
            drRow.Item("ExcludeFromMaintenance") = value.ExcludeFromMaintenance

            'Playlist-Signal
            drRow.Item("PlaylistSendSignals") = value.PlaylistSendSignals
            drRow.Item("PlaylistSignalCOMPort") = value.PlaylistSignalCOMPort
            drRow.Item("PlaylistSignalBegin") = value.PlaylistSignalBegin
            drRow.Item("PlaylistSignalEnd") = value.PlaylistSignalEnd
            drRow.Item("PlaylistSignalSource") = value.PlaylistSignalSource
            drRow.Item("PlaylistSignalWait") = value.PlaylistSignalWait

            ' Only the modified row is sent, as one UPDATE built by the command builder.
            adQuery.Update(dtTable)
            cmdQuery.Connection.Close()
            cmdQuery.Connection.Dispose()

            ' The flag is raised only after the update succeeded; any earlier exception leaves it
            ' as it was.
            _ReloadTblPlayers = True
            CalculateThumbnailNeeded(ConnectionID)

            ' The setting is read on every call, so a change takes effect on the next edit. Mode
            ' "2" deletes the thumbnail for any edited player, and mode "3" only when this player
            ' has FTPUpload set. Any other value, including an empty one, deletes nothing.
            ftpUploadMode = GetSetting(ModServer._SystemGuid, "FTP upload mode")
            If ftpUploadMode = "2" Then
                DeleteThumbnailFile(ConnectionID, value)
            ElseIf ftpUploadMode = "3" Then
                If value.FTPUpload = True Then
                    DeleteThumbnailFile(ConnectionID, value)
                End If
            End If

            ' Listeners hear of the change only after the database write and thumbnail handling
            ' succeeded. The event carries value as sent, including a RemoteFolder rewritten
            ' above.
            _notify.PlayerEvent(Me, Notifications.EventAction.Changed, value)
            LogEvent("Player " & value.Name & " changed", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("EditPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            ' Each Dispose sits in its own Try, so one failing call cannot skip the others or
            ' replace the exception rethrown from the catch.
            Try
                If dtTable IsNot Nothing Then dtTable.Dispose()
            Catch exinner As Exception
            End Try
            Try
                If cmdQuery IsNot Nothing Then cmdQuery.Dispose()
            Catch exinner As Exception
            End Try
            Try
                If adQuery IsNot Nothing Then adQuery.Dispose()
            Catch exinner As Exception
            End Try
            Try
                If cbCommandbuilder IsNot Nothing Then cbCommandbuilder.Dispose()
            Catch exinner As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Writes only the properties whose keys are present, so a caller can report any subset of
    ''' Version, ScreenWidth and ScreenHeight. It sends no notification and swallows every exception
    ''' without logging, so a failed write is invisible to the caller.
    ''' </summary>
    Private Sub EditPlayerProperties(PlayerID As Double, Properties As Hashtable)
        Dim dtTable As DataTable = Nothing
        Dim drRow As DataRow
        Dim cmdQuery As OleDbCommand = Nothing
        Dim adQuery As OleDbDataAdapter = Nothing
        Dim cbCommandbuilder As OleDbCommandBuilder = Nothing

        Try
            cmdQuery = New OleDbCommand

            cmdQuery.CommandType = CommandType.Text
            cmdQuery.CommandText = "SELECT * FROM tblplayers WHERE ID=?"
            ' The PlayerID Double is passed as the value of the positional ? placeholder.
            cmdQuery.Parameters.AddWithValue("ID", PlayerID)
            cmdQuery.Connection = New OleDbConnection(_DatabaseConnstr)

            adQuery = New OleDbDataAdapter(cmdQuery)
            cbCommandbuilder = New OleDbCommandBuilder(adQuery)

            cbCommandbuilder.QuotePrefix = "["
            cbCommandbuilder.QuoteSuffix = "]"

            dtTable = New DataTable

            adQuery.Fill(dtTable)

            ' An ID with no row is ignored rather than raised as an error.
            If dtTable.Rows.Count > 0 Then
                'now edit the table and copy to the database
                drRow = dtTable.Rows(0)
                ' Keys must match exactly in upper case unless the Hashtable was built with a
                ' case-insensitive comparer. For example, {"SCREENWIDTH"=1920} updates only
                ' ScreenWidth, while a "ScreenWidth" key would be ignored under the default
                ' comparer. Values are stored as given, with no conversion here.
                If Properties.Contains("VERSION") Then drRow.Item("Version") = Properties.Item("VERSION")
                If Properties.Contains("SCREENWIDTH") Then drRow.Item("ScreenWidth") = Properties.Item("SCREENWIDTH")
                If Properties.Contains("SCREENHEIGHT") Then drRow.Item("ScreenHeight") = Properties.Item("SCREENHEIGHT")

                ' When none of the three keys is present, the row is unchanged and Update sends
                ' nothing, yet _ReloadTblPlayers is still raised below.
                adQuery.Update(dtTable)
                cmdQuery.Connection.Close()
                cmdQuery.Connection.Dispose()

                _ReloadTblPlayers = True
            End If
        Catch ex As Exception
        Finally
            Try
                If dtTable IsNot Nothing Then dtTable.Dispose()
            Catch exinner As Exception
            End Try
            Try
                If cmdQuery IsNot Nothing Then cmdQuery.Dispose()
            Catch exinner As Exception
            End Try
            Try
                If adQuery IsNot Nothing Then adQuery.Dispose()
            Catch exinner As Exception
            End Try
            Try
                If cbCommandbuilder IsNot Nothing Then cbCommandbuilder.Dispose()
            Catch exinner As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Removes a player visible to this connection. Its assignments and group memberships are
    ''' deleted first, then its tblplayers row, followed by the same thumbnail, notification and
    ''' logging steps as EditPlayer. Failures are logged and rethrown with only the message.
    ''' </summary>
    Public Sub DeletePlayer(ConnectionID As System.Guid, value As ValneRio.IPoint.IServer.Player) Implements ValneRio.IPoint.IServer.DeletePlayer
        Dim dtTable As DataTable = Nothing
        Dim cmdQuery As OleDbCommand = Nothing
        Dim adQuery As OleDbDataAdapter = Nothing
        Dim cbCommandbuilder As OleDbCommandBuilder = Nothing

        Try
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If

            Dim objPlayers As Collection
            Dim PlayerExist As Boolean = False
            Dim iCount As Integer
            Dim I As Integer

            objPlayers = Players(ConnectionID)
            iCount = objPlayers.Count

            For I = 1 To iCount
                ' As in EditPlayer, the match is by DBID; value.Name is used only in messages and
                ' in the name filters below.
                If CType(objPlayers.Item(I), Player).DBID = value.DBID Then
                    PlayerExist = True
                    Exit For
                End If
            Next
            If PlayerExist = False Then
                Throw New Exception("Player " & value.Name & " does not exist.")
            End If

            'Delete player assignments
            Dim collAssignments As Collection = Assignments(ConnectionID, value.DBID, False)
            ' Assignments are fetched for this DBID and then filtered again by exact,
            ' case-sensitive name; only those passing both are deleted. An exception in either
            ' loop stops the method before the player row is touched.
            For Each Assignment As Assignment In collAssignments
                If value.Name = Assignment.Player Then
                    DeleteAssignment(ConnectionID, Assignment)
                End If
            Next
            Dim collPlayers As Collection = GroupPlayers(ConnectionID)
            ' Every group entry with this name is removed, since one player may belong to several
            ' groups.
            For Each collPlayer As GroupPlayer In collPlayers
                If value.Name = collPlayer.Player Then
                    'One player has registered in several groups!!!!
                    DeleteGroupPlayer(ConnectionID, collPlayer)
                End If
            Next

            cmdQuery = New OleDbCommand
            cmdQuery.CommandType = CommandType.Text
            cmdQuery.CommandText = "SELECT * FROM tblplayers WHERE ID=?"
            cmdQuery.Parameters.AddWithValue("ID", value.DBID)
            cmdQuery.Connection = New OleDbConnection(_DatabaseConnstr)

            adQuery = New OleDbDataAdapter(cmdQuery)
            cbCommandbuilder = New OleDbCommandBuilder(adQuery)

            cbCommandbuilder.QuotePrefix = "["
            cbCommandbuilder.QuoteSuffix = "]"

            dtTable = New DataTable
            adQuery.Fill(dtTable)
            ' Delete only marks the row; Update then sends the DELETE built by the command
            ' builder. With no row for this ID, Rows(0) throws and nothing further is deleted.
            dtTable.Rows(0).Delete()
            adQuery.Update(dtTable)
            cmdQuery.Connection.Close()
            cmdQuery.Connection.Dispose()

            _ReloadTblPlayers = True
            CalculateThumbnailNeeded(ConnectionID)

            ' Same mode rule as EditPlayer: "2" always deletes the thumbnail, "3" only for a
            ' player with FTPUpload, and anything else never.
            Dim ftpUploadMode As String = GetSetting(ModServer._SystemGuid, "FTP upload mode")
            If ftpUploadMode = "2" Then
                DeleteThumbnailFile(ConnectionID, value)
            ElseIf ftpUploadMode = "3" Then
                If value.FTPUpload = True Then
                    DeleteThumbnailFile(ConnectionID, value)
                End If
            End If

            ' The Deleted event carries the Player object the caller sent, not a row reread from
            ' the database.
            _notify.PlayerEvent(Me, Notifications.EventAction.Deleted, value)
            LogEvent("Player " & value.Name & " deleted", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("DeletePlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If dtTable IsNot Nothing Then dtTable.Dispose()
            Catch exinner As Exception
            End Try
            Try
                If cmdQuery IsNot Nothing Then cmdQuery.Dispose()
            Catch exinner As Exception
            End Try
            Try
                If adQuery IsNot Nothing Then adQuery.Dispose()
            Catch exinner As Exception
            End Try
            Try
                If cbCommandbuilder IsNot Nothing Then cbCommandbuilder.Dispose()
            Catch exinner As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Sends a reboot request to every connected player application whose name matches, ignoring
    ''' case. The loop has no Exit For, so several connections sharing one name each receive their
    ''' own request.
    ''' </summary>
    Public Sub RebootPlayer(ConnectionID As System.Guid, name As String) Implements ValneRio.IPoint.IServer.RebootPlayer

        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim found As Boolean = False
            ' Iterating over a clone of _playerapplications means connections added or removed
            ' meanwhile cannot break the enumeration.
            For Each element In CType(_playerapplications.Clone, Hashtable)
                Try
                    ' The per-entry Try swallows any failure, such as a value that is not a
                    ' ConnectionInfo. With name Nothing, name.ToLower throws here for every entry,
                    ' found stays False, and the caller gets "Player  is not connected."
                    Dim ci As ConnectionInfo = CType(element.value, ConnectionInfo)
                    If ci.Name.ToLower = name.ToLower Then
                        ' found is set before sending, so a matching entry counts even if starting
                        ' the thread or queueing fails afterwards.
                        found = True
                        Dim notify As New tRebootPlayer
                        notify.Parent = Me
                        notify.conninfo = ci
                        ' An active connection gets Send on a new thread that is neither joined
                        ' nor awaited, so this method returns at once. An inactive one has the
                        ' request added to its Notifications collection instead.
                        If ci.ActiveConnection Then
                            Dim t As New Thread(AddressOf notify.Send)
                            t.Start()
                        Else
                            ci.Notifications.Add(notify)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            If found = False Then
                Throw New Exception("Player " & name & " is not connected.")
            End If
            ' The log records only that the request was started or queued, not that the player
            ' acted on it.
            LogEvent("Player " & name & " reboot initiated", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("RebootPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same matching, delivery and error rules as RebootPlayer, sending a tShutdownPlayer instead.
    ''' </summary>
    Public Sub ShutdownPlayer(ConnectionID As System.Guid, name As String) Implements ValneRio.IPoint.IServer.ShutdownPlayer

        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim found As Boolean = False
            For Each element In CType(_playerapplications.Clone, Hashtable)
                Try
                    Dim ci As ConnectionInfo = CType(element.value, ConnectionInfo)
                    If ci.Name.ToLower = name.ToLower Then
                        found = True
                        Dim notify As New tShutdownPlayer
                        notify.Parent = Me
                        notify.conninfo = ci
                        ' As in RebootPlayer, a thread is started only for an active connection;
                        ' otherwise the request waits in Notifications.
                        If ci.ActiveConnection Then
                            Dim t As New Thread(AddressOf notify.Send)
                            t.Start()
                        Else
                            ci.Notifications.Add(notify)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            If found = False Then
                Throw New Exception("Player " & name & " is not connected.")
            End If
            LogEvent("Player " & name & " shutdown initiated", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("ShutdownPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern with tLogoffPlayer. The "not connected" error means no name matched, not that
    ''' sending failed.
    ''' </summary>
    Public Sub LogoffPlayer(ConnectionID As System.Guid, name As String) Implements ValneRio.IPoint.IServer.LogoffPlayer

        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim found As Boolean = False
            For Each element In CType(_playerapplications.Clone, Hashtable)
                Try
                    Dim ci As ConnectionInfo = CType(element.value, ConnectionInfo)
                    If ci.Name.ToLower = name.ToLower Then
                        found = True
                        Dim notify As New tLogoffPlayer
                        notify.Parent = Me
                        notify.conninfo = ci
                        If ci.ActiveConnection Then
                            Dim t As New Thread(AddressOf notify.Send)
                            t.Start()
                        Else
                            ci.Notifications.Add(notify)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            If found = False Then
                Throw New Exception("Player " & name & " is not connected.")
            End If
            LogEvent("Player " & name & " logoff initiated", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("LogoffPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern with tRestartPlayer. Each matching connection gets its own object, so queued
    ''' requests are not shared between connections.
    ''' </summary>
    Public Sub RestartPlayer(ConnectionID As System.Guid, name As String) Implements ValneRio.IPoint.IServer.RestartPlayer

        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim found As Boolean = False
            For Each element In CType(_playerapplications.Clone, Hashtable)
                Try
                    Dim ci As ConnectionInfo = CType(element.value, ConnectionInfo)
                    If ci.Name.ToLower = name.ToLower Then
                        found = True
                        Dim notify As New tRestartPlayer
                        notify.Parent = Me
                        notify.conninfo = ci
                        If ci.ActiveConnection Then
                            Dim t As New Thread(AddressOf notify.Send)
                            t.Start()
                        Else
                            ci.Notifications.Add(notify)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            If found = False Then
                Throw New Exception("Player " & name & " is not connected.")
            End If
            LogEvent("Player " & name & " restart initiated", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("RestartPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern with tStartViewer, matching names case-insensitively over a clone of
    ''' _playerapplications.
    ''' </summary>
    Public Sub StartViewer(ConnectionID As System.Guid, name As String) Implements ValneRio.IPoint.IServer.StartViewer

        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim found As Boolean = False
            For Each element In CType(_playerapplications.Clone, Hashtable)
                Try
                    Dim ci As ConnectionInfo = CType(element.value, ConnectionInfo)
                    If ci.Name.ToLower = name.ToLower Then
                        found = True
                        Dim notify As New tStartViewer
                        notify.Parent = Me
                        notify.conninfo = ci
                        If ci.ActiveConnection Then
                            Dim t As New Thread(AddressOf notify.Send)
                            t.Start()
                        Else
                            ci.Notifications.Add(notify)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            If found = False Then
                Throw New Exception("Player " & name & " is not connected.")
            End If
            ' Logged once per call, however many connections matched.
            LogEvent("Player " & name & " start viewer initiated", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("StartViewer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern with tStopViewer. A name that differs in anything other than case yields the
    ''' "not connected" error.
    ''' </summary>
    Public Sub StopViewer(ConnectionID As System.Guid, name As String) Implements ValneRio.IPoint.IServer.StopViewer

        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim found As Boolean = False
            For Each element In CType(_playerapplications.Clone, Hashtable)
                Try
                    Dim ci As ConnectionInfo = CType(element.value, ConnectionInfo)
                    If ci.Name.ToLower = name.ToLower Then
                        found = True
                        Dim notify As New tStopViewer
                        notify.Parent = Me
                        notify.conninfo = ci
                        If ci.ActiveConnection Then
                            Dim t As New Thread(AddressOf notify.Send)
                            t.Start()
                        Else
                            ci.Notifications.Add(notify)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            If found = False Then
                Throw New Exception("Player " & name & " is not connected.")
            End If
            LogEvent("Player " & name & " stop viewer initiated", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("StopViewer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern with tExitPlayer, started on a thread for active connections and queued
    ''' otherwise.
    ''' </summary>
    Public Sub ExitPlayer(ConnectionID As System.Guid, name As String) Implements ValneRio.IPoint.IServer.ExitPlayer

        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim found As Boolean = False
            For Each element In CType(_playerapplications.Clone, Hashtable)
                Try
                    Dim ci As ConnectionInfo = CType(element.value, ConnectionInfo)
                    If ci.Name.ToLower = name.ToLower Then
                        found = True
                        Dim notify As New tExitPlayer
                        notify.Parent = Me
                        notify.conninfo = ci
                        If ci.ActiveConnection Then
                            Dim t As New Thread(AddressOf notify.Send)
                            t.Start()
                        Else
                            ci.Notifications.Add(notify)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            If found = False Then
                Throw New Exception("Player " & name & " is not connected.")
            End If
            LogEvent("Player " & name & " exit initiated", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("ExitPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' The caller receives a new Exception with the original message only, after the error
            ' has been logged above.
            Throw New Exception(ex.Message)
        End Try
    End Sub


#End Region

End Class
