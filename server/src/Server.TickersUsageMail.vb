Imports System.Data.OleDb
Imports System.Threading
Imports System.Net.Mail

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

    ''' <summary>
    ''' Rebuilds the shared ticker table from the current ticker list. It resolves each ticker's
    ''' text and compares it with the previous table to decide which clients to notify. The finished
    ''' table replaces ModServer._tickertexts in a single assignment. Tickers no longer in the list
    ''' are dropped without any notification. A ticker whose load fails is logged and left out of
    ''' the new table.
    ''' </summary>
    Private Sub LoadTickerInfo()
        Try
            ' The old table is copied before anything else and is used only for comparison, so the
            ' live table stays untouched until the final swap.
            Dim oldTexts As Hashtable = CType(ModServer._tickertexts.Clone(), Hashtable)
            Dim tickerList As Collection = Tickers(ModServer._SystemGuid)
            Dim runtime As TickerRuntime
            Dim newTexts As New Hashtable
            ' The VB Collection returned by Tickers is 1-based, so the loop runs from 1 to Count
            ' inclusive.
            For i As Integer = 1 To tickerList.Count
                ' Errors are caught per ticker, so one bad database query or cast only skips that
                ' ticker; the rest still load and the swap still happens.
                Try
                    Dim tickerItem As Ticker = CType(tickerList(i), Ticker)
                    runtime = New TickerRuntime
                    runtime.DBID = tickerItem.DBID
                    runtime.Ticker = tickerItem
                    Select Case tickerItem.Mode
                        Case TickerDisplayMode.FixedText
                            runtime.RuntimeText = If(tickerItem.Text, "")
                        Case TickerDisplayMode.DatabaseText
                            ' Appending "" turns a Nothing result from GetDatabaseTickerText into
                            ' an empty string before it is normalised.
                            runtime.RuntimeText = modTicker.GetDatabaseTickerText(tickerItem.Name, tickerItem.Database, tickerItem.DataObject, tickerItem.DataField, tickerItem.RecordSeparator) & ""
                    End Select
                    ' Every mode's text goes through OneLineText, and a Nothing result is coerced
                    ' to "". The comparison below therefore always compares two non-null strings.
                    runtime.RuntimeText = If(modTicker.OneLineText(runtime.RuntimeText), "")
                    ' A ticker already in the old table is announced and logged only when its text
                    ' changed. A ticker seen for the first time is always announced but not
                    ' logged.
                    If oldTexts IsNot Nothing AndAlso oldTexts.Contains(tickerItem.DBID) Then
                        Dim previous As TickerRuntime = CType(oldTexts(tickerItem.DBID), TickerRuntime)
                        If previous.RuntimeText <> runtime.RuntimeText Then
                            modFunctions._notify.TickerTextChangedEvent(Me, tickerItem.DBID, runtime.RuntimeText)
                            LogEvent("Ticker " & tickerItem.Name & " text updated to: " & runtime.RuntimeText, EventLogEntryType.Information, False, False, Me)
                        End If
                    Else
                        modFunctions._notify.TickerTextChangedEvent(Me, tickerItem.DBID, runtime.RuntimeText)
                    End If
                    ' Hashtable.Add throws on a duplicate DBID. The inner Catch then logs that
                    ' ticker as failed, even though its change notification may already have gone
                    ' out.
                    newTexts.Add(tickerItem.DBID, runtime)
                Catch ex As Exception
                    LogEvent("Failed to load ticker info. " & ex.Message, EventLogEntryType.Error, True, False, Me)
                End Try
            Next
            ' Replacing the reference, rather than editing the live table, means readers such as
            ' the ticker timer see either the complete old set or the complete new set.
            ModServer._tickertexts = newTexts
        Catch ex As Exception
            ' Only failures outside the per-ticker loop reach this point, for example a failing
            ' Tickers call. They are rethrown to the caller with the message prefixed.
            Throw New Exception("Failed to load ticker info. " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Periodically refreshes each ticker whose NextRefresh time has passed. It reschedules that
    ''' ticker by its RefreshRate in seconds, and notifies and logs only when the normalised text
    ''' actually changed.
    ''' </summary>
    Private Sub _tmrTickers_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles _tmrTickers.Elapsed
        Try
            ' The loop enumerates a copy, because assigning into ModServer._tickertexts below
            ' would invalidate an enumerator over the live table. Hashtable.Clone is shallow, so
            ' each runtime object here is the same instance held in the live table.
            Dim enumerator As IEnumerator = CType(ModServer._tickertexts.Clone(), Hashtable).GetEnumerator()
            While enumerator.MoveNext()
                Try
                    ' Errors are caught per entry, so one failing ticker does not stop the others
                    ' from refreshing in this tick.
                    Dim runtime As TickerRuntime = CType(enumerator.Current.value, TickerRuntime)
                    If runtime.NextRefresh <= Now Then
                        Dim oldText As String = If(runtime.RuntimeText, "")
                        Select Case runtime.Ticker.Mode
                            Case TickerDisplayMode.FixedText
                                runtime.RuntimeText = If(runtime.Ticker.Text, "")
                            Case TickerDisplayMode.DatabaseText
                                runtime.RuntimeText = CStr(modTicker.GetDatabaseTickerText(runtime.Ticker.Name, runtime.Ticker.Database, runtime.Ticker.DataObject, runtime.Ticker.DataField, runtime.Ticker.RecordSeparator))
                        End Select
                        runtime.RuntimeText = If(modTicker.OneLineText(runtime.RuntimeText), "")
                        ' The next refresh is scheduled even when the text is unchanged. For
                        ' example, a RefreshRate of 30 refreshed now will not be queried again for
                        ' at least 30 seconds.
                        runtime.NextRefresh = Now.AddSeconds(runtime.Ticker.RefreshRate)
                        If runtime.RuntimeText <> oldText Then
                            ' The runtime object is written back under its DBID, so the live table
                            ' holds it even if LoadTickerInfo has replaced the table since the
                            ' copy was taken.
                            ModServer._tickertexts(runtime.DBID) = runtime
                            modFunctions._notify.TickerTextChangedEvent(Me, runtime.DBID, runtime.RuntimeText)
                            LogEvent("Ticker " & runtime.Ticker.Name & " text updated to: " & runtime.RuntimeText, EventLogEntryType.Information, False, False, Me)
                        End If
                    End If
                Catch ex As Exception
                    LogEvent("Ticker timer error: " & ex.Message, EventLogEntryType.Error, False, Me)
                End Try
            End While
        Catch ex As Exception
            LogEvent("Ticker timer error: " & ex.Message, EventLogEntryType.Error, False, Me)
        Finally
            ' The timer is restarted in Finally, so the next tick is scheduled whether this pass
            ' succeeded or threw.
            _tmrTickers.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Records one usage entry through tUsageLog. It also manages the shared usage connection,
    ''' which is opened on first use and reopened once the write counter reaches a multiple of 100.
    ''' </summary>
    Public Sub UsageLog(ConnectionID As Guid, Player As String, Playlist As String, [Type] As Double, Item As String, Start As DateTime, [Stop] As DateTime)
        Try
            ' The counter is reset to 0 on every reopen and incremented after each write. With an
            ' existing connection, a reopen therefore happens when the counter reads 0, 100, 200
            ' and so on. In practice that is after every 100 logged entries following a reset.
            If _UsageConn IsNot Nothing AndAlso _UsageConnWritten Mod 100 = 0 Then
                _UsageConn.Close()
                _UsageConn.Dispose()
                _UsageConn = New OleDbConnection(_UsageConnstr)
                _UsageConn.Open()
                _UsageConnWritten = 0
            End If
            ' On the first call the connection does not exist yet, so it is created and opened
            ' here and the counter starts from 0.
            If _UsageConn Is Nothing Then
                _UsageConn = New OleDbConnection(_UsageConnstr)
                _UsageConn.Open()
                _UsageConnWritten = 0
            End If
            Dim logger As New tUsageLog With {.ConnectionID = ConnectionID, .Player = Player, .Playlist = Playlist, .Type = [Type], .Item = Item, .Start = Start, .Stop = [Stop]}
            logger.Run()
            ' The counter is incremented only when Run returns without throwing. Failed writes do
            ' not bring the next reopen closer.
            _UsageConnWritten += 1
        Catch ex As Exception
            ' All failures, including an open that fails, are logged and swallowed, so callers
            ' never see an exception from usage logging.
            LogEvent("UsageLog: " & ex.Message, EventLogEntryType.Error, False, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Hands the close request to tUsageCloseFile and runs it on a background thread at the lowest
    ''' priority. The caller returns at once.
    ''' </summary>
    Public Sub UsageCloseFile(ConnectionID As Guid, Player As String, Playlist As String, [Type] As Double, Item As String)
        Try
            Dim closer As New tUsageCloseFile
            closer.ConnectionID = ConnectionID
            closer.Player = Player
            closer.Playlist = Playlist
            closer.Type = [Type]
            closer.Item = Item
            ' As a background thread, it does not keep the process alive at shutdown. Exceptions
            ' thrown inside closer.Run occur on that thread and are not caught by this method.
            Dim worker As New Thread(AddressOf closer.Run) With {.IsBackground = True, .Priority = ThreadPriority.Lowest}
            worker.Start()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds a query on TblUsage for records overlapping the given date range, optionally narrowed
    ''' to some players and types, and runs it through Database.GetDataText on the usage connection
    ''' string.
    ''' </summary>
    Public Function GetUsage(ConnectionID As Guid, Players() As String, Types() As Double, Start As DateTime, [Stop] As DateTime) As DataTable
        If Not LoggedOn(ConnectionID) Then
            Throw New Exception("You are not logged on.")
        End If
        ' Moving Stop forward one day makes the end date inclusive. A record that starts at any
        ' time on the requested last day still satisfies "NOT Start > next day".
        [Stop] = [Stop].AddDays(1)
        Dim sql As String = "SELECT * FROM TblUsage "
        ' Dates are written as month/day/year between # marks, the date-literal form used by
        ' Jet/Access SQL. Only the date part is used, so the range covers whole days.
        Dim startDate As String = CStr(Start.Month) & "/" & CStr(Start.Day) & "/" & CStr(Start.Year)
        ' The two NOT conditions together keep every record that overlaps the range: it ends on or
        ' after the start date and starts on or before the day after Stop.
        sql = sql & " WHERE NOT Stop < #" & startDate & "#"
        Dim stopDate As String = CStr([Stop].Month) & "/" & CStr([Stop].Day) & "/" & CStr([Stop].Year)
        sql = sql & " AND NOT Start > #" & stopDate & "# "
        Dim filter As String = ""
        For i As Integer = Players.GetLowerBound(0) To Players.GetUpperBound(0)
            If Players(i) <> "" Then
                ' Embedded single quotes are doubled so a player name cannot end the string
                ' literal. Empty entries are skipped.
                filter = filter & "Player = '" & Players(i).Replace("'", "''") & "' OR "
            End If
        Next
        If filter.Length > 0 Then
            ' This trims the trailing " OR ", which is 4 characters. For example, players {"A",
            ' "", "B"} give "Player = 'A' OR Player = 'B'". An array with only empty names adds no
            ' player condition at all.
            filter = filter.Substring(0, filter.Length - 4)
        End If
        If filter.Length > 0 Then
            sql = sql & " AND (" & filter & ") "
        End If
        filter = ""
        For i As Integer = Types.GetLowerBound(0) To Types.GetUpperBound(0)
            ' A type of 0 is treated as "no filter" and skipped. Types {0, 2} produce only "Type =
            ' 2", and an all-zero array leaves types unrestricted.
            If Types(i) <> 0 Then
                filter = filter & "Type = " & CStr(Types(i)) & " OR "
            End If
        Next
        If filter.Length > 0 Then
            filter = filter.Substring(0, filter.Length - 4)
        End If
        If filter.Length > 0 Then
            sql = sql & " AND (" & filter & ") "
        End If
        ' Ordering by Player and then Start groups each player's records together in chronological
        ' order.
        sql &= " ORDER BY Player, Start"
        Return Database.GetDataText(_UsageConnstr, "tblusage", sql)
    End Function

    ''' <summary>
    ''' Sends one plain mail through SmtpClient. An empty from, to or cc address simply leaves that
    ''' part of the message unset.
    ''' </summary>
    Public Sub SendMail(ConnectionID As Guid, FromAddress As String, ToAddress As String, CcAddress As String, SMTPServer As String, Subject As String, Body As String, Port As Integer, RequiresAuthentication As Boolean, Username As String, Password As String, SSL As Boolean, RaiseErrors As Boolean)
        Try
            Dim message As New System.Net.Mail.MailMessage
            With message
                If FromAddress <> "" Then
                    ' The sender's display name is always the product group name, whatever address
                    ' is supplied.
                    .From = New MailAddress(FromAddress, modProductInfo.ccProgramGroupName)
                End If
                If ToAddress <> "" Then
                    ' MailAddressCollection.Add accepts a comma-separated list, so several
                    ' recipients can be passed in one string.
                    .To.Add(ToAddress)
                End If
                If CcAddress <> "" Then
                    .CC.Add(CcAddress)
                End If
                .Subject = Subject
                .Body = Body
            End With
            Dim client As New SmtpClient(SMTPServer)
            client.Port = Port
            If RequiresAuthentication Then
                ' Credentials are attached only when authentication is requested; otherwise the
                ' client sends without them.
                client.Credentials = New System.Net.NetworkCredential(Username, Password)
            End If
            client.EnableSsl = SSL
            client.Send(message)
            client = Nothing
            LogDebug("Mail sent with text " & Body)
        Catch ex As Exception
            LogEvent("SendMail error: " & ex.Message, EventLogEntryType.Error, False, Me)
            ' Errors are always logged. They reach the caller only when RaiseErrors is True, and
            ' FlushMailMessages passes False.
            If RaiseErrors Then
                Throw ex
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Queues a message for the next batched alert mail instead of sending it immediately. Any
    ''' exception is swallowed.
    ''' </summary>
    Public Sub AddMail(ConnectionID As Guid, Body As String)
        Try
            Dim mail As New Server.MailMessage
            mail.ConnectionID = ConnectionID
            mail.Body = Body
            ' The current time is the queue key. Because _MailMessages is a SortedList, the flush
            ' lists messages in time order.
            Dim stamp As DateTime = Now
            SyncLock _MailMessages
                ' A second message with the same timestamp cannot be added under the same key.
                ' Instead it is appended to the existing body after a space, and that entry keeps
                ' the first caller's ConnectionID.
                If _MailMessages.ContainsKey(stamp) Then
                    Dim existing As Server.MailMessage = CType(_MailMessages(stamp), Server.MailMessage)
                    existing.Body = existing.Body & " " & Body
                    _MailMessages(stamp) = existing
                Else
                    _MailMessages.Add(stamp, mail)
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Called by the mail timer. It drains the queued messages, reads the mail alert settings, and
    ''' sends all queued messages as one mail with one line per message.
    ''' </summary>
    Private Sub FlushMailMessages()
        Dim pending As SortedList
        Dim enabled, fromAddress, toAddress, ccAddress, smtpServer, smtpPort As String
        Dim requiresAuthentication As Boolean
        Dim smtpUsername, smtpPassword As String
        Dim useSsl As Boolean
        Dim subject, body As String
        Dim lastConnectionId As Guid
        Try
            ' Count is checked before taking the lock only as a quick skip. The copy-and-replace
            ' inside the lock is what guarantees no queued message is lost between the two steps.
            If _MailMessages.Count > 0 Then
                SyncLock _MailMessages
                    pending = CType(_MailMessages.Clone(), SortedList)
                    ' A fresh list is swapped in, so AddMail calls made while this mail is being
                    ' built land in the next batch.
                    _MailMessages = New SortedList
                End SyncLock
                enabled = GetSetting(ModServer._SystemGuid, "Mail Alert Enabled")
                ' Alerts are sent only when the "Mail Alert Enabled" setting exists, is non-empty
                ' and converts to True. Otherwise the drained messages are discarded.
                If enabled Is Nothing Then
                    Return
                End If
                If enabled = "" Then
                    Return
                End If
                If Not CBool(enabled) Then
                    Return
                End If
                fromAddress = GetSetting(ModServer._SystemGuid, "Mail Alert From Address")
                toAddress = GetSetting(ModServer._SystemGuid, "Mail Alert To Address")
                ccAddress = GetSetting(ModServer._SystemGuid, "Mail Alert Cc Address")
                smtpServer = GetSetting(ModServer._SystemGuid, "Mail Alert SMTP Server")
                smtpPort = GetSetting(ModServer._SystemGuid, "Mail Alert SMTP Port")
                requiresAuthentication = False
                smtpUsername = GetSetting(ModServer._SystemGuid, "Mail Alert SMTP Username")
                smtpPassword = GetSetting(ModServer._SystemGuid, "Mail Alert SMTP Password")
                useSsl = False
                subject = modProductInfo.ccProgramGroupName & " system message from server " & My.Computer.Name
                ' A missing or empty port setting falls back to 25, the standard SMTP port.
                If smtpPort Is Nothing Or smtpPort = "" Then
                    smtpPort = CStr(25)
                End If
                ' SSL and authentication stay False unless their settings are present and
                ' non-empty. Non-empty values must convert with CBool, or the outer Catch logs the
                ' error and the batch is dropped.
                If If(GetSetting(ModServer._SystemGuid, "Mail Alert SMTP SSL"), "") <> "" Then
                    useSsl = CBool(GetSetting(ModServer._SystemGuid, "Mail Alert SMTP SSL"))
                End If
                If If(GetSetting(ModServer._SystemGuid, "Mail Alert SMTP Requires Authentication"), "") <> "" Then
                    requiresAuthentication = CBool(GetSetting(ModServer._SystemGuid, "Mail Alert SMTP Requires Authentication"))
                End If
                ' From address, to address and SMTP server are all required; if any is missing or
                ' empty, the batch is discarded without sending. The cc address is optional.
                If fromAddress Is Nothing Then
                    Return
                End If
                If toAddress Is Nothing Then
                    Return
                End If
                If smtpServer Is Nothing Then
                    Return
                End If
                If fromAddress = "" Then
                    Return
                End If
                If toAddress = "" Then
                    Return
                End If
                If smtpServer = "" Then
                    Return
                End If
                body = ""
                ' Each line is "timestamp text". For example, two queued messages become "time1
                ' text1" CRLF "time2 text2", in time order.
                For i As Integer = 0 To pending.Count - 1
                    Dim stamp As DateTime = CDate(pending.GetKey(i))
                    Dim mail As Server.MailMessage = CType(pending.GetByIndex(i), Server.MailMessage)
                    If body = "" Then
                        body = stamp.ToString() & " " & mail.Body
                    Else
                        body = body & vbCrLf & stamp.ToString() & " " & mail.Body
                    End If
                    ' The ConnectionID of the last message in time order is the one passed to
                    ' SendMail.
                    lastConnectionId = mail.ConnectionID
                Next
                ' RaiseErrors is False, so a send failure is logged inside SendMail and the batch
                ' is not requeued.
                SendMail(lastConnectionId, fromAddress, toAddress, ccAddress, smtpServer, subject, body, CInt(smtpPort), requiresAuthentication, smtpUsername, smtpPassword, useSsl, False)
            End If
        Catch ex As Exception
            LogEvent("Flush mail messages error: " & ex.Message, EventLogEntryType.Error, False, Me)
        End Try
    End Sub

    ''' <summary>
    ''' On each mail timer tick the queue is flushed. The timer is restarted in Finally, so a failed
    ''' flush does not stop later ticks.
    ''' </summary>
    Private Sub _tmrMail_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles _tmrMail.Elapsed
        Try
            FlushMailMessages()
        Catch ex As Exception
            LogEvent("Mail timer error: " & ex.Message, EventLogEntryType.Error, False, Me)
        Finally
            _tmrMail.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Removes from ModServer._playerapplications every connection whose name matches PlayerName,
    ''' ignoring case. The per-player command classes below call it when a remote call fails.
    ''' </summary>
    Public Sub SendErrorOnPlayer(PlayerName As String)
        Dim enumerator As IEnumerator
        Try
            ' The loop enumerates a copy, so entries can be removed from the live table during the
            ' loop.
            enumerator = CType(ModServer._playerapplications.Clone(), Hashtable).GetEnumerator()
            While enumerator.MoveNext()
                Dim info As ConnectionInfo = CType(enumerator.Current.value, ConnectionInfo)
                If info.Name.ToLower() = PlayerName.ToLower() Then
                    LogDebug("SendErrorOnPlayer " & PlayerName & " player found")
                    ' This check skips keys already removed from the live table since the copy was
                    ' taken, so each removal is logged once.
                    If ModServer._playerapplications.Contains(enumerator.Current.key) Then
                        ModServer._playerapplications.Remove(enumerator.Current.key)
                        LogEvent("Player " & info.Name & " removed from list due to send error. ", EventLogEntryType.Information, True, Me)
                    End If
                End If
            End While
        Catch ex As Exception
            LogDebug("SendErrorOnPlayer 5 " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Walks a copy of the player connection table and looks up, for each connection still present,
    ''' its name and last alive time from ModServer._alivetimestamps. The lookup falls back to a
    ''' fixed early date when no timestamp is stored.
    ''' </summary>
    Private Sub ListAllPlayerConnections()
        Dim connections As Hashtable
        Dim enumerator As IEnumerator
        Try
            ' A missing table is created empty, so the clone below always has something to copy.
            If ModServer._playerapplications Is Nothing Then
                ModServer._playerapplications = New Hashtable
            End If
            Try
                connections = CType(ModServer._playerapplications.Clone(), Hashtable)
            Catch ex As Exception
                ' If cloning fails, the live table is replaced with an empty one. Every listed
                ' player connection is then dropped, and the loop below runs over nothing.
                LogDebug("ListAllPlayerConnections clone error. Rebuilding required. ")
                ModServer._playerapplications = New Hashtable
                connections = CType(ModServer._playerapplications.Clone(), Hashtable)
            End Try
            enumerator = connections.GetEnumerator()
            While enumerator.MoveNext()
                ' Keys are checked against the live table because entries can disappear between
                ' the copy and this lookup.
                If ModServer._playerapplications.Contains(enumerator.Current.key) Then
                    Dim info As ConnectionInfo = CType(ModServer._playerapplications(enumerator.Current.key), ConnectionInfo)
                    If info IsNot Nothing Then
                        Dim playerName As String = info.Name
                        Dim lastAlive As DateTime = #1/1/2000#
                        If ModServer._alivetimestamps.Contains(enumerator.Current.key) Then
                            lastAlive = CDate(ModServer._alivetimestamps(enumerator.Current.key))
                        End If
                    End If
                End If
            End While
        Catch ex As Exception
            LogDebug("ListAllPlayerConnections err " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Describes one client connection. The three application fields are typed per client kind.
    ''' Notifications and Properties hold per-connection lists and values.
    ''' </summary>
    <Serializable()> Public Class ConnectionInfo
        Public Site As String
        Public Name As String
        Public ActiveConnection As Boolean
        Public SchedulerApplication As ISchedulerApplication
        Public PlayerApplication As IPlayerApplication
        Public SDKApplication As ISDKApplication
        Public Notifications As ArrayList
        Public Properties As Hashtable
    End Class

    ''' <summary>
    ''' Each of the following command classes holds a target connection and a Parent server, and
    ''' makes one remote call in Send. If the call fails and Parent is set, Send logs a FailureAudit
    ''' entry and drops the player through SendErrorOnPlayer. Without a Parent, failures are
    ''' silently ignored.
    ''' </summary>
    <Serializable()> Public Class tRebootPlayer
        Public Parent As Server
        Public conninfo As ConnectionInfo

        ''' <summary>
        ''' Asks the remote player application to reboot.
        ''' </summary>
        Public Sub Send()
            Try
                conninfo.PlayerApplication.Reboot()
            Catch ex As Exception
                If Parent IsNot Nothing Then
                    LogEvent("Error " & ex.Message & " at tRebootPlayer " & conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    <Serializable()> Public Class tShutdownPlayer
        Public Parent As Server
        Public conninfo As ConnectionInfo
        ''' <summary>
        ''' Asks the remote player application to shut down.
        ''' </summary>
        Public Sub Send()
            Try
                conninfo.PlayerApplication.Shutdown()
            Catch ex As Exception
                If Parent IsNot Nothing Then
                    LogEvent("Error " & ex.Message & " at tShutdownPlayer " & conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    <Serializable()> Public Class tLogoffPlayer
        Public Parent As Server
        Public conninfo As ConnectionInfo
        ''' <summary>
        ''' Asks the remote player application to log off.
        ''' </summary>
        Public Sub Send()
            Try
                conninfo.PlayerApplication.Logoff()
            Catch ex As Exception
                If Parent IsNot Nothing Then
                    LogEvent("Error " & ex.Message & " at tLogoffPlayer " & conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    <Serializable()> Public Class tRestartPlayer
        Public Parent As Server
        Public conninfo As ConnectionInfo
        ''' <summary>
        ''' Asks the remote player application to restart.
        ''' </summary>
        Public Sub Send()
            Try
                conninfo.PlayerApplication.Restart()
            Catch ex As Exception
                If Parent IsNot Nothing Then
                    LogEvent("Error " & ex.Message & " at tRestartPlayer " & conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    <Serializable()> Public Class tStartViewer
        Public Parent As Server
        Public conninfo As ConnectionInfo
        ''' <summary>
        ''' Asks the remote player application to start its viewer.
        ''' </summary>
        Public Sub Send()
            Try
                conninfo.PlayerApplication.StartViewer()
            Catch ex As Exception
                If Parent IsNot Nothing Then
                    LogEvent("Error " & ex.Message & " at tStartViewer " & conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    <Serializable()> Public Class tStopViewer
        Public Parent As Server
        Public conninfo As ConnectionInfo
        ''' <summary>
        ''' Asks the remote player application to stop its viewer.
        ''' </summary>
        Public Sub Send()
            Try
                conninfo.PlayerApplication.StopViewer()
            Catch ex As Exception
                If Parent IsNot Nothing Then
                    LogEvent("Error " & ex.Message & " at tStopViewer " & conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    <Serializable()> Public Class tExitPlayer
        Public Parent As Server
        Public conninfo As ConnectionInfo
        ''' <summary>
        ''' Asks the remote player application to exit.
        ''' </summary>
        Public Sub Send()
            Try
                conninfo.PlayerApplication.Exit()
            Catch ex As Exception
                If Parent IsNot Nothing Then
                    LogEvent("Error " & ex.Message & " at tExitPlayer " & conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    <Serializable()> Public Class tSynchronizeFolder
        Public Parent As Server
        Public conninfo As ConnectionInfo
        ''' <summary>
        ''' Asks the remote player application to synchronize its folder now.
        ''' </summary>
        Public Sub Send()
            Try
                conninfo.PlayerApplication.SynchronizeNow()
            Catch ex As Exception
                If Parent IsNot Nothing Then
                    LogEvent("Error " & ex.Message & " at tSynchronizeFolder " & conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    <Serializable()> Partial Public Class Player
        ''' <summary>
        ''' Backing fields for a player's settings and state. Fields with an initialiser start from
        ''' those defaults, such as sound enabled at volume 100, a dedicated player program type,
        ''' hourly synchronization and cable TV input. The remaining fields start at their type's
        ''' default.
        ''' </summary>
        Private _DBID As Double
        Private _Name As String
        Private _Description As String
        Private _SoundEnabled As Boolean = True
        Private _SoundVolume As Double = 100
        Private _ProgramType As PlayerProgramType = PlayerProgramType.DedicatedPlayer
        Private _HideRecycleBin As Boolean
        Private _AutoLogon As Boolean = False
        Private _AutoLogonUsername As String = ""
        Private _AutoLogonPassword As String = ""
        Private _MonitorEnergySaveMode As Boolean
        Private _MonitorScreenCapture As PlayerScreenCapture = PlayerScreenCapture.ActiveMonitor
        Private _DisplayMonitor As PlayerDisplayMonitor = PlayerDisplayMonitor.AllMonitors
        Private _PowerPointObjectResize As Boolean = False
        Private _FolderSynchronization As Boolean = False
        Private _RemoteFolder As String = ""
        Private _LocalFolder As String = ""
        Private _SynchronizeSchedule As PlayerSynchronizeSchedule = PlayerSynchronizeSchedule.EveryHour
        Private _SynchronizeAt As Double
        Private _TVInput As Server.TVInput = Server.TVInput.Cable
        Private _FTPUpload As String
        Private _FTPServer As String
        Private _FTPFolder As String
        Private _FTPUsername As String
        Private _FTPPassword As String
        Private _FTPFilename As String
        Private _LogUsage As Boolean = False
        Private _HomeFolder As String
        Private _TempFolder As String
        Private _BackColor As System.Drawing.Color
        Private _Version As String
        Private _ScreenWidth As Integer
        Private _ScreenHeight As Integer
        Private _LogFileFolder As String
        Private _StorageFolder As String
        Private _OperatingSystem As String
        Private _ExcludeFromMaintenance As Boolean
        Private _PlaylistSendSignals As Boolean
        Private _PlaylistSignalCOMPort As String
        Private _PlaylistSignalBegin As String
        Private _PlaylistSignalEnd As String
        Private _PlaylistSignalSource As String
        Private _PlaylistSignalWait As Double
        Private _CurrentPlaylistName As String
        Private _CurrentPlaylistFilename As String
        Private _CurrentPlaylistSequence As String
        Private _NextPlaylistName As String
        Private _NextPlaylistAt As DateTime

        ''' <summary>
        ''' DBID, Name and Description implement the IServer.Player members. The playlist properties
        ''' below are plain class members.
        ''' </summary>
        Public Property DBID As Double Implements IServer.Player.DBID
            Get
                Return _DBID
            End Get
            Set(value As Double)
                _DBID = value
            End Set
        End Property

        Public Property Name As String Implements IServer.Player.Name
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property

        Public Property Description As String Implements IServer.Player.Description
            Get
                Return _Description
            End Get
            Set(value As String)
                _Description = value
            End Set
        End Property

        ''' <summary>
        ''' CurrentPlaylist reads and writes _CurrentPlaylistName; the property name and field name
        ''' differ.
        ''' </summary>
        Public Property CurrentPlaylist As String
            Get
                Return _CurrentPlaylistName
            End Get
            Set(value As String)
                _CurrentPlaylistName = value
            End Set
        End Property

        Public Property CurrentPlaylistFilename As String
            Get
                Return _CurrentPlaylistFilename
            End Get
            Set(value As String)
                _CurrentPlaylistFilename = value
            End Set
        End Property

        Public Property CurrentPlaylistSequence As String
            Get
                Return _CurrentPlaylistSequence
            End Get
            Set(value As String)
                _CurrentPlaylistSequence = value
            End Set
        End Property

        ''' <summary>
        ''' NextPlaylist reads and writes _NextPlaylistName. The paired _NextPlaylistAt time has no
        ''' property here.
        ''' </summary>
        Public Property NextPlaylist As String
            Get
                Return _NextPlaylistName
            End Get
            Set(value As String)
                _NextPlaylistName = value
            End Set
        End Property

    End Class
End Class
