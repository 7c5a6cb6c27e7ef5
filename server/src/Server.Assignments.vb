' Stores, changes and removes schedule assignments in an OLE DB database for logged-on
' connections, and reconciles a whole group's or player's list in one call. Each public method
' checks the connection with LoggedOn and turns group, player, ticker and playlist names into IDs
' through the lookup helpers. It then edits tblassignments through a data adapter and an
' OleDbCommandBuilder, raises an assignment event on _notify and writes a log entry. Edit and
' delete first require the DBID to be among the assignments that Assignments returns for the
' connection. SaveAssignments drives the other three public methods: it deletes stored rows
' missing from the incoming list, edits or adds by position, and deletes leftovers.
Imports System.Data.OleDb
Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer
#Region " IServer "
#Region " Server "
    ''' <summary>
    ''' Resolves a ticker name to its TblTickers ID. A Nothing or empty name means no ticker and
    ''' returns -1 without touching the database; a name with no row throws. The ID comes back as a
    ''' Double, so callers compare it against -1.
    ''' </summary>
    Private Function GetTickerID(ByVal Name As String) As Double
        Dim dt As DataTable, cmd As OleDbCommand, da As OleDbDataAdapter
        Try
            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            ' The -1 return sits inside Try, so Finally still disposes cmd, while dt and da are
            ' still Nothing and are skipped.
            If Name Is Nothing OrElse Name.Length = 0 Then Return -1
            ' QuoteSafe is applied to the name before it is placed between single quotes in the
            ' SQL text.
            cmd.CommandText = "SELECT ID FROM TblTickers WHERE Name='" & modFunctions.QuoteSafe(Name) & "'"
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(cmd)
            dt = New DataTable
            ' Fill opens the closed connection for the query and closes it again afterwards.
            da.Fill(dt)
            If dt.Rows.Count = 0 Then
                Throw New Exception("Ticker " & Name & " does not exist.")
            End If
            ' When several rows share the name, the first returned row's ID is used.
            Return dt.Rows(0).Item(0)
        Catch ex As Exception
            LogEvent("GetTickerID: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' The new exception keeps only the message, so callers see the text but not the
            ' original exception type or stack.
            Throw New Exception(ex.Message)
        Finally
            ' Each disposal has its own swallowed Try, so one failing Dispose cannot skip the
            ' others or replace the exception already being thrown.
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch
            End Try
            Try
                If Not cmd Is Nothing Then cmd.Dispose()
            Catch
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch
            End Try
        End Try
    End Function
    ''' <summary>
    ''' Resolves a playlist name to its TblPlaylists ID. Unlike GetTickerID it has no empty-name
    ''' shortcut and never returns -1: any name without a matching row throws. Callers use it only
    ''' for the two playlist types.
    ''' </summary>
    Private Function GetPlaylistID(ByVal Name As String) As Double
        Dim dt As DataTable, cmd As OleDbCommand, da As OleDbDataAdapter
        Try
            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT ID FROM TblPlaylists WHERE Name='" & modFunctions.QuoteSafe(Name) & "'"
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(cmd)
            dt = New DataTable
            da.Fill(dt)
            If dt.Rows.Count = 0 Then
                Throw New Exception("Playlist " & Name & " does not exist.")
            End If
            Return dt.Rows(0).Item(0)
        Catch ex As Exception
            LogEvent("GetPlaylistID: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch
            End Try
            Try
                If Not cmd Is Nothing Then cmd.Dispose()
            Catch
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch
            End Try
        End Try
    End Function
    ''' <summary>
    ''' Inserts a new assignment row, then reads the ID of that row back into value.DBID before
    ''' notifying listeners. The insert goes through a DataTable and a command builder, which return
    ''' no generated key. A second query therefore finds the newest row whose stored columns equal
    ''' the values just written.
    ''' </summary>
    Public Sub AddAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.Assignment) Implements IServer.AddAssignment
        Dim dt As DataTable, row As DataRow, cmd As OleDbCommand, da As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder
        Dim GroupID, PlayerID, TickerID, PlaylistID As Double
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
            ' Results of -1 from GetGroupID and GetPlayerID are treated as no group or player and
            ' become NULL columns below.
            GroupID = GetGroupID(value.Group)
            PlayerID = GetPlayerID(value.Player)
            ' The ticker name is resolved for every type, so a non-empty ticker name that does not
            ' exist makes the add fail even when the type is a playlist.
            TickerID = GetTickerID(value.Ticker)
            ' For other types PlaylistID stays at its default 0, which the lookup query later
            ' reads as no playlist.
            If value.Type = AssignmentType.VideoPlaylist Then PlaylistID = GetPlaylistID(value.Playlist)
            If value.Type = AssignmentType.AudioPlaylist Then PlaylistID = GetPlaylistID(value.Playlist)

            cmd = New OleDbCommand
            ' TableDirect with the table name makes Fill load every row of tblassignments. The
            ' loaded schema lets NewRow and the command builder produce a matching INSERT.
            cmd.CommandType = CommandType.TableDirect
            cmd.CommandText = "tblassignments"
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(da)
            ' Brackets make the generated SQL wrap each table and column name, so names that are
            ' reserved words still parse.
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            dt = New DataTable
            da.Fill(dt)
            row = dt.NewRow
            If GroupID = -1 Then
                row("GroupID") = DBNull.Value
            Else
                row("GroupID") = GroupID
            End If
            If PlayerID = -1 Then
                row("PlayerID") = DBNull.Value
            Else
                row("PlayerID") = PlayerID
            End If
            row("Type") = value.Type
            ' The playlist and ticker columns are set only for their own types and are left NULL
            ' otherwise.
            If value.Type = AssignmentType.VideoPlaylist Then row("PlaylistID") = PlaylistID
            If value.Type = AssignmentType.AudioPlaylist Then row("PlaylistID") = PlaylistID
            If value.Type = AssignmentType.Ticker Then row("TickerID") = TickerID
            row("Priority") = value.Priority
            row("DateFrom") = value.DateFrom
            row("DateTo") = value.DateTo
            ' Only the hours, minutes and seconds of TimeFrom are added to a default DateTime
            ' (midnight of year 1). For example, 08:30:15 becomes that time on that day, and any
            ' days or fractions of a second are not carried over.
            Dim t As DateTime = Nothing
            t = t.AddHours(value.TimeFrom.Hours)
            t = t.AddMinutes(value.TimeFrom.Minutes)
            t = t.AddSeconds(value.TimeFrom.Seconds)
            row("TimeFrom") = t
            ' Resetting t to Nothing returns it to the default DateTime, so TimeTo does not build
            ' on TimeFrom.
            t = Nothing
            t = t.AddHours(value.TimeTo.Hours)
            t = t.AddMinutes(value.TimeTo.Minutes)
            t = t.AddSeconds(value.TimeTo.Seconds)
            row("TimeTo") = t
            row("Mondays") = value.Mondays
            row("Tuesdays") = value.Tuesdays
            row("Wednesdays") = value.Wednesdays
            row("Thursdays") = value.Thursdays
            row("Fridays") = value.Fridays
            row("Saturdays") = value.Saturdays
            row("Sundays") = value.Sundays
            row("TVMode") = value.TVMode
            row("TVLeft") = value.TVLeft
            row("TVTop") = value.TVTop
            row("TVWidth") = value.TVWidth
            row("TVHeight") = value.TVHeight
            row("TVChannel") = value.TVChannel
            row("MMSMode") = value.MMSMode
            row("MMSLeft") = value.MMSLeft
            row("MMSTop") = value.MMSTop
            row("MMSWidth") = value.MMSWidth
            row("MMSHeight") = value.MMSHeight
            ' A Nothing channel is stored as an empty string.
            row("MMSChannel") = If(value.MMSChannel, "")
            dt.Rows.Add(row)
            ' Update runs the builder's INSERT for the single added row.
            da.Update(dt)
            cmd.Connection.Close()
            cmd.Connection.Dispose()

            ' The same command object is reused as a text query to find the new row's ID.
            cmd.CommandType = CommandType.Text
            Dim condition As String = ""
            If GroupID = -1 Then
                condition &= " GroupID IS NULL"
            Else
                condition &= " GroupID=" & GroupID
            End If
            If PlayerID = -1 Then
                condition &= " AND PlayerID IS NULL"
            Else
                condition &= " AND PlayerID=" & PlayerID
            End If
            ' The row keeps its ticker only for Type 4, so any other type is matched as NULL.
            If TickerID = -1 Or value.Type <> AssignmentType.Ticker Then
                condition &= " AND TickerID IS NULL"
            Else
                condition &= " AND TickerID=" & TickerID
            End If
            ' PlaylistID is 0 only for non-playlist types, which matches the NULL left by the
            ' insert.
            If PlaylistID = 0 Then
                condition &= " AND PlaylistID IS NULL"
            Else
                condition &= " AND PlaylistID=" & PlaylistID
            End If
            ' Type and Priority are numeric and are placed in the SQL unquoted.
            condition &= " AND Type=" & value.Type
            condition &= " AND Priority=" & value.Priority
            Dim dateText As String
            ' Dates become Jet #...# literals in month/day/year order. They are built from
            ' separate parts so the server's regional format cannot change that order.
            dateText = Format(value.DateFrom, "MM") & "/" & Format(value.DateFrom, "dd") & "/" & Format(value.DateFrom, "yyyy")
            condition &= " AND DateFrom=#" & dateText & "#"
            dateText = Format(value.DateTo, "MM") & "/" & Format(value.DateTo, "dd") & "/" & Format(value.DateTo, "yyyy")
            condition &= " AND DateTo=#" & dateText & "#"
            ' The time columns are compared with the text form of TimeFrom and TimeTo.
            condition &= " AND TimeFrom=#" & value.TimeFrom.ToString & "#"
            condition &= " AND TimeTo=#" & value.TimeTo.ToString & "#"
            ' Yes/No columns are compared with -1 for True and 0 for False.
            If value.Mondays Then
                condition &= " AND Mondays=-1"
            Else
                condition &= " AND Mondays=0"
            End If
            If value.Tuesdays Then
                condition &= " AND Tuesdays=-1"
            Else
                condition &= " AND Tuesdays=0"
            End If
            If value.Wednesdays Then
                condition &= " AND Wednesdays=-1"
            Else
                condition &= " AND Wednesdays=0"
            End If
            If value.Thursdays Then
                condition &= " AND Thursdays=-1"
            Else
                condition &= " AND Thursdays=0"
            End If
            If value.Fridays Then
                condition &= " AND Fridays=-1"
            Else
                condition &= " AND Fridays=0"
            End If
            If value.Saturdays Then
                condition &= " AND Saturdays=-1"
            Else
                condition &= " AND Saturdays=0"
            End If
            If value.Sundays Then
                condition &= " AND Sundays=-1"
            Else
                condition &= " AND Sundays=0"
            End If
            condition &= " AND TVMode=" & value.TVMode
            condition &= " AND TVLeft=" & value.TVLeft
            condition &= " AND TVTop=" & value.TVTop
            condition &= " AND TVWidth=" & value.TVWidth
            condition &= " AND TVHeight=" & value.TVHeight
            condition &= " AND TVChannel=" & value.TVChannel
            condition &= " AND MMSMode=" & value.MMSMode
            condition &= " AND MMSLeft=" & value.MMSLeft
            condition &= " AND MMSTop=" & value.MMSTop
            condition &= " AND MMSWidth=" & value.MMSWidth
            condition &= " AND MMSHeight=" & value.MMSHeight
            ' Single quotes in the channel are doubled so the value stays inside the SQL string
            ' literal.
            condition &= " AND MMSChannel='" & Replace(value.MMSChannel, "'", "''") & "'"
            ' When older rows hold identical values, descending ID order puts the newest row, the
            ' one just inserted, first.
            condition &= " ORDER BY id DESC"
            cmd.CommandText = "SELECT * FROM tblassignments WHERE " & condition
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(cmd)
            dt = New DataTable
            da.Fill(dt)
            ' If no row matches, DBID is left as the caller sent it.
            If dt.Rows.Count > 0 Then
                value.DBID = dt.Rows(0).Item("ID")
            End If
            cmd.Connection.Close()
            cmd.Connection.Dispose()

            ' Listeners are told of the add after DBID has been filled, so the event carries the
            ' new ID whenever the lookup succeeded.
            _notify.AssignmentEvent(Me, Notifications.EventAction.Added, value)
            ' An assignment with neither a group nor a player writes no information entry.
            If GroupID <> -1 Then
                LogEvent("Assigment " & value.Playlist & " added to group " & value.Group, EventLogEntryType.Information, False, Me)
            ElseIf PlayerID <> -1 Then
                LogEvent("Assigment " & value.Playlist & " added to player " & value.Player, EventLogEntryType.Information, False, Me)
            End If
        Catch ex As Exception
            LogEvent("AddAssignment: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch
            End Try
            Try
                If Not cmd Is Nothing Then cmd.Dispose()
            Catch
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch
            End Try
            Try
                If Not cb Is Nothing Then cb.Dispose()
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Rewrites every column of the existing assignment row identified by value.DBID. The ID must
    ''' appear in the connection's Assignments collection. The single row is then loaded,
    ''' overwritten and saved through the builder's UPDATE, and listeners receive a Changed event.
    ''' </summary>
    Public Sub EditAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.Assignment) Implements IServer.EditAssignment
        Dim dt As DataTable, row As DataRow, cmd As OleDbCommand, da As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder
        Dim GroupID, PlayerID, TickerID, PlaylistID As Double
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
            GroupID = GetGroupID(value.Group)
            PlayerID = GetPlayerID(value.Player)
            TickerID = GetTickerID(value.Ticker)
            If value.Type = AssignmentType.VideoPlaylist Then PlaylistID = GetPlaylistID(value.Playlist)
            If value.Type = AssignmentType.AudioPlaylist Then PlaylistID = GetPlaylistID(value.Playlist)

            Dim found As Boolean = False
            ' A linear search over the connection's assignments stops at the first DBID match.
            For Each a As Assignment In Assignments(ConnectionID)
                If a.DBID = value.DBID Then
                    found = True
                    Exit For
                End If
            Next
            ' An unknown DBID stops the edit before any database work.
            If Not found Then Throw New Exception("Assignment " & value.DBID & " does not exist.")
            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT * FROM tblassignments WHERE ID=" & value.DBID
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(da)
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            dt = New DataTable
            da.Fill(dt)
            ' If the row was removed after the check, Rows(0) throws, and the edit is logged and
            ' rethrown like any other failure.
            row = dt.Rows(0)
            If GroupID = -1 Then
                row("GroupID") = DBNull.Value
            Else
                row("GroupID") = GroupID
            End If
            If PlayerID = -1 Then
                row("PlayerID") = DBNull.Value
            Else
                row("PlayerID") = PlayerID
            End If
            ' As AddAssignment stores them: only types 1 and 2 carry a playlist and only type 4
            ' a ticker (-1, an empty name, is none); the others are NULL.
            If value.Type = AssignmentType.VideoPlaylist Or value.Type = AssignmentType.AudioPlaylist Then row("PlaylistID") = PlaylistID Else row("PlaylistID") = DBNull.Value
            If value.Type = AssignmentType.Ticker And TickerID <> -1 Then row("TickerID") = TickerID Else row("TickerID") = DBNull.Value
            row("Type") = value.Type
            row("Priority") = value.Priority
            row("DateFrom") = value.DateFrom
            row("DateTo") = value.DateTo
            Dim t As DateTime = Nothing
            t = t.AddHours(value.TimeFrom.Hours)
            t = t.AddMinutes(value.TimeFrom.Minutes)
            t = t.AddSeconds(value.TimeFrom.Seconds)
            row("TimeFrom") = t
            t = Nothing
            t = t.AddHours(value.TimeTo.Hours)
            t = t.AddMinutes(value.TimeTo.Minutes)
            t = t.AddSeconds(value.TimeTo.Seconds)
            row("TimeTo") = t
            row("Mondays") = value.Mondays
            row("Tuesdays") = value.Tuesdays
            row("Wednesdays") = value.Wednesdays
            row("Thursdays") = value.Thursdays
            row("Fridays") = value.Fridays
            row("Saturdays") = value.Saturdays
            row("Sundays") = value.Sundays
            row("TVMode") = value.TVMode
            row("TVLeft") = value.TVLeft
            row("TVTop") = value.TVTop
            row("TVWidth") = value.TVWidth
            ' DataRow column lookup falls back to a case-insensitive match, so Tvheight and
            ' MMSheight reach the TVHeight and MMSHeight columns.
            row("Tvheight") = value.TVHeight
            row("TVChannel") = value.TVChannel
            row("MMSMode") = value.MMSMode
            row("MMSLeft") = value.MMSLeft
            row("MMSTop") = value.MMSTop
            row("MMSWidth") = value.MMSWidth
            row("MMSheight") = value.MMSHeight
            row("MMSChannel") = If(value.MMSChannel, "")
            ' Only the modified row is sent; the builder's UPDATE locates it by the key taken from
            ' the loaded schema.
            da.Update(dt)
            cmd.Connection.Close()
            cmd.Connection.Dispose()

            _notify.AssignmentEvent(Me, Notifications.EventAction.Changed, value)
            ' The event and log entry follow the update, so a failed save raises neither.
            LogEvent("Assignment " & value.DBID & " changed", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("EditAssignment: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch
            End Try
            Try
                If Not cmd Is Nothing Then cmd.Dispose()
            Catch
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch
            End Try
            Try
                If Not cb Is Nothing Then cb.Dispose()
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Removes the row for value.DBID after confirming the ID is among the connection's
    ''' assignments, then raises a Deleted event. Only DBID is read from value here; its other
    ''' fields are passed to listeners as sent.
    ''' </summary>
    Public Sub DeleteAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.Assignment) Implements IServer.DeleteAssignment
        Dim dt As DataTable, cmd As OleDbCommand, da As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")
            Dim found As Boolean = False
            For Each a As Assignment In Assignments(ConnectionID)
                If a.DBID = value.DBID Then
                    found = True
                    Exit For
                End If
            Next
            If Not found Then Throw New Exception("Assignment " & value.DBID & " does not exist.")
            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            ' Selecting by ID loads at most the one row, which is all that Update needs to delete.
            cmd.CommandText = "SELECT * FROM tblAssignments WHERE ID=" & value.DBID
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(da)
            cb.QuotePrefix = "["
            cb.QuoteSuffix = "]"
            dt = New DataTable
            da.Fill(dt)
            ' Delete only marks the row; Update then issues the builder's DELETE for it.
            dt.Rows(0).Delete()
            da.Update(dt)
            cmd.Connection.Close()
            cmd.Connection.Dispose()

            _notify.AssignmentEvent(Me, Notifications.EventAction.Deleted, value)
            LogEvent("Assignment " & value.DBID & " deleted", EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("DeleteAssignment: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not dt Is Nothing Then dt.Dispose()
            Catch
            End Try
            Try
                If Not cmd Is Nothing Then cmd.Dispose()
            Catch
            End Try
            Try
                If Not da Is Nothing Then da.Dispose()
            Catch
            End Try
            Try
                If Not cb Is Nothing Then cb.Dispose()
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Makes the stored assignments of one group, or of one player when groupid is 0, match the
    ''' incoming Collection. Lists are paired by DBID to find deletions, then by position for edits
    ''' and adds. Each DeleteAssignment, EditAssignment and AddAssignment call writes to the
    ''' database on its own, so a failure part-way leaves the earlier steps in place.
    ''' </summary>
    Public Sub SaveAssignments(ByVal ConnectionID As Guid, ByVal groupid As Double, ByVal playerid As Double, ByVal value As Collection) Implements IServer.SaveAssignments
        Try
            Dim storedList As Collection
            ' A Double used as a condition is True when non-zero, so any group ID other than 0
            ' selects the group's list.
            If groupid Then
                storedList = Assignments(ConnectionID, groupid)
            Else
                storedList = Assignments(ConnectionID, playerid, False)
            End If
            ' Loop backwards through the existing assignments for deleted ones
            Dim stored, incoming As Assignment
            ' Walking from the end keeps removals from shifting indexes still to be visited in the
            ' 1-based Collection. Example: stored DBIDs 10, 11, 12 and incoming 10, 12 give i=3
            ' kept, i=2 deleted and removed, and i=1 kept, leaving 10, 12.
            For i As Integer = storedList.Count To 1 Step -1
                stored = storedList(i)
                Dim found As Boolean = False
                ' The inner search stops at the first incoming item with the same DBID; incoming
                ' items matching no stored row are handled by the add branch below.
                For x As Integer = 1 To value.Count
                    incoming = value(x)
                    If stored.DBID = incoming.DBID Then found = True : Exit For
                Next
                If Not found Then
                    DeleteAssignment(ConnectionID, stored)
                    storedList.Remove(i)
                End If
            Next
            '' Loop through value
            For i As Double = 1 To value.Count
                Dim changed As Boolean = False
                ' Items are paired by position, not by DBID. The i-th incoming values overwrite
                ' the i-th stored assignment, which keeps its own DBID for the edit.
                If i <= storedList.Count Then
                    stored = storedList(i)
                    incoming = value(i)
                Else
                    ' A fresh Assignment starts from default values, so every incoming field that
                    ' differs is copied in; its DBID is not taken from incoming.
                    stored = New Assignment
                    incoming = value(i)
                End If
                ' Each field is copied only when it differs, and the copy sets changed, which
                ' decides whether an edit is sent.
                If stored.Group <> incoming.Group Then stored.Group = incoming.Group : changed = True
                If stored.Player <> incoming.Player Then stored.Player = incoming.Player : changed = True
                If stored.Playlist <> incoming.Playlist Then stored.Playlist = incoming.Playlist : changed = True
                If stored.Ticker <> incoming.Ticker Then stored.Ticker = incoming.Ticker : changed = True
                If stored.Type <> incoming.Type Then stored.Type = incoming.Type : changed = True
                If stored.Priority <> incoming.Priority Then stored.Priority = incoming.Priority : changed = True
                If stored.DateFrom <> incoming.DateFrom Then stored.DateFrom = incoming.DateFrom : changed = True
                If stored.DateTo <> incoming.DateTo Then stored.DateTo = incoming.DateTo : changed = True
                If stored.TimeFrom <> incoming.TimeFrom Then stored.TimeFrom = incoming.TimeFrom : changed = True
                If stored.TimeTo <> incoming.TimeTo Then stored.TimeTo = incoming.TimeTo : changed = True
                If stored.Mondays <> incoming.Mondays Then stored.Mondays = incoming.Mondays : changed = True
                If stored.Tuesdays <> incoming.Tuesdays Then stored.Tuesdays = incoming.Tuesdays : changed = True
                If stored.Wednesdays <> incoming.Wednesdays Then stored.Wednesdays = incoming.Wednesdays : changed = True
                If stored.Thursdays <> incoming.Thursdays Then stored.Thursdays = incoming.Thursdays : changed = True
                If stored.Fridays <> incoming.Fridays Then stored.Fridays = incoming.Fridays : changed = True
                If stored.Saturdays <> incoming.Saturdays Then stored.Saturdays = incoming.Saturdays : changed = True
                If stored.Sundays <> incoming.Sundays Then stored.Sundays = incoming.Sundays : changed = True
                If stored.TVMode <> incoming.TVMode Then stored.TVMode = incoming.TVMode : changed = True
                If stored.TVLeft <> incoming.TVLeft Then stored.TVLeft = incoming.TVLeft : changed = True
                If stored.TVTop <> incoming.TVTop Then stored.TVTop = incoming.TVTop : changed = True
                If stored.TVWidth <> incoming.TVWidth Then stored.TVWidth = incoming.TVWidth : changed = True
                If stored.TVHeight <> incoming.TVHeight Then stored.TVHeight = incoming.TVHeight : changed = True
                If stored.TVChannel <> incoming.TVChannel Then stored.TVChannel = incoming.TVChannel : changed = True
                If stored.MMSMode <> incoming.MMSMode Then stored.MMSMode = incoming.MMSMode : changed = True
                If stored.MMSLeft <> incoming.MMSLeft Then stored.MMSLeft = incoming.MMSLeft : changed = True
                If stored.MMSTop <> incoming.MMSTop Then stored.MMSTop = incoming.MMSTop : changed = True
                If stored.MMSWidth <> incoming.MMSWidth Then stored.MMSWidth = incoming.MMSWidth : changed = True
                If stored.MMSHeight <> incoming.MMSHeight Then stored.MMSHeight = incoming.MMSHeight : changed = True
                If stored.MMSChannel <> incoming.MMSChannel Then stored.MMSChannel = incoming.MMSChannel : changed = True
                ' Only changed rows are written. Positions past the end of storedList get a fresh
                ' Assignment and go through AddAssignment.
                If i <= storedList.Count Then
                    If changed Then EditAssignment(ConnectionID, stored)
                Else
                    ' AddAssignment does not put the new entry into storedList, so the list's
                    ' count stays fixed while this loop runs.
                    AddAssignment(ConnectionID, stored)
                End If
            Next
            ' Deletes any stored entries left past the incoming count. The range is empty whenever
            ' value has at least as many items as storedList.
            For i As Double = value.Count + 1 To storedList.Count
                DeleteAssignment(ConnectionID, storedList.Item(i))
            Next
        Catch ex As Exception
            ' Failures inside the nested calls were already logged by those methods and are logged
            ' again here under SaveAssignments.
            LogEvent("SaveAssignments: " & ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Sub
#End Region
#End Region
End Class
