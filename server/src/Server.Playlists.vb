Imports System.IO
Imports System.ComponentModel
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.FileIO


Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

#Region "Device Playlist Interface"


#Region ": Playlist"

    ''' <summary>
    ''' The name must be unique, ignoring case. The new row's ID is read back by name after the
    ''' insert, so that uniqueness is what makes the read-back return the right row.
    ''' </summary>
    Public Sub AddPlaylist(ByVal ConnectionID As System.Guid, ByVal value As IServer.Playlist) Implements IServer.AddPlaylist
        ' These locals start as Nothing, so the Finally disposes only the objects actually created
        ' before any failure.
        Dim _record As DataRow
        Dim _table As DataTable
        Dim _cm As OleDbCommand
        Dim _da As OleDbDataAdapter
        Dim _cb As OleDbCommandBuilder
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
            'Check if name already exists
            For y As Integer = 1 To Playlists(ConnectionID).Count
                ' ToLower makes "Lobby" and "lobby" count as the same playlist.
                If CType(Playlists(ConnectionID).Item(y), IServer.Playlist).Name.ToLower = value.Name.ToLower Then
                    ' The duplicate check runs against the playlists this connection can list,
                    ' before anything is written.
                    Throw New Exception("Playlist " & value.Name & " does already exists.")
                End If
            Next

            _cm = New OleDbCommand
            ' TableDirect loads the whole table. Fill is needed so the command builder and NewRow
            ' know the columns.
            _cm.CommandType = CommandType.TableDirect
            _cm.CommandText = "tblplaylists"
            _cm.Connection = New OleDbConnection(_DatabaseConnstr)
            _da = New OleDbDataAdapter(_cm)
            _cb = New OleDbCommandBuilder(_da)
            ' Brackets quote column names such as Name and Type in the INSERT, UPDATE and DELETE
            ' statements the builder generates.
            _cb.QuotePrefix = "["
            _cb.QuoteSuffix = "]"

            _table = New DataTable
            _da.Fill(_table)
            _record = _table.NewRow
            _record.Item("Name") = value.Name
            _record.Item("Description") = value.Description
            _record.Item("Type") = value.Type
            _record.Item("Selection") = value.Selection
            _record.Item("FolderFiles") = value.FolderFiles
            _record.Item("CopyLocal") = value.CopyLocal
            _record.Item("Randomize") = value.Randomize
            _record.Item("AdvanceTime") = value.AdvanceTime
            _record.Item("Animation") = value.Animation
            _record.Item("AnimationSpeed") = value.AnimationSpeed
            _record.Item("PlaylistSignalBegin") = value.PlaylistSignalBegin
            _record.Item("PlaylistSignalEnd") = value.PlaylistSignalEnd
            _record.Item("PlaylistSendSignals") = value.PlaylistSendSignals
            _record.Item("PlaylistSignalCOMPort") = value.PlaylistSignalCOMPort
            _record.Item("PlaylistSignalSource") = value.PlaylistSignalSource
            _record.Item("PlaylistSignalWait") = value.PlaylistSignalWait
            _table.Rows.Add(_record)
            ' Update sends only the added row, as an INSERT built by the command builder. The rows
            ' loaded by Fill are unchanged and produce no statements.
            _da.Update(_table)
            ' The first connection is closed and disposed before the command is pointed at a fresh
            ' connection for the read-back.
            _cm.Connection.Close()
            _cm.Connection.Dispose()

            ' The same command object is reused for the read-back. OLE DB binds ? placeholders by
            ' position, so the parameter name is not used.
            _cm.CommandType = CommandType.Text
            _cm.CommandText = "SELECT * FROM tblPlaylists WHERE Name=?"
            ' A null name is searched as an empty string.
            _cm.Parameters.AddWithValue("Name", If(value.Name, ""))
            _cm.Connection = New OleDbConnection(_DatabaseConnstr)
            _da = New OleDbDataAdapter(_cm)
            _table = New DataTable
            _da.Fill(_table)
            ' Fill opens a closed connection itself and closes it afterwards, so this only
            ' releases it.
            _cm.Connection.Dispose()
            ' Throws if no row matches; the Catch below logs and rethrows it.
            value.DBID = CType(_table.Rows(0)("ID"), Double)

            ' Clients are notified only after the row is stored and DBID is set, so they receive
            ' the database ID.
            _notify.PlaylistEvent(Me, Notifications.EventAction.Added, value)
            LogEvent("Playlist " & value.Name & " added", EventLogEntryType.Information, False, Me)
        Catch obe As Exception
            LogEvent("AddPlaylist: " & obe.Message, EventLogEntryType.Error, False, Me)
            ' Callers get only the message; the original exception type and stack are not passed
            ' on.
            Throw New Exception(obe.Message)
        Finally
            ' Each disposal has its own Try so that one failing does not skip the rest.
            Try
                If _table IsNot Nothing Then _table.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _cm IsNot Nothing Then _cm.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _da IsNot Nothing Then _da.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _cb IsNot Nothing Then _cb.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Only DBID has to match a playlist of this connection. The new name is stored as given.
    ''' </summary>
    Public Sub EditPlaylist(ByVal ConnectionID As System.Guid, ByVal value As IServer.Playlist) Implements IServer.EditPlaylist
        Dim _values As Collection
        Dim _table As DataTable
        Dim _cm As OleDbCommand
        Dim _da As OleDbDataAdapter
        Dim _cb As OleDbCommandBuilder
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
            ' The existence check goes through Playlists for this connection, so a DBID that the
            ' connection cannot list is refused before the database is touched.
            Dim _exist As Boolean = False
            _values = Playlists(ConnectionID)
            For i As Integer = 1 To _values.Count
                If CType(_values(i), IServer.Playlist).DBID = value.DBID Then
                    _exist = True
                    Exit For
                End If
            Next
            If Not _exist Then Throw New Exception("Playlist " & value.Name & " does not exist.")

            _cm = New OleDbCommand
            _cm.CommandType = CommandType.Text
            ' The DBID is written into the SQL text instead of being bound, so DBID 42 gives
            ' "SELECT * FROM tblPlaylists WHERE ID=42".
            _cm.CommandText = "SELECT * FROM tblPlaylists WHERE ID=" & value.DBID
            _cm.Connection = New OleDbConnection(_DatabaseConnstr)
            _da = New OleDbDataAdapter(_cm)
            ' The builder derives the UPDATE from this single-table SELECT. It needs the table's
            ' key column among the selected columns, which SELECT * supplies.
            _cb = New OleDbCommandBuilder(_da)
            _cb.QuotePrefix = "["
            _cb.QuoteSuffix = "]"

            _table = New DataTable
            _da.Fill(_table)
            ' Rows(0) throws if the row is gone from the database even though the connection's
            ' list still holds it.
            With _table.Rows(0)
                .Item("Name") = value.Name
                .Item("Description") = value.Description
                .Item("Type") = value.Type
                .Item("Selection") = value.Selection
                .Item("FolderFiles") = value.FolderFiles
                .Item("CopyLocal") = value.CopyLocal
                .Item("Randomize") = value.Randomize
                .Item("AdvanceTime") = value.AdvanceTime
                .Item("Animation") = value.Animation
                .Item("AnimationSpeed") = value.AnimationSpeed
                .Item("PlaylistSignalBegin") = value.PlaylistSignalBegin
                .Item("PlaylistSignalEnd") = value.PlaylistSignalEnd
                .Item("PlaylistSendSignals") = value.PlaylistSendSignals
                .Item("PlaylistSignalCOMPort") = value.PlaylistSignalCOMPort
                .Item("PlaylistSignalSource") = value.PlaylistSignalSource
                .Item("PlaylistSignalWait") = value.PlaylistSignalWait
            End With
            ' Update writes the row back through the UPDATE the builder generated, and the
            ' connection is then released.
            _da.Update(_table)
            _cm.Connection.Close()
            _cm.Connection.Dispose()

            ' Clients receive the incoming value as it was sent, not a fresh read of the stored
            ' row.
            _notify.PlaylistEvent(Me, Notifications.EventAction.Changed, value)
            LogEvent("Playlist " & value.Name & " changed", EventLogEntryType.Information, False, Me)
        Catch obe As Exception
            LogEvent("EditPlaylist: " & obe.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(obe.Message)
        Finally
            Try
                If _table IsNot Nothing Then _table.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _cm IsNot Nothing Then _cm.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _da IsNot Nothing Then _da.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _cb IsNot Nothing Then _cb.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: assignments, then items, then the playlist row, so that nothing still refers
    ''' to the playlist when its row goes. Clients are notified only after all of these succeed.
    ''' </summary>
    Public Sub DeletePlaylist(ByVal ConnectionID As System.Guid, ByVal value As IServer.Playlist) Implements IServer.DeletePlaylist
        Dim _values As Collection
        Dim _table As DataTable
        Dim _cm As OleDbCommand
        Dim _da As OleDbDataAdapter
        Dim _cb As OleDbCommandBuilder
        Dim assignment As IServer.Assignment
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
            ' The same existence check by DBID as in EditPlaylist; the name in value is used only
            ' in messages and in the assignment match below.
            Dim _exist As Boolean = False
            _values = Playlists(ConnectionID)
            For i As Integer = 1 To _values.Count
                If CType(_values(i), IServer.Playlist).DBID = value.DBID Then
                    _exist = True
                    Exit For
                End If
            Next
            If Not _exist Then Throw New Exception("Playlist " & value.Name & " does not exist.")

            ' Verwijderd de Playlist uit eventuele Assignments
            _values = Assignments(ConnectionID)
            ' Assignments refer to the playlist by name, not DBID. Only the video and audio
            ' playlist types are removed; other types are kept.
            For Each assignment In _values
                If assignment.Type = AssignmentType.VideoPlaylist Then
                    If value.Name = assignment.Playlist Then
                        DeleteAssignment(ConnectionID, assignment)
                    End If
                ElseIf assignment.Type = AssignmentType.AudioPlaylist Then
                    If value.Name = assignment.Playlist Then
                        DeleteAssignment(ConnectionID, assignment)
                    End If
                End If
            Next

            ' Verwijder de Items uit de Playlist.
            _values = PlaylistItems(ConnectionID, value.DBID, False)
            For Each _item As IServer.PlaylistItem In _values
                ' The PlaylistID test repeats the query's own filter, so every returned item
                ' passes it.
                If value.DBID = _item.PlaylistID Then DeletePlaylistItem(ConnectionID, _item)
            Next

            _cm = New OleDbCommand
            _cm.CommandType = CommandType.Text
            _cm.CommandText = "SELECT * FROM tblPlaylists WHERE ID=" & value.DBID
            _cm.Connection = New OleDbConnection(_DatabaseConnstr)
            _da = New OleDbDataAdapter(_cm)
            _cb = New OleDbCommandBuilder(_da)
            _cb.QuotePrefix = "["
            _cb.QuoteSuffix = "]"

            _table = New DataTable
            _da.Fill(_table)
            ' Rows(0) throws if the playlist row is already gone. Delete only marks the row, and
            ' the following Update sends the DELETE.
            _table.Rows(0).Delete()
            _da.Update(_table)
            _cm.Connection.Close()
            _cm.Connection.Dispose()

            ' Each earlier delete is committed on its own. A failure at the final step therefore
            ' leaves the assignments and items already removed.
            _notify.PlaylistEvent(Me, Notifications.EventAction.Deleted, value)
            LogEvent("Playlist " & value.Name & " deleted", EventLogEntryType.Information, False, Me)
        Catch obe As Exception
            LogEvent("DeletePlaylist: " & obe.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(obe.Message)
        Finally
            Try
                If _table IsNot Nothing Then _table.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _cm IsNot Nothing Then _cm.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _da IsNot Nothing Then _da.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _cb IsNot Nothing Then _cb.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Sub
#End Region

#Region ": PlaylistItems"

    ''' <summary>
    ''' Syncs by position, not by DBID. The i-th incoming item overwrites the i-th stored row
    ''' (ordered by Sequence), extra incoming items are added, and surplus stored rows are deleted.
    ''' For example, with 5 stored and 3 incoming, rows 1 to 3 are edited if they differ and rows 4
    ''' and 5 are deleted; with 3 stored and 5 incoming, 3 are edited and 2 are added.
    ''' </summary>
    Public Sub SavePlaylistItems(ByVal ConnectionID As System.Guid, ByVal playlist As IServer.Playlist, ByVal value As Collection) Implements IServer.SavePlaylistItems
        ' LoggedOn is not checked directly here. PlaylistItems and each add, edit or delete call
        ' check it.
        Try
            ' Check all IServer.PlaylistItem and update record
            Dim _existing As Collection = PlaylistItems(ConnectionID, playlist.DBID, False)
            Dim _existingItem, _item As IServer.PlaylistItem
            ' position is a Double used as a 1-based index into both Collections, from 1 to
            ' value.Count.
            Dim position As Double
            Dim save As Boolean

            For position = 1 To value.Count
                save = False
                If position <= _existing.Count Then
                    _existingItem = CType(_existing(position), IServer.PlaylistItem)
                    _item = CType(value(position), IServer.PlaylistItem)
                Else
                    ' A blank item differs from the incoming one, so all fields are copied; it is
                    ' then always added, whatever save says.
                    _existingItem = New PlaylistItem
                    _item = CType(value(position), IServer.PlaylistItem)
                End If
                ' Existing rows were queried by this playlist's ID, so only the new blank item
                ' trips this check; it gets the target playlist's ID.
                If _existingItem.PlaylistID <> playlist.DBID Then
                    _existingItem.PlaylistID = playlist.DBID
                    save = True
                End If
                ' Sequence is copied from the incoming item. Matching pairs items by the stored
                ' Sequence order, but the saved order follows the incoming Sequence values.
                If _existingItem.Sequence <> _item.Sequence Then
                    _existingItem.Sequence = _item.Sequence
                    save = True
                End If
                If _existingItem.Folder <> _item.Folder Then
                    _existingItem.Folder = _item.Folder
                    save = True
                End If
                If _existingItem.Filename <> _item.Filename Then
                    _existingItem.Filename = _item.Filename
                    save = True
                End If
                If _existingItem.Description <> _item.Description Then
                    _existingItem.Description = _item.Description
                    save = True
                End If
                If _existingItem.Expiration <> _item.Expiration Then
                    _existingItem.Expiration = _item.Expiration
                    save = True
                End If
                ' Existing rows are written only when at least one field changed.
                If position <= _existing.Count Then
                    ' Update the record
                    If save Then EditPlaylistItem(ConnectionID, _existingItem)
                Else
                    ' Insert new record
                    AddPlaylistItem(ConnectionID, _existingItem)
                End If
            Next
            ' Delete all IServer.PlaylistItem that are not needed anymore
            For position = value.Count + 1 To _existing.Count
                ' _existing is the list read at the start, untouched by the edits and adds above,
                ' so indexing it here still reaches the original surplus rows.
                DeletePlaylistItem(ConnectionID, CType(_existing(position), IServer.PlayListItem))
            Next
        Catch obe As Exception
            ' Each edit, add or delete commits separately. When a failure is caught here, the
            ' positions handled before it are already saved.
            LogEvent("SavePlaylistItems: " & obe.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(obe.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Stores a new item and reads its ID back as the newest row with the same playlist and
    ''' sequence.
    ''' </summary>
    Public Sub AddPlaylistItem(ByVal ConnectionID As System.Guid, ByVal value As IServer.PlayListItem)
        Dim _record As DataRow
        Dim _table As DataTable
        Dim _cm As OleDbCommand
        Dim _da As OleDbDataAdapter
        Dim _cb As OleDbCommandBuilder
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            _cm = New OleDbCommand
            ' The whole items table is loaded so that NewRow has every column and the builder can
            ' generate the INSERT.
            _cm.CommandType = CommandType.TableDirect
            _cm.CommandText = "tblplaylistitems"
            _cm.Connection = New OleDbConnection(_DatabaseConnstr)
            _da = New OleDbDataAdapter(_cm)
            _cb = New OleDbCommandBuilder(_da)
            _cb.QuotePrefix = "["
            _cb.QuoteSuffix = "]"

            _table = New DataTable
            _da.Fill(_table)
            _record = _table.NewRow
            _record.Item("PlaylistID") = value.PlaylistID
            _record.Item("Sequence") = value.Sequence
            _record.Item("Folder") = value.Folder
            _record.Item("Filename") = value.Filename
            _record.Item("Description") = value.Description
            _record.Item("Expiration") = value.Expiration
            _table.Rows.Add(_record)
            _da.Update(_table)
            _cm.Connection.Close()
            _cm.Connection.Dispose()

            _cm.CommandType = CommandType.Text
            ' ORDER BY ID DESC puts the highest ID first. If playlist 7 already has an item at
            ' sequence 3 with ID 40 and the new row gets ID 41, Rows(0) is the new row, provided
            ' new rows receive higher IDs.
            _cm.CommandText = "SELECT * FROM tblPlaylistItems WHERE PlaylistID=? AND Sequence=? ORDER BY ID DESC"
            ' The placeholders bind by position, so PlaylistID must be added before Sequence to
            ' match the query text.
            _cm.Parameters.AddWithValue("PlaylistID", value.PlaylistID)
            _cm.Parameters.AddWithValue("Sequence", value.Sequence)
            _cm.Connection = New OleDbConnection(_DatabaseConnstr)
            _da = New OleDbDataAdapter(_cm)
            _table = New DataTable
            _da.Fill(_table)
            ' Rows(0) throws if the read-back finds nothing. The Catch then logs and rethrows,
            ' although the row has already been inserted.
            value.DBID = CType(_table.Rows(0)("ID"), Double)

            ' Clients receive value with its new DBID.
            _notify.PlaylistItemEvent(Me, Notifications.EventAction.Added, value)
            LogEvent("Playlist item " & value.Sequence & " added to playlist " & value.PlaylistID, EventLogEntryType.Information, False, Me)
        Catch obe As Exception
            LogEvent("AddPlaylistItem: " & obe.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(obe.Message)
        Finally
            Try
                If _table IsNot Nothing Then _table.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _cm IsNot Nothing Then _cm.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _da IsNot Nothing Then _da.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _cb IsNot Nothing Then _cb.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Both wrappers share one routine. The action chosen here decides what happens to the row and
    ''' is passed on in the notification.
    ''' </summary>
    Public Sub EditPlaylistItem(ByVal ConnectionID As System.Guid, ByVal value As IServer.PlayListItem)
        EditOrDeletePlaylistItem(ConnectionID, value, Notifications.EventAction.Changed)
    End Sub

    Public Sub DeletePlaylistItem(ByVal ConnectionID As System.Guid, ByVal value As IServer.PlayListItem)
        EditOrDeletePlaylistItem(ConnectionID, value, Notifications.EventAction.Deleted)
    End Sub

    ''' <summary>
    ''' Writes the item's fields to its row, or deletes the row, then tells the clients.
    ''' </summary>
    Private Sub EditOrDeletePlaylistItem(ByVal ConnectionID As System.Guid, ByVal value As IServer.PlayListItem, ByVal action As Notifications.EventAction)
        Dim _table As DataTable
        Dim _cm As OleDbCommand
        Dim _da As OleDbDataAdapter
        Dim _cb As OleDbCommandBuilder
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            _cm = New OleDbCommand
            _cm.CommandType = CommandType.Text
            _cm.CommandText = "SELECT * FROM tblPlaylistItems WHERE ID=?"
            ' The ID is bound as a parameter here, unlike the playlist methods, which write the ID
            ' into the SQL text.
            _cm.Parameters.AddWithValue("ID", value.DBID)
            _cm.Connection = New OleDbConnection(_DatabaseConnstr)
            _da = New OleDbDataAdapter(_cm)
            _cb = New OleDbCommandBuilder(_da)
            _cb.QuotePrefix = "["
            _cb.QuoteSuffix = "]"

            _table = New DataTable
            _da.Fill(_table)
            ' A missing row is reported with its ID here, instead of failing later on Rows(0).
            If _table.Rows.Count = 0 Then Throw New Exception("Playlist item " & value.DBID & " does not exist.")
            ' Any action other than Deleted writes the fields. Only Changed reaches this branch
            ' from the two wrappers.
            If action = Notifications.EventAction.Deleted Then
                _table.Rows(0).Delete()
            Else
                With _table.Rows(0)
                    .Item("PlaylistID") = value.PlaylistID
                    .Item("Sequence") = value.Sequence
                    .Item("Folder") = value.Folder
                    .Item("Filename") = value.Filename
                    .Item("Description") = value.Description
                    .Item("Expiration") = value.Expiration
                End With
            End If
            ' One Update call covers both cases: a deleted row becomes a DELETE and a modified row
            ' an UPDATE.
            _da.Update(_table)
            _cm.Connection.Close()
            _cm.Connection.Dispose()

            _notify.PlaylistItemEvent(Me, action, value)
            ' The action's name in lower case ends the message, as in "Playlist item 12 changed"
            ' or "Playlist item 12 deleted".
            LogEvent("Playlist item " & value.DBID & " " & action.ToString.ToLower, EventLogEntryType.Information, False, Me)
        Catch obe As Exception
            ' action.ToString gives "Changed" or "Deleted" as the prefix of the error entry.
            LogEvent(action.ToString & " playlist item: " & obe.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(obe.Message)
        Finally
            Try
                If _table IsNot Nothing Then _table.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _cm IsNot Nothing Then _cm.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _da IsNot Nothing Then _da.Dispose()
            Catch ex As Exception
            End Try
            Try
                If _cb IsNot Nothing Then _cb.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Returns the items of every playlist in Sequence order and checks whether each item's folder
    ''' or file can be found on this server. Unlike the per-playlist overload, it returns the
    ''' resolved path in Folder or Filename.
    ''' </summary>
    Public Function PlaylistItems(ByVal ConnectionID As System.Guid, ByVal FoundFilesOnly As Boolean) As Collection Implements IServer.PlaylistItems
        Dim _table As DataTable
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
            Dim _values As Collection = New Collection

            ' Sequence order over the whole table interleaves the items of different playlists
            ' that share sequence numbers.
            _table = GetDataText(_DatabaseConnstr, "tblplaylistitems", "SELECT * FROM TblPlaylistItems ORDER BY SEQUENCE")
            Dim _folder As String = ""
            Dim _filename As String = ""
            For Each _row As DataRow In _table.Rows
                Dim _valid As Boolean = False
                ' Reset per row so a previous row's path is not carried over.
                _folder = ""
                _filename = ""
                ' Appending "" turns DBNull into "", so null and empty both count as absent. A row
                ' with neither a folder nor a filename is never valid.
                If _row("Folder") & "" <> "" Then
                    ' Folder
                    If Directory.Exists(CType(_row("Folder"), String)) Then
                        _valid = True
                        _folder = CType(_row("folder"), String)
                    ElseIf Directory.Exists(MappedName(CType(_row("Folder"), String))) Then
                        _valid = True
                        _folder = MappedName(CType(_row("Folder"), String))
                    Else
                        ' When Folder is set but missing, Filename is not tried as a fallback. The
                        ' row is not deleted; it is left out of the result only when
                        ' FoundFilesOnly is True.
                        LogEvent("Folder " & _row("Folder") & " was not found on the server. This item is removed from the playlist.", EventLogEntryType.Warning, False, Me)
                    End If
                ElseIf _row("Filename") & "" <> "" Then
                    ' File
                    If File.Exists(CType(_row("FileName"), String)) Then
                        _valid = True
                        _filename = CType(_row("filename"), String)
                    ElseIf File.Exists(MappedName(CType(_row("filename"), String))) Then
                        _valid = True
                        _filename = MappedName(CType(_row("Filename"), String))
                    ElseIf (CType(_row("Filename") & "", String).ToUpper.StartsWith("HTTP://")) Then
                        _valid = True
                        _filename = CType(_row("Filename"), String)
                    Else
                        LogEvent("File " & _row("Filename") & " was not found on the server. This item is removed from the playlist.", EventLogEntryType.Warning, False, Me)
                    End If
                End If
                ' With FoundFilesOnly False every row is returned. Rows not found come back with
                ' an empty Folder and Filename in this overload.
                If (_valid And FoundFilesOnly) Or (Not FoundFilesOnly) Then
                    Dim value As New PlaylistItem
                    value.DBID = CType(_row("ID"), Double)
                    value.PlaylistID = CType(_row("PlaylistID"), Double)
                    value.Sequence = CType(_row("Sequence"), Double)
                    ' Holds the resolved path, stored or mapped, not necessarily the database
                    ' value.
                    value.Folder = _folder & ""
                    value.Filename = _filename & ""
                    value.Description = _row("Description") & ""
                    If IsDBNull(_row("Expiration")) Then
                        ' A null Expiration is returned as 31 Dec 9999, so callers never receive a
                        ' null date.
                        value.Expiration = #12/31/9999#
                    Else
                        value.Expiration = CType(_row("Expiration"), Date)
                    End If
                    _values.Add(value)
                End If
            Next

            Return _values
        Catch obe As Exception
            LogEvent("PlaylistItems: " & obe.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(obe.Message)
        Finally
            Try
                If _table IsNot Nothing Then _table.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Runs the same found-or-missing checks as the overload above, for one playlist only. The
    ''' returned Folder and Filename are the stored database values, even when the item was found
    ''' only through MappedName. SavePlaylistItems compares against these stored values.
    ''' </summary>
    Public Function PlaylistItems(ByVal ConnectionID As System.Guid, ByVal playlistid As Double, ByVal FoundFilesOnly As Boolean) As Collection Implements IServer.PlaylistItems
        Dim _table As DataTable
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
            Dim _values As Collection = New Collection

            ' The playlist ID is written into the SQL text, so 7 gives "... WHERE PlaylistID=7
            ' ORDER BY SEQUENCE".
            _table = GetDataText(_DatabaseConnstr, "tblplaylistitems", "SELECT * FROM TblPlaylistItems WHERE PlaylistID=" & playlistid & " ORDER BY SEQUENCE")
            Dim _folder As String = ""
            Dim _filename As String = ""
            For Each _row As DataRow In _table.Rows
                Dim _valid As Boolean = False
                If _row("Folder") & "" <> "" Then
                    ' Folder
                    If Directory.Exists(CType(_row("Folder"), String)) Then
                        _valid = True
                        _folder = CType(_row("folder"), String)
                    ElseIf Directory.Exists(MappedName(CType(_row("Folder"), String))) Then
                        _valid = True
                        _folder = MappedName(CType(_row("folder"), String))
                    Else
                        LogEvent("Folder " & _row("Folder") & " was not found on the server. This item is removed from the playlist.", EventLogEntryType.Warning, False, Me)
                    End If
                ElseIf _row("Filename") & "" <> "" Then
                    ' File
                    If File.Exists(CType(_row("FileName"), String)) Then
                        _valid = True
                        _filename = CType(_row("filename"), String)
                    ElseIf File.Exists(MappedName(CType(_row("filename"), String))) Then
                        _valid = True
                        _filename = MappedName(CType(_row("filename"), String))
                    ElseIf (CType(_row("Filename") & "", String).ToUpper.StartsWith("HTTP://")) Then
                        _valid = True
                        _filename = CType(_row("Filename"), String)
                    Else
                        LogEvent("File " & _row("Filename") & " was not found on the server. This item is removed from the playlist.", EventLogEntryType.Warning, False, Me)
                    End If
                End If
                If (_valid And FoundFilesOnly) Or (Not FoundFilesOnly) Then
                    Dim value As New PlaylistItem
                    value.DBID = CType(_row("ID"), Double)
                    value.PlaylistID = CType(_row("PlaylistID"), Double)
                    value.Sequence = CType(_row("Sequence"), Double)
                    ' The stored values are returned unchanged. The resolved paths above only
                    ' decide whether the row counts as found.
                    value.Folder = _row("Folder") & ""
                    value.Filename = _row("Filename") & ""
                    value.Description = _row("Description") & ""
                    If IsDBNull(_row("Expiration")) Then
                        value.Expiration = #12/31/9999#
                    Else
                        value.Expiration = CType(_row("Expiration"), Date)
                    End If
                    _values.Add(value)
                End If
            Next

            Return _values
        Catch obe As Exception
            LogEvent("PlaylistItems: " & obe.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(obe.Message)
        Finally
            Try
                If _table IsNot Nothing Then _table.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Function

#End Region

#End Region

End Class
