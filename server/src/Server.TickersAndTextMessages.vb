Imports System.Data.OleDb

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

    '############################################## 
    '##############################################
#Region " Overridable part"

    '##################### TICKER
    ''' <summary>
    ''' Deletes a specified ticker from the server database.
    ''' </summary>
    ''' <param name="value">Ticker to delete</param>
    Public Sub DeleteTicker(ByVal ConnectionID As Guid, ByVal value As IServer.Ticker) Implements IServer.DeleteTicker
        ' Declared ahead of the Try so the Finally block can dispose whatever was created; any
        ' variable never assigned is still Nothing there and is skipped.
        Dim Table As DataTable
        Dim Command As OleDbCommand
        Dim Adapter As OleDbDataAdapter
        Dim AdapterCB As OleDbCommandBuilder

        Try
            'Check logon 
            If Not LoggedOn(ConnectionID) Then
                ' Thrown inside the Try, so a failed logon also passes through the Catch: it is
                ' logged as an error and rethrown with this same message.
                Throw New Exception("You are not logged on.")
            End If

            Dim bExists As Boolean = False
            ' The existence check loads the full ticker list through Tickers, which repeats the
            ' logon check and runs its own query. VB Collections are indexed from 1, hence the
            ' loop bounds 1 To Count.
            Dim existing As Collection = Tickers(ConnectionID)
            'Check if ticker exist
            For i As Integer = 1 To existing.Count
                ' Only DBID is compared; the name and other fields on value may differ from what
                ' is stored. For example, a value with DBID 7 that is the second of three stored
                ' tickers sets bExists and leaves the loop at i = 2.
                If CType(existing(i), Ticker).DBID = value.DBID Then
                    bExists = True
                    Exit For
                End If
            Next

            If Not bExists Then
                ' The message uses the caller's Name, because no stored ticker was found to take a
                ' name from.
                Throw New Exception("Ticker " & value.Name & " does not exist.")
            End If

            'Got to delete all assignments (must be of the type ticker) also
            Dim allAssignments As Collection = Assignments(ConnectionID)
            ' Assignments go one at a time through DeleteAssignment before the ticker row is
            ' touched. Each call stands on its own, so assignments removed here stay removed even
            ' if a later step in this method throws.
            For Each assignment As Assignment In allAssignments
                ' Ticker assignments refer to their ticker by name, so this test compares
                ' value.Name and not DBID, and only assignments of type Ticker are considered.
                If assignment.Type = AssignmentType.Ticker AndAlso value.Name = assignment.Ticker Then
                    'I have to delete this assignment
                    DeleteAssignment(ConnectionID, assignment)
                End If
            Next

            'Open connection
            Command = New OleDbCommand()
            Command.CommandType = CommandType.Text
            ' Selecting every column, including the key, lets the command builder derive a DELETE
            ' for this table. The single ? is a positional OLE DB parameter, bound to DBID by the
            ' AddWithValue that follows.
            Command.CommandText = "SELECT * FROM tbltickers WHERE ID=?"
            Command.Parameters.AddWithValue("?", value.DBID)
            Command.Connection = New OleDbConnection(_DatabaseConnstr)
            Adapter = New OleDbDataAdapter(Command)
            'Connection handling
            AdapterCB = New OleDbCommandBuilder(Adapter)
            ' Square brackets quote table and column names in the statements the builder
            ' generates, so column names that clash with SQL keywords still produce valid SQL.
            AdapterCB.QuotePrefix = "["
            AdapterCB.QuoteSuffix = "]"
            Table = New DataTable

            ' Fill opens and closes the connection by itself. If no row has this ID, Rows(0)
            ' throws, and the Catch turns that into a logged error.
            Adapter.Fill(Table)
            Table.Rows(0).Delete()
            ' Update sends the builder's DELETE for the one row marked deleted. Because Fill left
            ' the connection closed, the Close that follows finds nothing open, and Dispose then
            ' releases the connection object.
            Adapter.Update(Table)

            Command.Connection.Close()
            Command.Connection.Dispose()

            'finally handle the ticker references
            _notify.TickerEvent(Me, Notifications.EventAction.Deleted, value)
            ' The notification and the log entry happen only after the row is gone. LoadTickerInfo
            ' runs last so the server's ticker state is rebuilt without the deleted ticker.
            LogEvent("Ticker " & value.Name & " deleted", System.Diagnostics.EventLogEntryType.Information, False, Me)

            'Reload ticker info
            LoadTickerInfo()
        Catch ex As Exception
            ' Every failure in the Try ends here, the logon check included. It is logged with the
            ' method name as a prefix and rethrown as a plain Exception that carries only the
            ' message, so callers never see the original exception type.
            LogEvent("DeleteTicker: " & ex.Message, System.Diagnostics.EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            ' Each Dispose has its own Try, so one that fails cannot stop the others from running.
            ' Errors here are swallowed so they cannot replace an exception that is already
            ' propagating.
            Try
                If Not Table Is Nothing Then
                    Table.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not Command Is Nothing Then
                    Command.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not Adapter Is Nothing Then
                    Adapter.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not AdapterCB Is Nothing Then
                    AdapterCB.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Every ticker in the server database, ordered by name.
    ''' </summary>
    Public Function Tickers(ByVal ConnectionID As Guid) As Collection
        ' Table stays Nothing if the logon check throws, which is why the Finally tests it before
        ' disposing.
        Dim Table As DataTable

        Try
            ' Other methods in this class reach this check a second time when they call Tickers
            ' for their existence tests.
            If Not LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If
            Dim result As New Collection

            ' The SQL sorts by name, so the returned Collection is in name order. The table name
            ' is passed to Database.GetDataText alongside the query text.
            Table = Database.GetDataText(_DatabaseConnstr, "tbltickers", "select * from tbltickers order by name")
            For Each row As DataRow In Table.Rows
                Dim t As New Ticker
                t.DBID = row("ID")
                ' Appending "" turns a DBNull column into an empty string. Columns assigned
                ' without it, such as Mode, Location, Speed or RefreshRate, go through a plain
                ' conversion that has no such guard.
                t.Name = row("Name") & ""
                t.Description = row("Description") & ""
                t.Mode = row("Mode")
                t.Text = row("Text") & ""
                ' Colors are stored as HTML color strings; for example "#FF0000" becomes red. An
                ' empty or null column skips the assignment, so the ticker keeps the color it had
                ' when constructed.
                If row("BackColor") & "" <> "" Then t.BackColor = System.Drawing.ColorTranslator.FromHtml(row("BackColor"))
                If row("FontColor") & "" <> "" Then t.FontColor = System.Drawing.ColorTranslator.FromHtml(row("FontColor"))
                t.Font = row("Font") & ""
                t.Location = row("Location")
                t.Size = row("Size")
                t.Speed = row("Speed")
                t.Direction = row("Direction")
                t.Database = row("Database") & ""
                t.DataObject = row("DataObject") & ""
                t.DataField = row("DataField") & ""
                t.RecordSeparator = row("RecordSeparator") & ""
                t.RefreshRate = row("RefreshRate")
                result.Add(t)
            Next

            ' Each call builds a new Collection from a fresh query, so callers never share one
            ' list between calls.
            Return result
        Catch ex As Exception
            LogEvent("Tickers: " & ex.Message, System.Diagnostics.EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not Table Is Nothing Then
                    Table.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Function

    '##############################################
    '##################### BCMessage
    '##############################################

    Public Function TextMessages(ByVal ConnectionID As Guid) As Collection Implements IServer.TextMessages
        Dim Table As DataTable

        Try
            ' A failed logon is logged and rethrown by the Catch in the same way as every other
            ' error.
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim result As New Collection

            ' Rows are ordered by title. Text columns get the & "" guard; SendAt and the three
            ' flags are converted as stored.
            Table = Database.GetDataText(_DatabaseConnstr, "tblTextMessage", "select * from tblTextMessages order by title")
            For Each row As DataRow In Table.Rows
                Dim tm As New TextMessage
                tm.DBID = row("ID")
                tm.Title = row("Title") & ""
                tm.Message = row("Message") & ""
                tm.SendAt = row("SendAt")
                tm.AutoClose = row("AutoClose")
                ' RequestAcknowledgement, AutoClose and UserClose are copied as they are stored,
                ' and are not interpreted here.
                tm.RequestAcknowledgement = row("RequestAcknowledgement")
                tm.UserClose = row("UserClose")
                'Add the row to the collection
                result.Add(tm)
            Next

            Return result
        Catch ex As Exception
            LogEvent("TextMessages: " & ex.Message, System.Diagnostics.EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not Table Is Nothing Then
                    Table.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Function

    Public Sub AddTextMessage(ByVal ConnectionID As Guid, ByVal value As IServer.TextMessage) Implements IServer.AddTextMessage
        Dim Table As DataTable
        Dim Row As DataRow
        Dim Command As OleDbCommand
        Dim Adapter As OleDbDataAdapter
        Dim AdapterCB As OleDbCommandBuilder

        Try
            'Check logon
            If Not LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If

            'Open connection
            Command = New OleDbCommand()
            ' With TableDirect, Fill loads the whole tblTextMessages table. Only its columns are
            ' used: NewRow needs them, and the builder derives its INSERT from them.
            Command.CommandType = CommandType.TableDirect
            Command.CommandText = "tblTextMessages"
            Command.Connection = New OleDbConnection(_DatabaseConnstr)
            Adapter = New OleDbDataAdapter(Command)
            'Connection handling
            AdapterCB = New OleDbCommandBuilder(Adapter)
            AdapterCB.QuotePrefix = "["
            AdapterCB.QuoteSuffix = "]"
            Table = New DataTable

            Adapter.Fill(Table)
            Row = Table.NewRow
            ' ID is filled in only to satisfy the row's schema. The row is added in the Added
            ' state, so Update issues exactly one INSERT for it.
            Row("ID") = value.DBID
            Row("Title") = value.Title & ""
            Row("Message") = value.Message & ""
            Row("SendAt") = value.SendAt
            Row("AutoClose") = value.AutoClose
            Row("RequestAcknowledgement") = value.RequestAcknowledgement
            Row("UserClose") = value.UserClose
            Table.Rows.Add(Row)
            ' The ID is an AutoNumber, left out of the INSERT whatever the row holds: the number Jet
            ' gave is read with @@IDENTITY on the connection that inserted it, kept open for that.
            Command.Connection.Open()
            Adapter.Update(Table)
            ' ExecuteScalar returns the new AutoNumber as an Object, which is assigned to
            ' value.DBID before the connection is closed.
            value.DBID = New OleDbCommand("SELECT @@IDENTITY", Command.Connection).ExecuteScalar()

            Command.Connection.Close()
            Command.Connection.Dispose()

            'Reading back
            Command.CommandType = CommandType.Text
            Command.CommandText = "SELECT * FROM tblTextMessages WHERE ID=?"
            ' Clear makes sure the single ? is bound only to the new DBID.
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("?", value.DBID)
            Command.Connection = New OleDbConnection(_DatabaseConnstr)
            Adapter = New OleDbDataAdapter(Command)
            Table = New DataTable
            ' If the ID returned by @@IDENTITY matches no row, Rows(0) throws. A message is
            ' therefore reported as added only once it can be read back, and DBID is then taken
            ' from the stored row.
            Adapter.Fill(Table)

            'Return DBID
            value.DBID = Table.Rows(0)("ID")

            Command.Connection.Close()
            Command.Connection.Dispose()
            ' Listeners hear of the new message only after the read-back, with value carrying its
            ' stored ID.
            _notify.TextMessageEvent(Me, Notifications.EventAction.Added, value)
            LogEvent("TextMessage " & value.Title & " added", System.Diagnostics.EventLogEntryType.Information, False, Me)

        Catch ex As Exception
            LogEvent("AddTextMessage: " & ex.Message, System.Diagnostics.EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not Table Is Nothing Then
                    Table.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not Command Is Nothing Then
                    Command.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not Adapter Is Nothing Then
                    Adapter.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not AdapterCB Is Nothing Then
                    AdapterCB.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    Public Sub EditTextMessage(ByVal ConnectionID As Guid, ByVal value As IServer.TextMessage) Implements IServer.EditTextMessage
        Dim Table As DataTable
        Dim Command As OleDbCommand
        Dim Adapter As OleDbDataAdapter
        Dim AdapterCB As OleDbCommandBuilder

        Try
            'Check logon
            If Not LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If

            Dim bExists As Boolean = False
            ' The existence test loads every text message through TextMessages and compares DBID
            ' only, the same pattern DeleteTicker uses.
            Dim existing As Collection = TextMessages(ConnectionID)
            'Check if text message exists
            For i As Integer = 1 To existing.Count
                If CType(existing(i), TextMessage).DBID = value.DBID Then
                    bExists = True
                    Exit For
                End If
            Next

            If Not bExists Then
                ' The error names the caller's title, because no stored message was found to take
                ' a title from.
                Throw New Exception("TextMessage " & value.Title & " does not exist.")
            End If

            'Open connection
            Command = New OleDbCommand()
            Command.CommandType = CommandType.Text
            ' The row is fetched fresh so the command builder can produce an UPDATE from its
            ' original and current values.
            Command.CommandText = "SELECT * FROM tblTextMessages WHERE ID=?"
            Command.Parameters.AddWithValue("?", value.DBID)
            Command.Connection = New OleDbConnection(_DatabaseConnstr)
            Adapter = New OleDbDataAdapter(Command)
            'Connection handling
            AdapterCB = New OleDbCommandBuilder(Adapter)
            AdapterCB.QuotePrefix = "["
            AdapterCB.QuoteSuffix = "]"
            Table = New DataTable

            'Edit the row
            Adapter.Fill(Table)
            Dim Row As DataRow = Table.Rows(0)
            ' ID is reassigned the value it was selected by, so in effect only the other columns
            ' change.
            Row("ID") = value.DBID
            Row("Title") = value.Title & ""
            Row("Message") = value.Message & ""
            Row("SendAt") = value.SendAt
            Row("AutoClose") = value.AutoClose
            Row("RequestAcknowledgement") = value.RequestAcknowledgement
            Row("UserClose") = value.UserClose
            ' With the builder's default conflict option, the UPDATE's WHERE clause compares the
            ' original column values. If the row changed or disappeared after Fill, Update raises
            ' a concurrency exception, which the Catch logs and rethrows.
            Adapter.Update(Table)

            Command.Connection.Close()
            Command.Connection.Dispose()

            ' Changed is signalled only after the update succeeds, and carries the caller's value
            ' rather than a re-read row.
            _notify.TextMessageEvent(Me, Notifications.EventAction.Changed, value)
            LogEvent("TextMessage " & value.Title & " changed", System.Diagnostics.EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("EditTextMessage: " & ex.Message, System.Diagnostics.EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not Table Is Nothing Then
                    Table.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not Command Is Nothing Then
                    Command.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not Adapter Is Nothing Then
                    Adapter.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not AdapterCB Is Nothing Then
                    AdapterCB.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    Public Sub DeleteTextMessage(ByVal ConnectionID As Guid, ByVal value As IServer.TextMessage) Implements IServer.DeleteTextMessage
        Dim Table As DataTable
        Dim Command As OleDbCommand
        Dim Adapter As OleDbDataAdapter
        Dim AdapterCB As OleDbCommandBuilder

        Try
            'Check logon
            If Not LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If

            Dim bExists As Boolean = False
            ' The existence test works as in EditTextMessage: all messages are loaded and only
            ' DBID is compared.
            Dim existing As Collection = TextMessages(ConnectionID)
            'Check if text message exists
            For i As Integer = 1 To existing.Count
                If CType(existing(i), TextMessage).DBID = value.DBID Then
                    bExists = True
                    Exit For
                End If
            Next

            If Not bExists Then
                ' This message names the DBID, since the DBID is the only field on value that the
                ' check used.
                Throw New Exception("TextMessage " & value.DBID & " does not exist.")
            End If

            'Open connection
            Command = New OleDbCommand()
            Command.CommandType = CommandType.Text
            Command.CommandText = "SELECT * FROM tblTextMessages WHERE ID=?"
            Command.Parameters.AddWithValue("?", value.DBID)
            Command.Connection = New OleDbConnection(_DatabaseConnstr)
            Adapter = New OleDbDataAdapter(Command)
            'Connection handling
            AdapterCB = New OleDbCommandBuilder(Adapter)
            AdapterCB.QuotePrefix = "["
            AdapterCB.QuoteSuffix = "]"
            Table = New DataTable

            'Delete the row
            Adapter.Fill(Table)
            ' The fetched row is marked deleted, and Update sends the DELETE the builder derived
            ' for it.
            Table.Rows(0).Delete()
            Adapter.Update(Table)

            Command.Connection.Close()
            Command.Connection.Dispose()

            ' The notification and the log follow the database delete. The log uses the caller's
            ' title.
            _notify.TextMessageEvent(Me, Notifications.EventAction.Deleted, value)
            LogEvent("TextMessage " & value.Title & " deleted", System.Diagnostics.EventLogEntryType.Information, False, Me)

            'Reload the Tickers
            LoadTickerInfo()

        Catch ex As Exception
            LogEvent("DeleteTextMessage: " & ex.Message, System.Diagnostics.EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not Table Is Nothing Then
                    Table.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not Command Is Nothing Then
                    Command.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not Adapter Is Nothing Then
                    Adapter.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not AdapterCB Is Nothing Then
                    AdapterCB.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    Public Sub StatusTextMessage(ByVal ConnectionID As Guid, ByVal TextMessageID As Double, ByVal Type As Double) Implements IServer.StatusTextMessage
    End Sub

    Public Function TextMessageAssignments(ByVal ConnectionID As Guid) As Collection Implements IServer.TextMessageAssignments
        Dim Table As DataTable

        Try
            ' A failed logon is logged and rethrown by the Catch like any other error.
            If LoggedOn(ConnectionID) = False Then Throw New Exception("You are not logged on.")
            Dim result As New Collection

            ' The player's name comes from TblPlayers by PlayerID. The assignments table has no Name
            ' column of its own, so the joined one keeps the plain name "Name".
            Table = Database.GetDataText(_DatabaseConnstr, "tblTextMessageAssignments", "SELECT TblTextMessageAssignments.*, TblPlayers.Name FROM TblTextMessageAssignments LEFT JOIN TblPlayers ON TblTextMessageAssignments.PlayerID = TblPlayers.ID ORDER BY TblTextMessageAssignments.ID")
            ' The LEFT JOIN keeps assignments whose PlayerID has no player row. For those the
            ' joined Name is null, so Player becomes "" through & "". For example, an assignment
            ' with PlayerID 12 and no player 12 still appears, with an empty Player. Rows come
            ' back in ID order.
            For Each row As DataRow In Table.Rows
                Dim tm As New TextMessageAssignment
                tm.DBID = row("ID")
                ' TextMessageID is passed on as stored, and is not checked against tblTextMessages
                ' here.
                tm.TextMessageID = row("TextMessageID")
                tm.Player = row("Name") & ""
                ' The four status fields are converted as stored, without the & "" guard used for
                ' the player name.
                tm.Arrived = row("Arrived")
                tm.Displayed = row("Displayed")
                tm.Acknowledged = row("Acknowledged")
                tm.Closed = row("Closed")
                'Add the row to the collection
                result.Add(tm)
            Next

            Return result
        Catch ex As Exception
            LogEvent("TextMessageAssignments: " & ex.Message, System.Diagnostics.EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not Table Is Nothing Then
                    Table.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Function

    Public Sub AddTextMessageAssignment(ByVal ConnectionID As Guid, ByVal value As IServer.TextMessageAssignment) Implements IServer.AddTextMessageAssignment
        Dim Table As DataTable
        Dim Row As DataRow
        Dim Command As OleDbCommand
        Dim Adapter As OleDbDataAdapter
        Dim AdapterCB As OleDbCommandBuilder

        Try
            'Check logon
            If Not LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If

            ' The client sends a player name, but the table stores PlayerID, so the name is
            ' resolved before anything is written. TextMessageID is stored as given.
            Dim PlayerID As Double = GetPlayerID(value.Player)

            'Open connection
            Command = New OleDbCommand()
            ' TableDirect works as in AddTextMessage: Fill loads the whole assignments table just
            ' to get its columns for NewRow and the builder.
            Command.CommandType = CommandType.TableDirect
            Command.CommandText = "tblTextMessageAssignments"
            Command.Connection = New OleDbConnection(_DatabaseConnstr)
            Adapter = New OleDbDataAdapter(Command)
            'Connection handling
            AdapterCB = New OleDbCommandBuilder(Adapter)
            AdapterCB.QuotePrefix = "["
            AdapterCB.QuoteSuffix = "]"
            Table = New DataTable

            Adapter.Fill(Table)
            Row = Table.NewRow
            ' As in AddTextMessage, the ID set here does not end up in the INSERT. The real value
            ' comes from @@IDENTITY below.
            Row("ID") = value.DBID
            Row("TextMessageID") = value.TextMessageID
            Row("PlayerID") = PlayerID
            Row("Arrived") = value.Arrived
            Row("Displayed") = value.Displayed
            Row("Acknowledged") = value.Acknowledged
            Row("Closed") = value.Closed
            Table.Rows.Add(Row)
            ' As in AddTextMessage: the AutoNumber the insert gave, read on the same connection.
            Command.Connection.Open()
            Adapter.Update(Table)
            value.DBID = New OleDbCommand("SELECT @@IDENTITY", Command.Connection).ExecuteScalar()

            Command.Connection.Close()
            Command.Connection.Dispose()

            'Reading back
            Command.CommandType = CommandType.Text
            ' The read-back selects by the new ID on a fresh connection. A missing row makes
            ' Rows(0) throw, and the Catch reports it.
            Command.CommandText = "SELECT * FROM tblTextMessageAssignments WHERE ID=?"
            Command.Parameters.Clear()
            Command.Parameters.AddWithValue("?", value.DBID)
            Command.Connection = New OleDbConnection(_DatabaseConnstr)
            Adapter = New OleDbDataAdapter(Command)
            Table = New DataTable
            Adapter.Fill(Table)

            'Return DBID
            value.DBID = Table.Rows(0)("ID")

            Command.Connection.Close()
            Command.Connection.Dispose()
            ' Listeners are told only after the read-back has confirmed the row and DBID holds its
            ' stored value.
            _notify.TextMessageAssignmentEvent(Me, Notifications.EventAction.Added, value)
            ' The log entry names the DBID, because assignments have no title.
            LogEvent("TextMessageAssignment " & value.DBID & " added", System.Diagnostics.EventLogEntryType.Information, False, Me)

        Catch ex As Exception
            LogEvent("AddTextMessageAssignment: " & ex.Message, System.Diagnostics.EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not Table Is Nothing Then
                    Table.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not Command Is Nothing Then
                    Command.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not Adapter Is Nothing Then
                    Adapter.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not AdapterCB Is Nothing Then
                    AdapterCB.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

    Public Sub EditTextMessageAssignment(ByVal ConnectionID As Guid, ByVal value As IServer.TextMessageAssignment) Implements IServer.EditTextMessageAssignment
        Dim Table As DataTable
        Dim Command As OleDbCommand
        Dim Adapter As OleDbDataAdapter
        Dim AdapterCB As OleDbCommandBuilder

        Try
            'Check logon
            If Not LoggedOn(ConnectionID) Then
                Throw New Exception("You are not logged on.")
            End If

            ' The player name is resolved to its ID before the existence check, so this lookup
            ' runs even when the assignment turns out not to exist.
            Dim PlayerID As Double = GetPlayerID(value.Player)
            Dim bExists As Boolean = False
            ' TextMessageAssignments repeats the logon check and reloads every assignment together
            ' with its player join, only to compare DBIDs.
            Dim existing As Collection = TextMessageAssignments(ConnectionID)
            'Check if text message assignment exists
            For i As Integer = 1 To existing.Count
                If CType(existing(i), TextMessageAssignment).DBID = value.DBID Then
                    bExists = True
                    Exit For
                End If
            Next

            If Not bExists Then
                Throw New Exception("TextMessageAssignment " & value.DBID & " does not exist.")
            End If

            'Open connection
            Command = New OleDbCommand()
            Command.CommandType = CommandType.Text
            ' The row is re-read by ID, so the builder has original values for the WHERE clause of
            ' its UPDATE.
            Command.CommandText = "SELECT * FROM tblTextMessageAssignments WHERE ID=?"
            Command.Parameters.AddWithValue("?", value.DBID)
            Command.Connection = New OleDbConnection(_DatabaseConnstr)
            Adapter = New OleDbDataAdapter(Command)
            'Connection handling
            AdapterCB = New OleDbCommandBuilder(Adapter)
            AdapterCB.QuotePrefix = "["
            AdapterCB.QuoteSuffix = "]"
            Table = New DataTable

            'Edit the row
            Adapter.Fill(Table)
            Dim Row As DataRow = Table.Rows(0)
            Row("ID") = value.DBID
            Row("TextMessageID") = value.TextMessageID
            ' Writing PlayerID is how an assignment is moved to another player: the caller changes
            ' the name, and the resolved ID is stored here.
            Row("PlayerID") = PlayerID
            Row("Arrived") = value.Arrived
            Row("Displayed") = value.Displayed
            Row("Acknowledged") = value.Acknowledged
            Row("Closed") = value.Closed
            ' As in EditTextMessage, the UPDATE compares the original values. A row changed or
            ' removed after Fill causes a concurrency exception, which is logged and rethrown.
            Adapter.Update(Table)

            Command.Connection.Close()
            Command.Connection.Dispose()

            ' Changed is signalled after a successful update and carries the caller's value,
            ' including the player name it supplied.
            _notify.TextMessageAssignmentEvent(Me, Notifications.EventAction.Changed, value)
            LogEvent("TextMessageAssignment " & value.DBID & " changed", System.Diagnostics.EventLogEntryType.Information, False, Me)
        Catch ex As Exception
            LogEvent("EditTextMessageAssignment: " & ex.Message, System.Diagnostics.EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            Try
                If Not Table Is Nothing Then
                    Table.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not Command Is Nothing Then
                    Command.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not Adapter Is Nothing Then
                    Adapter.Dispose()
                End If
            Catch ex As Exception
            End Try
            Try
                If Not AdapterCB Is Nothing Then
                    AdapterCB.Dispose()
                End If
            Catch ex As Exception
            End Try
        End Try
    End Sub

#End Region

End Class
