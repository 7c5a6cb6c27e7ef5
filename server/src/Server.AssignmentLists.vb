' Deletes text-message assignments and reads assignment rows into Server.Assignment objects, with
' helpers that convert between group or player names and database IDs. Each public method first
' checks LoggedOn for the connection. It then reads through OleDb or Database.GetDataText, and on
' any error logs the message with LogEvent and throws a new Exception carrying only that message.
' The three Assignments overloads run the same joined query and differ only in which rows they
' keep. GetPlayerID and GetPlayerName share the player table cached in _CachedTblPlayers, which is
' reloaded when _ReloadTblPlayers is set or nothing is cached yet.
Imports System.Data.OleDb

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

    ''' <summary>
    ''' Deletes one text-message assignment row by DBID, then notifies listeners, logs the deletion
    ''' and calls LoadTickerInfo, in that order.
    ''' </summary>
    Public Sub DeleteTextMessageAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.TextMessageAssignment) Implements IServer.DeleteTextMessageAssignment
        Dim tbl As DataTable = Nothing
        Dim cmd As OleDbCommand = Nothing
        Dim da As OleDbDataAdapter = Nothing
        Dim cb As OleDbCommandBuilder = Nothing

        Try

            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")

            Dim found As Boolean = False
            ' Existence is checked against the connection's in-memory TextMessageAssignments list,
            ' not the table, so a DBID missing from that list throws before any database work
            ' starts.
            For Each existing As Server.TextMessageAssignment In TextMessageAssignments(ConnectionID)
                If existing.DBID = value.DBID Then
                    'found one in maindb, no need to load textmessage assignments from database again
                    found = True
                    Exit For
                End If
            Next
            If found = False Then Throw New Exception("TextMessageAssignment " & value.DBID & " does not exist.")

            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            ' Selecting by ID leaves at most this one row in the table, and the command builder
            ' derives its DELETE command from this SELECT.
            cmd.CommandText = "SELECT * FROM tblTextMessageAssignments WHERE ID=" & value.DBID
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(da)
            ' Brackets wrap table and column names in the generated commands, so names that are
            ' reserved words or contain spaces still work.
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            tbl = New DataTable
            da.Fill(tbl)

            ' Rows(0) needs Fill to have returned a row; if the row is gone from the table despite
            ' the list check, this throws and is handled by the Catch below.
            tbl.Rows(0).Delete()

            ' Marking the row deleted only changes the DataTable; Update sends it to the database
            ' through the builder's DELETE command.
            da.Update(tbl)

            cmd.Connection.Close()
            cmd.Connection.Dispose()

            ' The notification and the log entry come only after Update succeeds; LoadTickerInfo
            ' runs last, so an error there is reported as a delete error even though the row is
            ' already gone.
            _notify.TextMessageAssignmentEvent(Me, Notifications.EventAction.Deleted, value)
            LogEvent("TextMessageAssignment " & value.DBID & " deleted", EventLogEntryType.Information, False, Me)

            LoadTickerInfo()
        Catch ex As Exception
            LogEvent("DeleteTextMessageAssignment: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' A fresh Exception is thrown with only the message, so callers never see the original
            ' exception type or stack trace.
            Throw New Exception(ex.Message)
        Finally
            ' Each Dispose has its own Try, so a variable still Nothing because the failure came
            ' before it was created, or a failing Dispose, does not stop the rest.
            Try : tbl.Dispose() : Catch : End Try
            Try : cmd.Dispose() : Catch : End Try
            Try : da.Dispose() : Catch : End Try
            Try : cb.Dispose() : Catch : End Try
        End Try

    End Sub
    ''' <summary>
    ''' Returns every assignment row as a Server.Assignment in a Visual Basic Collection,
    ''' unfiltered.
    ''' </summary>
    Public Function Assignments(ByVal ConnectionID As System.Guid) As Collection Implements IServer.Assignments
        Dim tbl As DataTable = Nothing
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")

            Dim col As New Collection
            ' LEFT JOINs keep assignments whose group, player, playlist or ticker ID has no match;
            ' those name columns then come back as DBNull, and table-qualified names tell the
            ' several Name columns apart.
            tbl = Database.GetDataText(_DatabaseConnstr, "tblassignments", "SELECT TblAssignments.*, TblGroups.Name, TblPlayers.Name, TblPlaylists.Name, TblTickers.Name FROM (((TblAssignments LEFT JOIN TblGroups ON TblAssignments.GroupID = TblGroups.ID) LEFT JOIN TblPlayers ON TblAssignments.PlayerID = TblPlayers.ID) LEFT JOIN TblPlaylists ON TblAssignments.PlaylistID = TblPlaylists.ID) LEFT JOIN TblTickers ON TblAssignments.TickerID = TblTickers.ID;")
            For Each tblRow As DataRow In tbl.Rows
                Dim n As New Server.Assignment

                n.DBID = tblRow("ID")
                ' Appending "" turns a DBNull name into an empty string, so an assignment without
                ' a group gets Group = "" rather than an error.
                n.Group = tblRow("TblGroups.Name") & ""
                n.Player = tblRow("TblPlayers.Name") & ""
                n.Type = tblRow("Type")
                n.Playlist = tblRow("TblPlaylists.Name") & ""
                n.Ticker = tblRow("TblTickers.Name") & ""
                n.Priority = tblRow("Priority")
                ' Non-name columns are assigned without the "" step, so a DBNull in DateFrom,
                ' Priority or the weekday flags makes the conversion throw and fails the whole
                ' call.
                n.DateFrom = tblRow("DateFrom")
                n.DateTo = tblRow("DateTo")
                ' Only the time of day is kept: a stored value whose time part is 14:30:05 becomes
                ' TimeSpan 14:30:05 whatever its date part, and fractions of a second are dropped.
                Dim d As Date = tblRow("TimeFrom")
                n.TimeFrom = New TimeSpan(d.Hour, d.Minute, d.Second)
                d = tblRow("TimeTo")
                n.TimeTo = New TimeSpan(d.Hour, d.Minute, d.Second)
                n.Mondays = tblRow("Mondays")
                n.Tuesdays = tblRow("Tuesdays")
                n.Wednesdays = tblRow("Wednesdays")
                n.Thursdays = tblRow("Thursdays")
                n.Fridays = tblRow("Fridays")
                n.Saturdays = tblRow("Saturdays")
                n.Sundays = tblRow("Sundays")

                n.TVMode = tblRow("TVMode")
                n.TVLeft = tblRow("TVLeft")
                n.TVTop = tblRow("TVTop")
                n.TVWidth = tblRow("TVWidth")
                n.TVHeight = tblRow("TVHeight")
                n.TVChannel = tblRow("TVChannel")

                n.MMSMode = tblRow("MMSMode")
                n.MMSLeft = tblRow("MMSLeft")
                n.MMSTop = tblRow("MMSTop")
                n.MMSWidth = tblRow("MMSWidth")
                n.MMSHeight = tblRow("MMSHeight")
                ' MMSChannel is the only non-name column given the "" step, so it tolerates DBNull
                ' while TVChannel does not.
                n.MMSChannel = tblRow("MMSChannel") & ""

                col.Add(n)
            Next
            Return col
        Catch ex As Exception
            LogEvent("Assignments: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try : tbl.Dispose() : Catch : End Try
        End Try
    End Function
    ''' <summary>
    ''' Returns only assignments whose GroupID equals GroupId; filtering happens in code after the
    ''' same unfiltered query.
    ''' </summary>
    Public Function Assignments(ByVal ConnectionID As System.Guid, ByVal GroupId As Double) As Collection Implements IServer.Assignments
        Dim tbl As DataTable = Nothing
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")

            Dim col As New Collection
            tbl = Database.GetDataText(_DatabaseConnstr, "tblassignments", "SELECT TblAssignments.*, TblGroups.Name, TblPlayers.Name, TblPlaylists.Name, TblTickers.Name FROM (((TblAssignments LEFT JOIN TblGroups ON TblAssignments.GroupID = TblGroups.ID) LEFT JOIN TblPlayers ON TblAssignments.PlayerID = TblPlayers.ID) LEFT JOIN TblPlaylists ON TblAssignments.PlaylistID = TblPlaylists.ID) LEFT JOIN TblTickers ON TblAssignments.TickerID = TblTickers.ID;")
            For Each tblRow As DataRow In tbl.Rows
                Dim add As Boolean = False

                ' The DBNull check must come first under AndAlso, because comparing DBNull with a
                ' Double would throw; rows with no group are skipped.
                If IsDBNull(tblRow("Groupid")) = False AndAlso tblRow("Groupid") = GroupId Then add = True

                If add Then
                    Dim n As New Server.Assignment
                    n.DBID = tblRow("ID")
                    n.Group = tblRow("TblGroups.Name") & ""
                    n.Player = tblRow("TblPlayers.Name") & ""
                    n.Type = tblRow("Type")
                    n.Playlist = tblRow("TblPlaylists.Name") & ""
                    n.Ticker = tblRow("TblTickers.Name") & ""
                    n.Priority = tblRow("Priority")
                    n.DateFrom = tblRow("DateFrom")
                    n.DateTo = tblRow("DateTo")
                    Dim d As Date = tblRow("TimeFrom")
                    n.TimeFrom = New TimeSpan(d.Hour, d.Minute, d.Second)
                    d = tblRow("TimeTo")
                    n.TimeTo = New TimeSpan(d.Hour, d.Minute, d.Second)
                    n.Mondays = tblRow("Mondays")
                    n.Tuesdays = tblRow("Tuesdays")
                    n.Wednesdays = tblRow("Wednesdays")
                    n.Thursdays = tblRow("Thursdays")
                    n.Fridays = tblRow("Fridays")
                    n.Saturdays = tblRow("Saturdays")
                    n.Sundays = tblRow("Sundays")

                    n.TVMode = tblRow("TVMode")
                    n.TVLeft = tblRow("TVLeft")
                    n.TVTop = tblRow("TVTop")
                    n.TVWidth = tblRow("TVWidth")
                    n.TVHeight = tblRow("TVHeight")
                    n.TVChannel = tblRow("TVChannel")

                    n.MMSMode = tblRow("MMSMode")
                    n.MMSLeft = tblRow("MMSLeft")
                    n.MMSTop = tblRow("MMSTop")
                    n.MMSWidth = tblRow("MMSWidth")
                    n.MMSHeight = tblRow("MMSHeight")
                    n.MMSChannel = tblRow("MMSChannel") & ""

                    col.Add(n)
                End If
            Next
            Return col
        Catch ex As Exception
            LogEvent("GroupAssignments: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try : tbl.Dispose() : Catch : End Try
        End Try
    End Function
    ''' <summary>
    ''' Returns assignments made directly to the player, plus, when IncludeGroupAssignments is True,
    ''' those made to any group containing that player.
    ''' </summary>
    Public Function Assignments(ByVal ConnectionID As System.Guid, ByVal playerid As Double, ByVal IncludeGroupAssignments As Boolean) As Collection Implements IServer.Assignments
        Dim tbl As DataTable = Nothing
        Try
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")

            Dim col As New Collection

            Dim listGroupIds As New ArrayList
            ' The Double ID is implicitly turned into a string for GetPlayerName, for example 5
            ' becomes "5"; an unknown ID throws there, so the call fails before any assignment is
            ' read.
            Dim playername As String = GetPlayerName(playerid)

            If IncludeGroupAssignments Then
                'find all our groups and add them to the list
                For Each gr As Server.Group In Groups(ConnectionID)
                    For Each gp As Server.GroupPlayer In GroupPlayers(ConnectionID)
                        If gr.Name.ToLower = gp.Group.ToLower AndAlso _
                            gp.Player.ToLower = playername.ToLower Then
                            'add the group our player is in to the list
                            If listGroupIds.Contains(CStr(gr.DBID)) = False Then
                                listGroupIds.Add(CStr(gr.DBID))
                            End If

                        End If
                    Next
                Next
            End If

            Dim add As Boolean
            tbl = Database.GetDataText(_DatabaseConnstr, "tblassignments", "SELECT TblAssignments.*, TblGroups.Name, TblPlayers.Name, TblPlaylists.Name, TblTickers.Name FROM (((TblAssignments LEFT JOIN TblGroups ON TblAssignments.GroupID = TblGroups.ID) LEFT JOIN TblPlayers ON TblAssignments.PlayerID = TblPlayers.ID) LEFT JOIN TblPlaylists ON TblAssignments.PlaylistID = TblPlaylists.ID) LEFT JOIN TblTickers ON TblAssignments.TickerID = TblTickers.ID;")
            For Each tblRow As DataRow In tbl.Rows

                add = False
                ' The row's GroupID goes through CStr so it can be compared with the stored
                ' strings; Contains uses string equality, so "3" matches "3" but the text forms
                ' must agree exactly.
                If IncludeGroupAssignments AndAlso IsDBNull(tblRow("Groupid")) = False AndAlso listGroupIds.Contains(CStr(tblRow("Groupid"))) = True Then add = True
                ' Either condition sets add, so a row matching both the player and one of its
                ' groups is still added once; the direct player match applies even when group
                ' assignments are excluded.
                If IsDBNull(tblRow("Playerid")) = False AndAlso tblRow("playerid") = playerid Then add = True

                If add Then
                    Dim assignment As New Server.Assignment
                    assignment.DBID = tblRow("ID")
                    assignment.Group = tblRow("TblGroups.Name") & ""
                    assignment.Player = tblRow("TblPlayers.Name") & ""
                    assignment.Type = tblRow("Type")
                    assignment.Playlist = tblRow("TblPlaylists.Name") & ""
                    assignment.Ticker = tblRow("TblTickers.Name") & ""
                    assignment.Priority = tblRow("Priority")
                    assignment.DateFrom = tblRow("DateFrom")
                    assignment.DateTo = tblRow("DateTo")
                    Dim d As Date = tblRow("TimeFrom")
                    assignment.TimeFrom = New TimeSpan(d.Hour, d.Minute, d.Second)
                    d = tblRow("TimeTo")
                    assignment.TimeTo = New TimeSpan(d.Hour, d.Minute, d.Second)
                    assignment.Mondays = tblRow("Mondays")
                    assignment.Tuesdays = tblRow("Tuesdays")
                    assignment.Wednesdays = tblRow("Wednesdays")
                    assignment.Thursdays = tblRow("Thursdays")
                    assignment.Fridays = tblRow("Fridays")
                    assignment.Saturdays = tblRow("Saturdays")
                    assignment.Sundays = tblRow("Sundays")

                    assignment.TVMode = tblRow("TVMode")
                    assignment.TVLeft = tblRow("TVLeft")
                    assignment.TVTop = tblRow("TVTop")
                    assignment.TVWidth = tblRow("TVWidth")
                    assignment.TVHeight = tblRow("TVHeight")
                    assignment.TVChannel = tblRow("TVChannel")

                    assignment.MMSMode = tblRow("MMSMode")
                    assignment.MMSLeft = tblRow("MMSLeft")
                    assignment.MMSTop = tblRow("MMSTop")
                    assignment.MMSWidth = tblRow("MMSWidth")
                    assignment.MMSHeight = tblRow("MMSHeight")
                    assignment.MMSChannel = tblRow("MMSChannel") & ""

                    col.Add(assignment)
                End If
            Next
            Return col
        Catch ex As Exception
            LogEvent("Assignments: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try : tbl.Dispose() : Catch : End Try
        End Try
    End Function
    ''' <summary>
    ''' Returns -1 for a Nothing or empty name without querying; otherwise returns the first column
    ''' of the matching TblGroups row as a Double and throws if no group has that name.
    ''' </summary>
    Private Function GetGroupID(ByVal Name As String) As Double
        Dim tbl As DataTable = Nothing
        Dim cmd As OleDbCommand = Nothing
        Dim da As OleDbDataAdapter = Nothing

        Try
            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text

            If Name Is Nothing OrElse Name.Length = 0 Then
                Return -1
            Else
                cmd.CommandText = "SELECT ID FROM TblGroups WHERE Name=?"
                ' OleDb binds ? placeholders by position, so the parameter name is not matched
                ' against the SQL; only the order of added parameters counts.
                cmd.Parameters.AddWithValue("@Name", Name)
                cmd.Connection = New OleDbConnection(_DatabaseConnstr)
                da = New OleDbDataAdapter(cmd)
                tbl = New DataTable
                da.Fill(tbl)
                If tbl.Rows.Count = 0 Then Throw New Exception("Group " & Name & " does not exist.")
                Return tbl.Rows(0).Item(0)
            End If

        Catch ex As Exception
            LogEvent("GetGroupID: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try : tbl.Dispose() : Catch : End Try
            Try : cmd.Dispose() : Catch : End Try
            Try : da.Dispose() : Catch : End Try
        End Try
    End Function
    ''' <summary>
    ''' Resolves a player name to its ID from the cached player table, returning -1 for a Nothing or
    ''' empty name; unlike the other lookups it rethrows without calling LogEvent.
    ''' </summary>
    Private Function GetPlayerID(ByVal Name As String) As Double
        Dim tbl As DataTable = Nothing
        Dim cmd As OleDbCommand = Nothing
        Dim da As OleDbDataAdapter = Nothing

        Try
            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text

            If Name Is Nothing OrElse Name.Length = 0 Then
                Return -1
            Else
                ' After a reload the flag is cleared, so later calls reuse the same table until
                ' something sets _ReloadTblPlayers again.
                If _ReloadTblPlayers Or _CachedTblPlayers Is Nothing Then
                    _CachedTblPlayers = Database.GetDataText(_DatabaseConnstr, "tblplayers", "select * from tblplayers order by name")
                    _ReloadTblPlayers = False
                End If
                If _CachedTblPlayers.Select("Name='" & QuoteSafe(Name) & "'").Length = 0 Then Throw New Exception("Player " & Name & " does not exist.")
                ' Item(0) is the first column of "select *" on tblplayers, so the result depends
                ' on that column order; with several rows of the same name the first in name order
                ' is used.
                Return _CachedTblPlayers.Select("Name='" & QuoteSafe(Name) & "'")(0).Item(0)
            End If

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            Try : tbl.Dispose() : Catch : End Try
            Try : cmd.Dispose() : Catch : End Try
            Try : da.Dispose() : Catch : End Try
        End Try
    End Function
    ''' <summary>
    ''' Resolves a player ID to its name from the same cached table; Nothing, or a string whose
    ''' numeric value is zero such as "0", returns "" without loading the cache.
    ''' </summary>
    Private Function GetPlayerName(ByVal ID As String) As String
        Dim tbl As DataTable = Nothing
        Dim cmd As OleDbCommand = Nothing
        Dim da As OleDbDataAdapter = Nothing

        Try
            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            If ID Is Nothing OrElse ID = 0 Then
                Return ""
            Else
                If _ReloadTblPlayers Or _CachedTblPlayers Is Nothing Then
                    _CachedTblPlayers = Database.GetDataText(_DatabaseConnstr, "tblplayers", "select * from tblplayers order by name")
                    _ReloadTblPlayers = False
                End If
                ' The ID is placed unquoted into the filter, so "5" gives ID=5; no match throws
                ' "Player 5 does not exist.", which the Catch below logs and throws again.
                If _CachedTblPlayers.Select("ID=" & ID).Length = 0 Then Throw New Exception("Player " & ID & " does not exist.")
                Return _CachedTblPlayers.Select("ID=" & ID)(0)("Name")
            End If

        Catch ex As Exception
            LogEvent("GetPlayerName: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try : tbl.Dispose() : Catch : End Try
            Try : cmd.Dispose() : Catch : End Try
            Try : da.Dispose() : Catch : End Try
        End Try
    End Function
End Class
