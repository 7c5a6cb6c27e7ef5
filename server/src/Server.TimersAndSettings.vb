' Three timer handlers carry out the server's periodic duties. The first drops clients whose last
' alive signal is too old and sweeps the thumbnail temp folder, the second broadcasts the current
' time to players about once an hour, and the third archives and purges old assignment and usage
' data once a day. Each handler restarts its own timer in a Finally block, so a failure in the
' work does not end the cycle. Settings come from a SortedList cache built from tblsettings on the
' first read. A save writes the row, notifies listeners and then drops the cache, so the next read
' reloads the whole table. The archive handler reads its options through that same cache.
Imports System.IO
Imports System.Threading
Imports System.Data.OleDb
Imports ValneRio.Library

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer


    ''' <summary>
    ''' Connection sweep. It enumerates a clone of _alivetimestamps so that entries can be removed
    ''' from the original during the loop, since removing from the table being enumerated would
    ''' break the enumerator. The whole sweep, including the thumbnail check, runs under the
    ''' _alivetimestamps lock.
    ''' </summary>
    Private Sub _tmrConnections_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrConnections.Elapsed
        Try
            Dim ht As Hashtable
            Dim path As String

            Try

                SyncLock _alivetimestamps
                    ht = CType(_alivetimestamps.Clone, Hashtable)

                    'Check last alive timestamps
                    If ht.Count > 0 Then
                        ' One timestamp is captured for the whole pass, so every entry is judged
                        ' against the same moment.
                        Dim time As Date = Date.UtcNow

                        Dim enumerator As IEnumerator = ht.GetEnumerator
                        While enumerator.MoveNext
                            ' Any exception for one entry, such as a dead time setting that cannot
                            ' be converted, is swallowed here. That entry stays in place and the
                            ' remaining entries are still checked.
                            Try
                                Dim lastAlive As Date = CType(enumerator.Current.value, Date)
                                Dim deadtime As Double = CDbl(GetSetting("*", "Player Dead"))

                                ' The grace period is the dead time plus one timer period plus 5
                                ' seconds. For example, a dead time of 60 with a timer interval of
                                ' 30000 ms gives 60 + 30 + 5 = 95 seconds of silence before
                                ' removal.
                                If lastAlive.AddSeconds(deadtime + _tmrConnections.Interval / 1000 + 5) < time Then

                                    ' A key may belong to any of the three application lists. Each
                                    ' list is checked and cleaned under its own lock, nested
                                    ' inside the _alivetimestamps lock.
                                    _alivetimestamps.Remove(enumerator.Current.key)

                                    SyncLock _schedulerapplications
                                        If _schedulerapplications.Contains(enumerator.Current.key) Then
                                            Dim ci As ConnectionInfo = CType(_schedulerapplications(enumerator.Current.key), ConnectionInfo)
                                            _schedulerapplications.Remove(enumerator.Current.key)
                                            LogEvent("Scheduler " + ci.Name + " removed from list due to inactivity.", EventLogEntryType.Information, False, Nothing)
                                        End If
                                    End SyncLock
                                    SyncLock _playerapplications
                                        If _playerapplications.Contains(enumerator.Current.key) Then
                                            Dim ci As ConnectionInfo = CType(_playerapplications(enumerator.Current.key), ConnectionInfo)
                                            _playerapplications.Remove(enumerator.Current.key)
                                            ' Only the player removal is logged with the True flag
                                            ' and Me, and it also reports the last alive time in
                                            ' local time.
                                            LogEvent("Player " + ci.Name + " removed from list due to inactivity. " +
                                                    "Last alive signal: " + lastAlive.ToLocalTime.ToString + ". ", EventLogEntryType.Information, True, Me)
                                        End If
                                    End SyncLock
                                    SyncLock _sdkapplications
                                        If _sdkapplications.Contains(enumerator.Current.key) Then
                                            Dim ci As ConnectionInfo = CType(_sdkapplications(enumerator.Current.key), ConnectionInfo)
                                            _sdkapplications.Remove(enumerator.Current.key)
                                            LogEvent("SDK " + ci.Name + " removed from list due to inactivity.", EventLogEntryType.Information, False, Nothing)
                                        End If
                                    End SyncLock
                                End If
                            Catch
                            End Try
                        End While
                    End If

                    ' The thumbnail folder lives under the user temp directory. It is checked on
                    ' every tick, but only if the folder exists, and still inside the
                    ' _alivetimestamps lock.
                    path = My.Computer.FileSystem.SpecialDirectories.Temp + "\" + ccProgramCompany + "\" + ccProgramName + "\Thumbnails"
                    If Directory.Exists(path) Then CheckForThumbnailDeletes(_SystemGuid, path, 60)
                End SyncLock

            Catch ex As Exception
                ' Errors here go only to the debug log, not to the event log.
                LogDebug("Connections timer error: " + ex.Message)
            End Try
        Finally
            ' Restarting in Finally keeps the sweep running even after an error.
            _tmrConnections.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Time broadcast. It works on a clone of the player list, so changes to the list during the
    ''' broadcast do not affect this pass.
    ''' </summary>
    Private Sub _tmrCurrentTime_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrCurrentTime.Elapsed
        Try

            Try
                Dim ci As ConnectionInfo

                Dim ht As Hashtable = CType(_playerapplications.Clone, Hashtable)

                If ht.Count > 0 Then

                    LogDebug("Broadcasting current time to players")

                    Dim enumerator As IEnumerator = ht.GetEnumerator
                    While enumerator.MoveNext

                        ci = CType(enumerator.Current.value, ConnectionInfo)

                        ' Each player has its own Try, so one failed send is logged and the
                        ' remaining players are still served.
                        Try
                            ' A player whose name equals this computer's name, ignoring case, gets
                            ' no time broadcast.
                            If ci.Name.ToLower <> My.Computer.Name.ToLower Then
                                LogDebug("Broadcasting current time to player " + ci.Name)
                                SendCurrentTime(ci.Name)
                            End If
                        Catch ex As Exception
                            LogEvent("Broadcasting current time to player " + ci.Name + " failed. " + ex.Message, EventLogEntryType.Error, False, Me)
                        End Try
                    End While
                    LogDebug("Broadcast done")
                End If

            Catch ex As Exception
                ' Only the message is carried to the outer handler, which logs it as a timer
                ' broadcast error.
                Throw New Exception(ex.Message)
            End Try
        Catch ex As Exception
            LogEvent("Timer broadcast error: " + ex.Message, EventLogEntryType.Error, False, Me)
        Finally
            'Sleep for 5 minutes after broadcast
            Thread.Sleep(1000 * 5 * 60)
            ' This runs after the five-minute sleep above, which holds this timer thread whether
            ' or not the broadcast failed. The interval then runs to one second past the next
            ' whole hour. For example, at 10:05:20 it is (60-5)*60*1000 - 20*1000 + 1000 =
            ' 3,281,000 ms, so the next broadcast is at 11:00:01.
            Dim dt As Date = Now
            'Set the new interval to the next hour
            _tmrCurrentTime.Interval = 1000 * (60 - dt.Minute) * 60 - 1000 * dt.Second + 1000 'Extra second to avoid precision issues
            ' The timer is started only after the interval is set, so the next elapse uses the
            ' hour-aligned value.
            _tmrCurrentTime.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Daily archive. The next run is computed from the previous scheduled time, not from Now, so
    ''' the schedule stays fixed to the same time of day even when a tick arrives late.
    ''' </summary>
    Private Sub _tmrArchive_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrArchive.Elapsed
        Try
            If NextArchive < Now Then
                Dim tmptime As Date = NextArchive.AddDays(1)
                Try
                    ' These reads go through the public overload, so they throw unless _SystemGuid
                    ' passes LoggedOn. The throw is caught below and logged as a timer archive
                    ' error.
                    Dim ArchiveAction As String = GetSetting(_SystemGuid, "Archive Action")
                    Dim ArchiveValue As String = GetSetting(_SystemGuid, "Archive Value")
                    Dim archivePurgeDays As String = GetSetting(_SystemGuid, "Archive Permanent Delete")
                    Dim usagePurgeDays As String = GetSetting(_SystemGuid, "Usage Permanent Delete")
                    ' Action "1" deletes expired assignments and "2" moves them to the archive
                    ' table. Any other action, or a missing or non-numeric day count, skips this
                    ' step, while the purge steps below still run.
                    If ArchiveAction IsNot Nothing AndAlso (ArchiveAction = "1" Or ArchiveAction = "2") AndAlso ArchiveValue IsNot Nothing AndAlso IsNumeric(ArchiveValue) Then
                        LogEvent("Archiving old information", EventLogEntryType.Information, False, Me)
                        Select Case ArchiveAction
                            Case "1"
                                ArchiveDeleteData(CDbl(ArchiveValue))
                            Case "2"
                                ArchiveMoveData(CDbl(ArchiveValue))
                        End Select
                        LogEvent("Archive done", EventLogEntryType.Information, False, Me)
                    End If
                    ' Archived rows are purged in batches of up to 100. The loop repeats until a
                    ' call deletes nothing. As with usage data below, only a positive day count
                    ' purges: an unset or zero one keeps the archive.
                    If CDbl(archivePurgeDays) > 0 Then
                        ' The loop body is empty: each evaluation of the Until condition deletes
                        ' one batch.
                        Do
                        Loop Until DeleteArchivedData(CDbl(archivePurgeDays)) = 0
                    End If
                    ' Usage data is purged only for a positive day count.
                    If CDbl(usagePurgeDays) > 0 Then DeleteUsageData(CDbl(usagePurgeDays))
                Catch ex As Exception
                    ' Rethrowing skips the NextArchive update, so the archive is retried on the
                    ' next tick.
                    Throw New Exception(ex.Message)
                End Try
                ' This is reached only when every archive and purge step succeeded.
                NextArchive = tmptime
            End If

        Catch ex As Exception
            LogEvent("Timer archive error: " + ex.Message, EventLogEntryType.Error, False, Me)
        Finally
            ' The timer restarts whether or not the archive ran or failed.
            _tmrArchive.Start()
        End Try
    End Sub

    ''' <summary>
    ''' Remote entry point. It checks the caller's log-on and then reads the shared settings under
    ''' site "*".
    ''' </summary>
    Public Function GetSetting(ConnectionID As System.Guid, Name As String) As String Implements IServer.GetSetting
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            Return GetSetting("*", Name)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Applies the same log-on check as GetSetting before writing the shared setting.
    ''' </summary>
    Private Sub SaveSetting(ConnectionID As System.Guid, Name As String, Value As String) Implements IServer.SaveSetting
        Try
            If Not LoggedOn(ConnectionID) Then Throw New Exception("You are not logged on.")

            SaveSetting("*", Name, Value)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when there is no connection string, when the name is empty or when the name
    ''' is not in the table. The Site argument plays no part in the lookup, because all settings
    ''' share one table keyed by name.
    ''' </summary>
    Private Function GetSetting(Site As String, Name As String) As String
        Dim dt As DataTable
        Try
            If _DatabaseConnstr = "" Then Return Nothing
            If Name Is Nothing OrElse Name.Length = 0 Then Return Nothing
            ' All settings are loaded once into the cache. Nothing means not loaded yet. The cache
            ' is taken once, and a new one is filled before it is put in place, so a save that
            ' drops it meanwhile or a failed read leaves no empty or half-filled cache behind.
            Dim htSettings As SortedList = _htSettings
            If htSettings Is Nothing Then
                htSettings = New SortedList
                SyncLock htSettings
                    ' All rows are loaded in name order.
                    dt = Database.GetDataText(_DatabaseConnstr, "tblsettings", "select * from tblsettings order by name")
                    'Add all available settings to container
                    For Each dr As DataRow In dt.Rows
                        ' If a name appears twice, the first row wins. Appending "" turns a DBNull
                        ' value into an empty string.
                        If Not htSettings.Contains(dr("Name")) Then htSettings.Add(dr("Name"), dr("Value") & "")
                    Next
                    dt.Dispose()
                End SyncLock
                ' The cache is published only after it is completely filled, so other readers
                ' never see a partial list.
                _htSettings = htSettings
            End If
            If htSettings Is Nothing Then Return Nothing
            If htSettings.Contains(Name) Then
                Return htSettings(Name)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            LogEvent("GetSetting: " + ex.Message, EventLogEntryType.Error, False, Me)
            ' The error is logged here and then rethrown with only its message, so callers such as
            ' the timers also see it fail.
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Upsert of one setting. It fetches the row by name with a parameterized query, inserts it if
    ''' missing, and updates it only when the value differs. An unchanged value causes no write, no
    ''' notification and no cache drop.
    ''' </summary>
    Private Sub SaveSetting(Site As String, Name As String, Value As String)
        Dim dt As DataTable
        Dim dr As DataRow
        Dim cmd As OleDbCommand
        Dim da As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder
        Dim DataChanged As Boolean
        Try

            If Name Is Nothing OrElse Name.Length = 0 Then Exit Sub

            cmd = New OleDbCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT * FROM TblSettings WHERE Name=?"
            cmd.Parameters.AddWithValue("Name", Name)
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(da)
            ' The command builder generates the insert and update for da.Update. The brackets
            ' quote the table and column names it writes.
            With cb
                .QuotePrefix = "["
                .QuoteSuffix = "]"
            End With
            dt = New DataTable
            da.Fill(dt)
            If dt.Rows.Count = 0 Then
                'Add new
                dr = dt.NewRow
                dr("Name") = If(Name, "")
                dr("Value") = If(Value, "")
                dt.Rows.Add(dr)
                DataChanged = True
            Else
                dr = dt.Rows(0)
                ' Appending "" lets a DBNull stored value compare equal to an empty or Nothing new
                ' value.
                If dr("Value") & "" <> If(Value, "") Then
                    dr("Value") = If(Value, "")
                    DataChanged = True
                End If
            End If
            If DataChanged Then
                If _htSettings IsNot Nothing Then
                    If Not _htSettings.Contains(dr("Name")) Then
                        _htSettings.Add(dr("Name"), dr("Value") & "")
                    Else
                        _htSettings(Name) = Value
                    End If
                End If
                ' The row is written after the cache is touched but before listeners are told, so
                ' a failed write throws before any notification goes out.
                da.Update(dt)
                ' Listeners receive the value as passed, which may be Nothing, even though the
                ' database holds "" in that case.
                _notify.ServerSettingEvent(Me, Name, Value)
                ' Dropping the cache forces the next GetSetting to reload the whole table, which
                ' also picks up the changed row.
                If _htSettings IsNot Nothing Then
                    SyncLock _htSettings
                        _htSettings = Nothing
                    End SyncLock
                End If
            End If
            cmd.Connection.Close()
            cmd.Connection.Dispose()

            ' This name triggers a reload of the mapped drives after every save, including when
            ' the value did not change.
            If Name = "Mapped Network Drive Z" Then
                LoadMappedDrives()
            End If
        Catch ex As Exception
            LogEvent("SaveSetting: " + ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
            ' Each disposal has its own Try, so a failure in one does not skip the rest or hide
            ' the original exception.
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

    ''' <summary>
    ''' Deletes every assignment whose DateTo is earlier than today minus value days. For example,
    ''' with value 30, an assignment that ended 31 days ago is removed, while one whose DateTo is
    ''' exactly 30 days ago at midnight is kept, because the test is strictly less than.
    ''' </summary>
    Private Sub ArchiveDeleteData(value As Double)
        Dim allAssignments As Collection
        Try
            allAssignments = Assignments(_SystemGuid)
            For Each assignment As Assignment In allAssignments
                If assignment.DateTo < Today.AddDays(-value) Then
                    DeleteAssignment(_SystemGuid, assignment)
                End If
            Next
        Catch ex As Exception
            LogEvent("ArchiveDeleteData: " + ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies each expired assignment into tblArchivedAssignments and then deletes the live row.
    ''' The cutoff is the same as in ArchiveDeleteData.
    ''' </summary>
    Private Sub ArchiveMoveData(value As Double)
        Dim allAssignments As Collection = Assignments(_SystemGuid)
        Dim dt As DataTable
        Dim dr As DataRow
        Dim cmd As OleDbCommand
        Dim da As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder
        Dim tmpdate As Date

        Try
            For Each assignment As Assignment In allAssignments
                If assignment.DateTo < Today.AddDays(-value) Then
                    Dim tmpGroupID, tmpPlayerID, tmpPlaylistID As Double
                    ' Group, player and playlist names are resolved to database IDs, and -1 is
                    ' stored as DBNull. An empty playlist is set to -1 without a lookup.
                    tmpGroupID = GetGroupID(assignment.Group)
                    tmpPlayerID = GetPlayerID(assignment.Player)
                    tmpPlaylistID = -1
                    If If(assignment.Playlist, "") <> "" Then tmpPlaylistID = GetPlaylistID(assignment.Playlist)
                    ' Each assignment gets a new connection, adapter and table. The whole archive
                    ' table is loaded only so that the builder can insert one row.
                    cmd = New OleDbCommand
                    cmd.CommandType = CommandType.TableDirect
                    cmd.CommandText = "tblArchivedAssignments"
                    cmd.Connection = New OleDbConnection(_DatabaseConnstr)
                    da = New OleDbDataAdapter(cmd)
                    cb = New OleDbCommandBuilder(da)
                    With cb
                        .QuotePrefix = "["
                        .QuoteSuffix = "]"
                    End With
                    dt = New DataTable
                    da.Fill(dt)
                    dr = dt.NewRow
                    ' The archived row keeps the assignment's original database ID.
                    dr("ID") = assignment.DBID
                    If tmpGroupID = -1 Then dr("GroupID") = DBNull.Value Else dr("GroupID") = tmpGroupID
                    If tmpPlayerID = -1 Then dr("PlayerID") = DBNull.Value Else dr("PlayerID") = tmpPlayerID
                    If tmpPlaylistID = -1 Then dr("PlaylistID") = DBNull.Value Else dr("PlaylistID") = tmpPlaylistID
                    dr("Type") = assignment.Type
                    dr("Priority") = assignment.Priority
                    dr("DateFrom") = assignment.DateFrom
                    dr("DateTo") = assignment.DateTo
                    ' The TimeSpan is stored as a time on the minimum date, keeping only hours,
                    ' minutes and seconds. For example, 08:30:15 becomes the minimum date at
                    ' 08:30:15, and any days or milliseconds are dropped.
                    tmpdate = Date.MinValue : tmpdate = tmpdate.AddHours(assignment.TimeFrom.Hours) : tmpdate = tmpdate.AddMinutes(assignment.TimeFrom.Minutes) : tmpdate = tmpdate.AddSeconds(assignment.TimeFrom.Seconds)
                    dr("TimeFrom") = tmpdate
                    tmpdate = Date.MinValue : tmpdate = tmpdate.AddHours(assignment.TimeTo.Hours) : tmpdate = tmpdate.AddMinutes(assignment.TimeTo.Minutes) : tmpdate = tmpdate.AddSeconds(assignment.TimeTo.Seconds)
                    dr("TimeTo") = tmpdate
                    dr("Mondays") = assignment.Mondays
                    dr("Tuesdays") = assignment.Tuesdays
                    dr("Wednesdays") = assignment.Wednesdays
                    dr("Thursdays") = assignment.Thursdays
                    dr("Fridays") = assignment.Fridays
                    dr("Saturdays") = assignment.Saturdays
                    dr("Sundays") = assignment.Sundays
                    dr("TVMode") = assignment.TVMode
                    dr("TVLeft") = assignment.TVLeft
                    dr("TVTop") = assignment.TVTop
                    dr("TVWidth") = assignment.TVWidth
                    dr("TVHeight") = assignment.TVHeight
                    dr("TVChannel") = assignment.TVChannel
                    dr("MMSMode") = assignment.MMSMode
                    dr("MMSLeft") = assignment.MMSLeft
                    dr("MMSTop") = assignment.MMSTop
                    dr("MMSWidth") = assignment.MMSWidth
                    dr("MMSHeight") = assignment.MMSHeight
                    dr("MMSChannel") = assignment.MMSChannel
                    dt.Rows.Add(dr)
                    ' The insert is written before the live row is deleted. If the insert fails,
                    ' the assignment stays live; if the delete fails, the row exists in both
                    ' tables.
                    da.Update(dt)
                    LogEvent("Assignment " & assignment.DBID & " archived", EventLogEntryType.Information, False, Me)

                    'Delete assignment from the database
                    DeleteAssignment(_SystemGuid, assignment)
                End If
            Next

        Catch ex As Exception
            LogEvent("ArchiveMoveData: " + ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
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

    ''' <summary>
    ''' Loads the whole archive table and marks at most 100 rows older than the cutoff for deletion.
    ''' It writes them in one Update and returns how many it marked. For example, 250 old rows take
    ''' four calls that return 100, 100, 50 and 0, and the zero ends the caller's loop.
    ''' </summary>
    Private Function DeleteArchivedData(value As Double) As Double
        Dim dt As DataTable
        Dim dr As DataRow
        Dim cmd As OleDbCommand
        Dim da As OleDbDataAdapter
        Dim cb As OleDbCommandBuilder
        Dim count As Double = 0
        Try
            cmd = New OleDbCommand
            cmd.CommandType = CommandType.TableDirect
            cmd.CommandText = "tblArchivedAssignments"
            cmd.Connection = New OleDbConnection(_DatabaseConnstr)
            da = New OleDbDataAdapter(cmd)
            cb = New OleDbCommandBuilder(da)
            With cb
                .QuotePrefix = "["
                .QuoteSuffix = "]"
            End With
            dt = New DataTable
            da.Fill(dt)
            For Each dr In dt.Rows
                If dr("DateTo") < Today.AddDays(-value) Then
                    dr.Delete()
                    count += 1
                    ' The batch limit caps how many rows a single Update deletes.
                    If count >= 100 Then Exit For
                End If
            Next
            da.Update(dt)

            Return count
        Catch ex As Exception
            LogEvent("DeleteArchivedDate: " + ex.Message, EventLogEntryType.Error, False, Me)
            Throw New Exception(ex.Message)
        Finally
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
    End Function

End Class
