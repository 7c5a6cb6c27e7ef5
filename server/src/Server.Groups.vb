Imports ValneRio
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Web
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Net.Mail


Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

#Region " Groups "
    ''' <summary>
    ''' Updates a group's Name and Description. It first checks that the caller is logged on and
    ''' that the group's DBID is one the server lists for this connection. It then loads that single
    ''' tblGroups row, overwrites the two fields and writes the row back. Any failure is logged with
    ''' an "EditGroup:" prefix and rethrown.
    ''' </summary>
    Public Sub EditGroup(ByVal ConnectionID As Guid, ByVal value As IServer.Group) Implements IServer.EditGroup
        Dim dt As DataTable
        Dim cmd As OleDbCommand
        Dim da As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder

        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            ' The check matches on DBID only, so a group renamed by this call is still found. It
            ' runs before any database object is created, so an unknown group throws with nothing
            ' opened.
            Dim exists As Boolean = False
            Dim col As Collection = Groups(ConnectionID)
            ' VB Collection indexes start at 1, so the loop runs from 1 to Count inclusive.
            For i As Integer = 1 To col.Count
                If CType(col(i), Group).DBID = value.DBID Then
                    exists = True
                    Exit For
                End If
            Next
            If Not exists Then Throw New Exception("Group " & value.Name & " does not exist.")

            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            ' The row is selected by primary key, so the filled table holds one row, or none if
            ' the group was removed in the meantime.
            cmd.CommandText = "SELECT * FROM tblGroups WHERE ID=" & value.DBID
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(cmd)
            ' The command builder derives the UPDATE and DELETE statements from the SELECT. The
            ' bracket quote characters wrap the column and table names it emits, so names that
            ' clash with SQL keywords, such as Name, still parse.
            cb = New OleDbCommandBuilder(da)
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"

            dt = New DataTable
            da.Fill(dt)
            ' If the SELECT returned no row, Rows(0) throws; the Catch block logs and rethrows
            ' that error.
            With dt.Rows(0)
                .Item("Name") = value.Name
                .Item("Description") = value.Description
            End With
            ' Update sends only rows whose state changed, so here it issues a single UPDATE for
            ' the edited row.
            da.Update(dt)
            cmd.Connection.Close()
            cmd.Connection.Dispose()

            ' Listeners are notified only after the database write succeeds, so they never hear of
            ' a change that failed to save.
            _notify.GroupEvent(Me, Notifications.EventAction.Changed, CType(value, Group))
            LogEvent("Group " & value.Name & " changed", System.Diagnostics.EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("EditGroup: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' Only the message is carried over; the original exception type and stack trace are
            ' dropped, so callers always receive a plain Exception.
            Throw New Exception(ex.Message)
        Finally
            ' Each Dispose has its own Try so that one failure does not skip the rest. A variable
            ' is still Nothing if the error came before it was created.
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not cmd Is Nothing Then cmd.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not cb Is Nothing Then cb.Dispose()
            Catch ex As Exception
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Deletes a group after removing everything that refers to it. Its assignments go first, then
    ''' its memberships, then the tblGroups row itself. Each dependent delete goes through the
    ''' public Delete methods, so every removal does its own existence check, database write and
    ''' notification before the group row is removed.
    ''' </summary>
    Public Sub DeleteGroup(ByVal ConnectionID As Guid, ByVal value As IServer.Group) Implements IServer.DeleteGroup
        Dim dt As DataTable
        Dim cmd As OleDbCommand
        Dim da As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder

        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
            ' This is the same DBID existence check as in EditGroup, and it also runs before any
            ' dependent rows are touched.
            Dim exists As Boolean = False
            Dim col As Collection = Groups(ConnectionID)
            For i As Integer = 1 To col.Count
                If CType(col(i), Group).DBID = value.DBID Then
                    exists = True
                    Exit For
                End If
            Next
            If Not exists Then Throw New Exception("Group " & value.Name & " does not exist.")

            ' Assignments are matched by group name, not DBID, because Assignment.Group holds the
            ' name.
            Dim allAssignments As Collection = Assignments(ConnectionID)
            For Each assignment As Assignment In allAssignments
                If value.Name = assignment.Group Then
                    DeleteAssignment(ConnectionID, assignment)
                End If
            Next

            ' Memberships are also matched by name. DeleteGroupPlayer then looks up the group ID
            ' again from that name and checks the membership before deleting it.
            Dim gp As Collection = GroupPlayers(ConnectionID)
            For Each _gp As GroupPlayer In gp
                If value.Name = _gp.Group Then
                    DeleteGroupPlayer(ConnectionID, _gp)
                End If
            Next

            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT * FROM tblGroups WHERE ID=" & value.DBID
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)

            da = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(da)
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"

            dt = New DataTable
            da.Fill(dt)
            ' Delete only marks the row as deleted; the DELETE statement is sent to the database
            ' by the Update call that follows.
            dt.Rows(0).Delete()
            da.Update(dt)
            cmd.Connection.Close()
            cmd.Connection.Dispose()

            _notify.GroupEvent(Me, Notifications.EventAction.Deleted, CType(value, Group))
            LogEvent("Group " & value.Name & " deleted", System.Diagnostics.EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("DeleteGroup: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not cmd Is Nothing Then cmd.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not cb Is Nothing Then cb.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Sub


    ''' <summary>
    ''' Makes the stored membership of a group match the player names in value. Existing members
    ''' whose names are missing from value are deleted, and names not yet in the group are added.
    ''' For example, with members {A, B} and value {B, C}, A is deleted, C is added and B is left as
    ''' it is.
    ''' </summary>
    Public Sub SaveGroupPlayers(ByVal ConnectionID As Guid, ByVal group As IServer.Group, ByVal value As Collection) Implements IServer.SaveGroupPlayers
        Try
            ' The enumerator is taken before anything changes and is used only by the add pass
            ' below.
            Dim nameEnumerator As System.Collections.IEnumerator = value.GetEnumerator

            'remove no longer available records
            Dim col As Collection = GroupPlayers(ConnectionID, group.DBID)
            Dim exists As Boolean = False
            Dim gp As GroupPlayer

            'add new records
            Dim ngp As GroupPlayer
            ' col is a snapshot taken before any deletion. Removing rows from the database here
            ' does not change the collection being looped over.
            For Each gp In col
                ' value holds player names as items; Collection.Contains would test its keys.
                exists = False
                For Each name As Object In value
                    If gp.Player = name Then exists = True
                Next
                If Not exists Then
                    DeleteGroupPlayer(ConnectionID, gp)
                End If
            Next
            ' The add pass compares against the original snapshot. Members deleted above are not
            ' in value, so this has no effect on the result. If value holds the same new name
            ' twice, the second AddGroupPlayer call finds the row added by the first and throws.
            ' Rows written before that point stay written.
            While nameEnumerator.MoveNext
                exists = False
                For i As Integer = 1 To col.Count
                    ' The player property is read through late binding, which is resolved at run
                    ' time on each item.
                    If col(i).player = nameEnumerator.Current Then
                        exists = True
                    End If
                Next
                If Not exists Then
                    ngp = New GroupPlayer
                    ngp.Group = group.Name
                    ngp.Player = nameEnumerator.Current
                    AddGroupPlayer(ConnectionID, ngp)
                End If
            End While
        Catch ex As Exception
            LogEvent("SaveGroupPlayers: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Sub


    ''' <summary>
    ''' Returns every membership with group and player names filled in, not only their IDs. Because
    ''' the joins are INNER JOINs, a membership whose group or player row is missing is left out.
    ''' The &amp; "" concatenation turns a DBNull name into an empty string.
    ''' </summary>
    Public Function GroupPlayers(ByVal ConnectionID As Guid) As Collection Implements IServer.GroupPlayers
        Dim dt As DataTable

        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
            Dim ocol As New Collection

            dt = Database.GetDataText(_DatabaseConnstr, "tblgrouppplayers", "SELECT TblGroupPlayers.ID, TblGroups.ID AS GroupID, TblGroups.Name AS [Group], TblPlayers.ID AS PlayerID, TblPlayers.Name AS Player FROM (TblGroupPlayers INNER JOIN TblGroups ON TblGroupPlayers.GroupID = TblGroups.ID) INNER JOIN TblPlayers ON TblGroupPlayers.PlayerID = TblPlayers.ID")
            For Each dr As DataRow In dt.Rows
                Dim ngp As New GroupPlayer
                ngp.DBID = dr("ID")
                ngp.Group = dr("Group") & ""
                ngp.Player = dr("Player") & ""
                ocol.Add(ngp)
            Next
            Return ocol
        Catch ex As Exception
            LogEvent("GroupPlayers: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' This overload does the same, restricted to the group whose ID is given. That ID is
    ''' concatenated directly into the WHERE clause.
    ''' </summary>
    Public Function GroupPlayers(ByVal ConnectionID As Guid, ByVal groupid As Double) As Collection Implements IServer.GroupPlayers
        Dim dt As DataTable

        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
            Dim ocol As New Collection

            dt = Database.GetDataText(_DatabaseConnstr, "tblgrouppplayers", "SELECT TblGroupPlayers.ID, TblGroups.ID AS GroupID, TblGroups.Name AS [Group], TblPlayers.ID AS PlayerID, TblPlayers.Name AS Player FROM (TblGroupPlayers INNER JOIN TblGroups ON TblGroupPlayers.GroupID = TblGroups.ID) INNER JOIN TblPlayers ON TblGroupPlayers.PlayerID = TblPlayers.ID WHERE GroupID=" & groupid)
            For Each dr As DataRow In dt.Rows
                Dim ngp As New GroupPlayer
                ngp.DBID = dr("ID")
                ngp.Group = dr("Group") & ""
                ngp.Player = dr("Player") & ""
                ocol.Add(ngp)
            Next
            Return ocol
        Catch ex As Exception
            LogEvent("GroupPlayers: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Function


    ''' <summary>
    ''' Adds a player to a group by name. It resolves both names to IDs and rejects a duplicate
    ''' membership. It then inserts the new row and reads the row back to put its generated ID into
    ''' value.DBID before notifying listeners.
    ''' </summary>
    Public Sub AddGroupPlayer(ByVal ConnectionID As Guid, ByVal value As IServer.GroupPlayer) Implements IServer.AddGroupPlayer
        Dim dt As DataTable
        Dim dr As DataRow
        Dim cmd As OleDbCommand
        Dim da As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder

        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            Dim g_id As Double = GetGroupID(value.Group)
            Dim p_id As Double = GetPlayerID(value.Player)

            ' The duplicate test ignores case on both names, so adding "bob" to a group that
            ' already holds "Bob" throws.
            For i As Integer = 1 To GroupPlayers(ConnectionID, g_id).Count
                Dim member As GroupPlayer = CType(GroupPlayers(ConnectionID, g_id)(i), GroupPlayer)
                If member.Group.ToLower = value.Group.ToLower And member.Player.ToLower = value.Player.ToLower Then
                    'throw exception if player already belongs to group
                    Throw New Exception("Player " & value.Player & " already belongs to group.")
                End If
            Next


            cmd = New OleDbCommand
            ' TableDirect fills the whole table, which gives the command builder the schema it
            ' needs to build the INSERT. Only the newly added row is sent on Update, because every
            ' loaded row is Unchanged.
            cmd.CommandType = CommandType.TableDirect
            cmd.CommandText = "tblgroupplayers"
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(da)
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            dt = New DataTable
            da.Fill(dt)
            dr = dt.NewRow
            dr("GroupID") = g_id
            dr("PlayerID") = p_id
            dt.Rows.Add(dr)
            da.Update(dt)
            cmd.Connection.Close()
            cmd.Connection.Dispose()

            'refresh value (make sure we have a PK)
            cmd.CommandType = CommandType.Text
            ' The same command object is reused for the read-back. OleDb binds "?" parameters by
            ' position, so the two AddWithValue calls below must stay in the same order as the
            ' placeholders.
            cmd.CommandText = "SELECT TblGroupPlayers.ID, TblGroups.ID AS GroupID, TblGroups.Name AS [Group], TblPlayers.ID AS PlayerID, TblPlayers.Name AS Player FROM (TblGroupPlayers INNER JOIN TblGroups ON TblGroupPlayers.GroupID = TblGroups.ID) INNER JOIN TblPlayers ON TblGroupPlayers.PlayerID = TblPlayers.ID WHERE TblGroups.Name=? AND tblPlayers.Name=?"
            ' If() replaces a name that is Nothing with an empty string, so a parameter is always
            ' supplied.
            cmd.Parameters.AddWithValue("@Group", If(value.Group, ""))
            cmd.Parameters.AddWithValue("@Player", If(value.Player, ""))
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(cmd)
            dt = New DataTable
            da.Fill(dt)
            ' If several rows match the group and player names, the first one's ID is taken.
            value.DBID = dt.Rows(0).Item("ID")
            cmd.Connection.Close()
            cmd.Connection.Dispose()

            _notify.GroupPlayerEvent(Me, Notifications.EventAction.Added, CType(value, GroupPlayer))
            LogEvent("Player " & value.Player & " added to group " & value.Group, System.Diagnostics.EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("AddGroupPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not cmd Is Nothing Then cmd.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not cb Is Nothing Then cb.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Removes one membership. The group is looked up from value.Group and the membership from
    ''' value.DBID, so value must carry both a correct group name and a correct ID, or the call
    ''' throws "does not exist". The LogDebug calls at the start and in Finally bracket both
    ''' successful and failed runs.
    ''' </summary>
    Public Sub DeleteGroupPlayer(ByVal ConnectionID As Guid, ByVal value As IServer.GroupPlayer) Implements IServer.DeleteGroupPlayer
        Dim dt As DataTable
        Dim cmd As OleDbCommand
        Dim da As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder

        Try
            LogDebug("DeleteGroupPlayer")

            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            Dim groupId As Double = GetGroupID(value.Group)

            Dim exists As Boolean = False
            Dim col As Collection = GroupPlayers(ConnectionID, groupId)
            For i As Integer = 1 To col.Count
                If CType(col(i), GroupPlayer).DBID = value.DBID Then
                    exists = True
                    Exit For
                End If
            Next
            If Not exists Then Throw New Exception("Player " & value.Player & " does not exist in group " & value.Group & ".")

            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            ' The row is selected by the membership's primary key, so only that single row is
            ' loaded, marked deleted and removed by Update.
            cmd.CommandText = "SELECT * FROM tblGroupPlayers WHERE ID=" & value.DBID
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(da)
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"

            dt = New DataTable
            da.Fill(dt)
            dt.Rows(0).Delete()
            da.Update(dt)

            _notify.GroupPlayerEvent(Me, Notifications.EventAction.Deleted, CType(value, GroupPlayer))
            LogEvent("Player " & value.Player & " deleted from group " & value.Group, System.Diagnostics.EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("DeleteGroupPlayer: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            ' This runs in Finally, so the end marker is logged even when the delete throws.
            LogDebug("DeleteGroupPlayer ended")
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not cmd Is Nothing Then cmd.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch ex As Exception
            End Try
            Try
                If Not cb Is Nothing Then cb.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Sub

#End Region
#Region " Playlists "
    ''' <summary>
    ''' Returns all playlists ordered by name, mapping each column onto a Playlist object. Text
    ''' columns pass through &amp; "", which turns DBNull into an empty string. The other columns
    ''' are assigned directly, so a DBNull in any of them makes the whole call throw.
    ''' </summary>
    Public Function Playlists(ByVal ConnectionID As Guid) As Collection Implements IServer.Playlists
        Dim dt As DataTable
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim col As New Collection

            dt = Database.GetDataText(_DatabaseConnstr, "tblplaylists", "select * from tblplaylists order by name")
            For Each dr As DataRow In dt.Rows
                Dim newPlaylist As New Playlist
                newPlaylist.DBID = dr("ID")
                newPlaylist.Name = dr("Name") & ""
                newPlaylist.Description = dr("Description") & ""
                newPlaylist.Type = dr("Type")
                newPlaylist.Selection = dr("Selection")
                newPlaylist.FolderFiles = dr("FolderFiles")
                newPlaylist.CopyLocal = dr("CopyLocal")
                newPlaylist.Randomize = dr("Randomize")
                newPlaylist.AdvanceTime = dr("AdvanceTime")
                newPlaylist.Animation = dr("Animation")
                newPlaylist.AnimationSpeed = dr("AnimationSpeed")
                newPlaylist.PlaylistSignalBegin = dr("PlaylistSignalBegin") & ""
                newPlaylist.PlaylistSignalEnd = dr("PlaylistSignalEnd") & ""
                newPlaylist.PlaylistSendSignals = dr("playlistSendSignals")
                newPlaylist.PlaylistSignalCOMPort = dr("PlaylistSignalCOMPort") & ""
                newPlaylist.PlaylistSignalSource = dr("PlaylistSignalSource") & ""
                ' PlaylistSignalWait is the only non-text column checked for DBNull; when it is
                ' null, the property keeps the default that Playlist gives it.
                If Not IsDBNull(dr("PlaylistSignalWait")) Then newPlaylist.PlaylistSignalWait = Convert.ToDouble(dr("PlaylistSignalWait"))
                col.Add(newPlaylist)
            Next
            ' Assigning to the function name sets the return value, which is returned once Finally
            ' has run.
            Playlists = col
        Catch ex As Exception
            LogEvent("Playlists: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch ex As Exception
            End Try
        End Try
    End Function


#End Region

End Class
