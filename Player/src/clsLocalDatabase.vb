' Keeps the player's schedule data in memory as Collections of server objects, saves the current
' player and five of those Collections to an XML DataSet file, and works out which playlist, video
' signal, ticker or stream should run now and next. The constructor loads the file, or creates it.
' The Collection properties must be filled before SaveLocalDb or any schedule query, since both
' read them under SyncLock. A query flows from GetPlaylists, which picks this player's assignments
' directly and through its groups, to GeneratePlaylistRecords, which expands them into dated rows,
' then into a minute-by-minute TimeLine filled in priority order, which ToDataTable folds back
' into intervals that GetPlaylist selects from by the current time. RefreshPlaylists caches the
' results per assignment type in two arrays, and UpdateServerPlaylistInfo reports the video ones
' to the server.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.IO
Imports System.Xml
Imports ValneRio.iPoint.Server

Public Class clsLocalDatabase
    ''' <summary>
    ''' The in-memory copy of the XML file; CreateLocalDb creates its tables, and LoadLocalDb and
    ''' SaveLocalDb fill them through ReadXml.
    ''' </summary>
    Dim _localdb As DataSet
    ''' <summary>
    ''' Full path of the XML file; it is empty until SetFileName fills it, and after that it is
    ''' never changed for this instance.
    ''' </summary>
    Dim _localfile As String
    ''' <summary>
    ''' Each Collection field is replaced wholesale by its property setter and keyed by the item's
    ''' DBID as a string; the same object is the SyncLock target for readers.
    ''' </summary>
    Dim _groups As Collection
    Dim _groupplayers As Collection
    Dim _playlists As Collection
    Dim _playlistitems As Collection
    ''' <summary>
    ''' Tickers, text messages and their assignments are held here, but SaveLocalDb writes no table
    ''' for them; the tickers feed GetTickerID and GetServerTicker.
    ''' </summary>
    Dim _tickers As Collection
    Dim _textmessages As Collection
    Dim _textmessageassignments As Collection
    Dim _assignments As Collection

    Public Sub New()
        MyBase.New()
        ' Loading here creates the file with its schema on first use; an exception from
        ' LoadLocalDb propagates out of New.
        LoadLocalDb()

    End Sub
#Region "DataSet Persist Methods"
    Private Sub SetFileName()

        ' Builds the path only once: the parent of the per-user application data folder, since
        ' Path.GetDirectoryName drops the last segment, followed by ccProgramName and " local
        ' database.xml".
        If _localfile = "" Then
            _localfile = Path.GetDirectoryName(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData) & "\" & ccProgramName & " local database.xml"
            ' The log call is guarded so that a myLogging of Nothing does not throw.
            If Not (myLogging Is Nothing) Then myLogging.LogDebug("Local Database Filename: " & _localfile)
        End If
    End Sub

    ''' <summary>
    ''' When no file exists, CreateLocalDb first adds the tables to _localdb and writes them as a
    ''' schema-only file, so the ReadXml that follows reads back into tables that already have typed
    ''' columns.
    ''' </summary>
    Public Sub LoadLocalDb()

        Try
            If Not (myLogging Is Nothing) Then myLogging.LogDebug("LoadLocalDb ")
            SetFileName()
            If _localdb Is Nothing Then
                _localdb = New DataSet
            End If

            If Not File.Exists(_localfile) Then
                CreateLocalDb()
            End If
            ' A file that exists but cannot be parsed is deleted and rebuilt empty: its saved rows
            ' are lost, but the tables and columns that SaveLocalDb and the copy methods expect
            ' come back.
            Try
                _localdb.ReadXml(_localfile)
            Catch
                If File.Exists(_localfile) Then
                    myLogging.LogDebug("Deleting file (c5): " & _localfile)
                    File.Delete(_localfile)
                End If
                ' The tables a broken read has already made go with it, so the new ones can be added.
                _localdb = New DataSet
                CreateLocalDb()
                _localdb.ReadXml(_localfile)
            End Try
        Catch ex As Exception
            ' Any failure, including one from the second ReadXml, is rethrown as a new Exception
            ' that carries only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites the whole file from memory: each table is emptied and refilled from its source,
    ''' then the DataSet is written with its schema. The Player table gets at most one row, from
    ''' myPlayer.Player; the others get one row for each item in _groups, _groupplayers, _playlists,
    ''' _playlistitems and _assignments.
    ''' </summary>
    Public Sub SaveLocalDb()
        ' saves tables to the table dataset from the myServer collections
        Dim dtb As DataTable
        Dim row As DataRow
        Dim idx As Integer

        If Not (myLogging Is Nothing) Then myLogging.LogDebug("SaveLocalDb ")
        SetFileName()

        If _localdb Is Nothing Then
            _localdb = New DataSet
        End If

        ' As in LoadLocalDb, a missing file is recreated so that ReadXml and the Tables.Item
        ' lookups below find all six tables.
        If Not File.Exists(_localfile) Then
            CreateLocalDb()
        End If
        ' Reading before clearing makes sure the tables exist even when _localdb is new; any rows
        ' it brings in are deleted right after.
        _localdb.ReadXml(_localfile)

        ' Player table
        dtb = _localdb.Tables.Item("Player")
        ' Deleting from the last index down keeps the lower indexes valid while rows go away.
        ' Delete removes a row that was only added and marks any other, and AcceptChanges then
        ' drops the marked ones for good.
        For idx = dtb.Rows.Count - 1 To 0 Step -1
            dtb.Rows.Item(idx).Delete()
        Next
        ' GetChanges returns Nothing when no row was deleted, as for an already empty table, so
        ' AcceptChanges runs only when there is something to commit.
        If Not dtb.GetChanges() Is Nothing Then
            dtb.AcceptChanges()
        End If
        ' With no current player the table stays empty and the saved file has no Player row.
        If Not myPlayer.Player Is Nothing Then
            row = dtb.NewRow()
            CopyPlayerInfo(myPlayer.Player, row)
            dtb.Rows.Add(row)
            dtb.AcceptChanges()
        End If
        dtb = Nothing

        ' groups table
        dtb = _localdb.Tables.Item("Groups")
        ' Same clear-and-refill pattern as the Player table, here with one row per group.
        For idx = dtb.Rows.Count - 1 To 0 Step -1
            dtb.Rows.Item(idx).Delete()
        Next
        If Not dtb.GetChanges() Is Nothing Then
            dtb.AcceptChanges()
        End If

        ' Locks the collection object so that GetPlaylists, which locks the same object, does not
        ' read it while this loop runs.
        SyncLock _groups
            If Not _groups Is Nothing Then
                For Each grp As IPoint.Server.Group In _groups
                    row = dtb.NewRow()
                    CopyGroupInfo(grp, row)
                    dtb.Rows.Add(row)
                Next
                ' Committing the added rows leaves the table with no pending changes before the
                ' next table is handled.
                dtb.AcceptChanges()
            End If
        End SyncLock
        dtb = Nothing

        ' groupsplayers table
        dtb = _localdb.Tables.Item("GroupPlayers")
        ' Group membership rows are rebuilt the same way from _groupplayers.
        For idx = dtb.Rows.Count - 1 To 0 Step -1
            dtb.Rows.Item(idx).Delete()
        Next
        If Not dtb.GetChanges() Is Nothing Then
            dtb.AcceptChanges()
        End If
        SyncLock _groupplayers
            If Not _groupplayers Is Nothing Then
                For Each gp As Server.GroupPlayer In _groupplayers
                    row = dtb.NewRow()
                    CopyGroupPlayerInfo(gp, row)
                    dtb.Rows.Add(row)
                Next
                dtb.AcceptChanges()
            End If
        End SyncLock
        dtb = Nothing

        ' playlists table
        dtb = _localdb.Tables.Item("Playlists")
        ' Playlist rows are rebuilt the same way from _playlists.
        For idx = dtb.Rows.Count - 1 To 0 Step -1
            dtb.Rows.Item(idx).Delete()
        Next
        If Not dtb.GetChanges() Is Nothing Then
            dtb.AcceptChanges()
        End If
        SyncLock _playlists
            If Not _playlists Is Nothing Then
                For Each pl As Server.Playlist In _playlists
                    row = dtb.NewRow()
                    CopyPlaylistInfo(pl, row)
                    dtb.Rows.Add(row)
                Next
                dtb.AcceptChanges()
            End If
        End SyncLock
        dtb = Nothing

        ' playlistItems table
        dtb = _localdb.Tables.Item("PlaylistItems")
        ' Playlist item rows are rebuilt the same way from _playlistitems.
        For idx = dtb.Rows.Count - 1 To 0 Step -1
            dtb.Rows.Item(idx).Delete()
        Next
        If Not dtb.GetChanges() Is Nothing Then
            dtb.AcceptChanges()
        End If
        SyncLock _playlistitems
            If Not _playlistitems Is Nothing Then
                For Each pli As Server.PlaylistItem In _playlistitems
                    row = dtb.NewRow()
                    CopyPlaylistItemInfo(pli, row)
                    dtb.Rows.Add(row)
                Next
                dtb.AcceptChanges()
            End If
        End SyncLock
        dtb = Nothing

        ' assignments table
        dtb = _localdb.Tables.Item("Assignments")
        ' Assignment rows are rebuilt the same way from _assignments; CopyAssignmentInfo fills
        ' every one of the table's columns.
        For idx = dtb.Rows.Count - 1 To 0 Step -1
            dtb.Rows.Item(idx).Delete()
        Next
        If Not dtb.GetChanges() Is Nothing Then
            dtb.AcceptChanges()
        End If
        SyncLock _assignments
            If Not _assignments Is Nothing Then
                For Each asg As Server.Assignment In _assignments
                    row = dtb.NewRow()
                    CopyAssignmentInfo(asg, row)
                    dtb.Rows.Add(row)
                Next
                dtb.AcceptChanges()
            End If
        End SyncLock
        dtb = Nothing
        ' WriteSchema embeds the column types in the file, so the next ReadXml restores Double,
        ' Date and Boolean columns instead of plain text.
        _localdb.WriteXml(_localfile, XmlWriteMode.WriteSchema)

    End Sub

    ''' <summary>
    ''' Adds the six tables with their typed columns to _localdb and writes them out as a file with
    ''' a schema and no rows. IDs and numeric codes are stored as Double. GroupPlayers and
    ''' Assignments link groups, players and playlists by name, while PlaylistItems links to its
    ''' playlist by PlaylistID. Adding a table whose name is already in the DataSet throws, so this
    ''' runs only on a DataSet that lacks these tables.
    ''' </summary>
    Private Sub CreateLocalDb()
        Dim dtb As DataTable

        dtb = New DataTable("Player")
        With dtb
            .Columns.Add("ID", GetType(Double))
            .Columns.Add("Name", GetType(String))
        End With
        _localdb.Tables.Add(dtb)

        dtb = New DataTable("Groups")
        With dtb
            .Columns.Add("ID", GetType(Double))
            .Columns.Add("Name", GetType(String))
        End With
        _localdb.Tables.Add(dtb)

        dtb = New DataTable("GroupPlayers")
        With dtb
            .Columns.Add("ID", GetType(Double))
            .Columns.Add("Group", GetType(String))
            .Columns.Add("Player", GetType(String))
        End With
        _localdb.Tables.Add(dtb)

        dtb = New DataTable("Playlists")
        With dtb
            .Columns.Add("ID", GetType(Double))
            .Columns.Add("Name", GetType(String))
            .Columns.Add("Type", GetType(Double))
            .Columns.Add("Selection", GetType(Double))
            .Columns.Add("FolderFiles", GetType(Double))
        End With
        _localdb.Tables.Add(dtb)

        dtb = New DataTable("PlaylistItems")
        With dtb
            .Columns.Add("ID", GetType(Double))
            .Columns.Add("PlaylistID", GetType(Double))
            .Columns.Add("Sequence", GetType(Double))
            .Columns.Add("Folder", GetType(String))
            .Columns.Add("Filename", GetType(String))
        End With
        _localdb.Tables.Add(dtb)

        dtb = New DataTable("Assignments")
        With dtb
            .Columns.Add("ID", GetType(Double))
            .Columns.Add("Group", GetType(String))
            .Columns.Add("Player", GetType(String))
            .Columns.Add("Playlist", GetType(String))
            .Columns.Add("Priority", GetType(Double))
            ' DateFrom and DateTo hold calendar dates; TimeFrom and TimeTo hold a time of day that
            ' CopyAssignmentInfo writes as text.
            .Columns.Add("DateFrom", GetType(Date))
            .Columns.Add("DateTo", GetType(Date))
            .Columns.Add("TimeFrom", GetType(Date))
            .Columns.Add("TimeTo", GetType(Date))
            ' The seven weekday flags choose the days on which GeneratePlaylistRecords expands an
            ' assignment.
            .Columns.Add("Mondays", GetType(Boolean))
            .Columns.Add("Tuesdays", GetType(Boolean))
            .Columns.Add("Wednesdays", GetType(Boolean))
            .Columns.Add("Thursdays", GetType(Boolean))
            .Columns.Add("Fridays", GetType(Boolean))
            .Columns.Add("Saturdays", GetType(Boolean))
            .Columns.Add("Sundays", GetType(Boolean))
        End With
        _localdb.Tables.Add(dtb)

        _localdb.WriteXml(_localfile, XmlWriteMode.WriteSchema)

    End Sub

    ''' <summary>
    ''' The getter returns the live collection, not a copy. The setter builds a new Collection keyed
    ''' by CStr(DBID). Two groups with the same DBID make Add throw an ArgumentException part way
    ''' through, leaving _groups partly filled, and a Value of Nothing makes the For Each throw.
    ''' </summary>
    Public Property Groups() As Collection
        Get
            Return _groups
        End Get
        Set(ByVal Value As Collection)
            _groups = New Collection
            SyncLock _groups
                For Each grp As IPoint.Server.Group In Value
                    _groups.Add(grp, CStr(grp.DBID))
                Next
            End SyncLock
        End Set
    End Property
    ''' <summary>
    ''' Group memberships, set the same way; GetPlaylists matches them to groups by name and to this
    ''' player by exact, case-sensitive name.
    ''' </summary>
    Public Property GroupPlayers() As Collection
        Get
            Return _groupplayers
        End Get
        Set(ByVal Value As Collection)
            _groupplayers = New Collection
            SyncLock _groupplayers
                For Each gp As Server.GroupPlayer In Value
                    _groupplayers.Add(gp, CStr(gp.DBID))
                Next
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Playlists, set the same way; GetPlaylistID searches them by name and GetServerPlaylist by
    ''' DBID.
    ''' </summary>
    Public Property Playlists() As Collection
        Get
            Return _playlists
        End Get
        Set(ByVal Value As Collection)
            _playlists = New Collection
            SyncLock _playlists
                For Each pl As IPoint.Server.Playlist In Value
                    _playlists.Add(pl, CStr(pl.DBID))
                Next
            End SyncLock

        End Set
    End Property

    ''' <summary>
    ''' Playlist items, set the same way; SaveLocalDb writes them to the PlaylistItems table.
    ''' </summary>
    Public Property PlaylistItems() As Collection
        Get
            Return _playlistitems
        End Get
        Set(ByVal Value As Collection)
            _playlistitems = New Collection
            SyncLock _playlistitems
                For Each item As Server.PlaylistItem In Value
                    _playlistitems.Add(item, CStr(item.DBID))
                Next
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Tickers, set the same way; GetTickerID and GetServerTicker search them by name and by DBID.
    ''' </summary>
    Public Property Tickers() As Collection
        Get
            Return _tickers
        End Get
        Set(ByVal Value As Collection)
            _tickers = New Collection
            SyncLock _tickers
                For Each tk As IPoint.Server.Ticker In Value
                    _tickers.Add(tk, CStr(tk.DBID))
                Next
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Same replace-and-key pattern as Groups, here for text messages.
    ''' </summary>
    Public Property TextMessages() As Collection
        Get
            Return _textmessages
        End Get
        Set(ByVal Value As Collection)
            _textmessages = New Collection
            SyncLock _textmessages
                For Each message As IPoint.Server.TextMessage In Value
                    _textmessages.Add(message, CStr(message.DBID))
                Next
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Same replace-and-key pattern as Groups, here for text message assignments.
    ''' </summary>
    Public Property TextMessageAssignments() As Collection
        Get
            Return _textmessageassignments
        End Get
        Set(ByVal Value As Collection)
            _textmessageassignments = New Collection
            SyncLock _textmessageassignments
                For Each tma As IPoint.Server.TextMessageAssignment In Value
                    _textmessageassignments.Add(tma, CStr(tma.DBID))
                Next
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Assignments, set the same way; they are the input to every schedule query, and GetAssignment
    ''' finds one by DBID.
    ''' </summary>
    Public Property Assignments() As Collection
        Get
            Return _assignments
        End Get
        Set(ByVal Value As Collection)
            _assignments = New Collection
            SyncLock _assignments
                For Each asg As Server.Assignment In Value
                    _assignments.Add(asg, CStr(asg.DBID))
                Next
            End SyncLock
        End Set
    End Property

#End Region
#Region "Data Copy Methods"
    ''' <summary>
    ''' Each copy method fills one DataRow's columns by name from a server object; a name that
    ''' matches no column throws an ArgumentException. Only the row's contents change, so passing
    ''' the row ByRef has no further effect.
    ''' </summary>
    Private Sub CopyPlayerInfo(ByVal plr As IPoint.Server.Player, ByRef dr As DataRow)
        With plr
            dr.Item("ID") = .DBID
            dr.Item("Name") = .Name
        End With
    End Sub
    Private Sub CopyGroupInfo(ByVal grp As IPoint.Server.Group, ByRef dr As DataRow)
        With grp
            dr.Item("ID") = .DBID
            dr.Item("Name") = .Name
        End With
    End Sub
    ''' <summary>
    ''' The membership row stores the group and player names just as the server object gives them.
    ''' </summary>
    Private Sub CopyGroupPlayerInfo(ByVal gp As Server.GroupPlayer, ByRef dr As DataRow)
        With gp
            dr.Item("ID") = .DBID
            dr.Item("Group") = .Group
            dr.Item("Player") = .Player
        End With
    End Sub
    Private Sub CopyPlaylistInfo(ByVal pl As Server.Playlist, ByRef dr As DataRow)
        With pl
            dr.Item("ID") = .DBID
            dr.Item("Name") = .Name
            dr.Item("Type") = .Type
            dr.Item("Selection") = .Selection
            dr.Item("FolderFiles") = .FolderFiles
        End With
    End Sub

    ''' <summary>
    ''' Fills a PlaylistItems row from the item's ID, playlist link, sequence, folder and file name.
    ''' </summary>
    Private Sub CopyPlaylistItemInfo(ByVal pli As IPoint.Server.PlaylistItem, ByRef dr As DataRow)
        With pli
            dr.Item("ID") = .DBID
            dr.Item("PlaylistID") = .PlaylistID
            dr.Item("Sequence") = .Sequence
            dr.Item("Folder") = .Folder
            ' The column is declared as Filename; a DataRow name lookup falls back to a
            ' case-insensitive match when no exact one exists, so FileName still finds it.
            dr.Item("FileName") = .FileName
        End With

    End Sub
    Private Sub CopyAssignmentInfo(ByVal asg As IPoint.Server.Assignment, ByRef dr As DataRow)
        With asg
            dr.Item("ID") = .DBID
            dr.Item("Group") = .Group
            dr.Item("Player") = .Player
            dr.Item("Playlist") = .Playlist
            dr.Item("Priority") = .Priority
            dr.Item("DateFrom") = .DateFrom
            dr.Item("DateTo") = .DateTo
            ' The time of day goes in as its ToString text, and the Date column converts that text
            ' when the value is set.
            dr.Item("TimeFrom") = .TimeFrom.ToString()
            dr.Item("TimeTo") = .TimeTo.ToString()
            dr.Item("Mondays") = .Mondays
            dr.Item("Tuesdays") = .Tuesdays
            dr.Item("Wednesdays") = .Wednesdays
            dr.Item("Thursdays") = .Thursdays
            dr.Item("Fridays") = .Fridays
            dr.Item("Saturdays") = .Saturdays
            dr.Item("Sundays") = .Sundays
        End With
    End Sub
#End Region
#Region "GetCurrentPlaylist Methods"
    ''' <summary>
    ''' A plain carrier that GetPlaylist fills for one assignment type. Only the fields for that
    ''' type are set, so TickerText stays Nothing on a playlist schedule and the TV fields stay 0 on
    ''' a ticker schedule.
    ''' </summary>
    Public Class Schedule
        Public AssignmentID As Double
        Public PlaylistID As Double
        Public TickerID As Double
        Public Name As String
        Public Type As Server.AssignmentType
        Public Priority As Server.PlaylistPriority
        Public TimeFrom As Date
        Public TimeTo As Date
        Public CopyLocal As Boolean
        Public Randomize As Boolean
        Public AdvanceTime As Double
        Public Animation As IPoint.Server.PlaylistImageAnimation
        Public AnimationSpeed As IPoint.Server.PlaylistImageAnimationSpeed
        Public Selection As IPoint.Server.PlaylistSelection
        Public FolderFiles As IPoint.Server.PlaylistFolderFiles
        Public TVMode As IPoint.Server.TVMode
        Public TVLeft As Double
        Public TVTop As Double
        Public TVWidth As Double
        Public TVHeight As Double
        Public TVChannel As Double
        Public MMSMode As IPoint.Server.MMSMode
        Public MMSLeft As Double
        Public MMSTop As Double
        Public MMSWidth As Double
        Public MMSHeight As Double
        Public MMSChannel As String
        Public TickerText As String
        Public TickerBackColor As System.Drawing.Color
        Public TickerFontColor As System.Drawing.Color
        Public TickerFont As String
        Public TickerLocation As IPoint.Server.TickerLocation
        Public TickerSize As Double
        Public TickerSpeed As Double
        Public TickerDirection As IPoint.Server.TickerDirection

        Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Used for log lines: the name, the priority, then the start and end.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Name & " " & Priority.ToString & " " & TimeFrom.ToString & " " & TimeTo.ToString
        End Function
    End Class
    ''' <summary>
    ''' Models one slot per minute. The minutes list maps each minute's Date to ID &amp; Chr(10)
    ''' &amp; Priority, and the value 0 &amp; Chr(10) &amp; 0 marks the minute just after an item
    ''' ends. Items are added highest priority first, the first item to reach a minute keeps it, and
    ''' ToDataTable turns runs of the same ID back into intervals.
    ''' </summary>
    Public Class TimeLine
        Public minutes As SortedList
        ''' <summary>
        ''' MinEntry and MaxEntry start at today's midnight and only widen as AddItem sees earlier
        ''' starts or later ends.
        ''' </summary>
        Public MinEntry As Date
        Public MaxEntry As Date

        Sub New()
            MyBase.New()
            minutes = New SortedList()
            MinEntry = Today
            MaxEntry = Today
        End Sub
        Public Sub AddItem(ByVal ID As String, ByVal Priority As Double, ByVal TimeFrom As DateTime, ByVal TimeTo As DateTime)
            Dim tm As Date
            ' Only the window from 75 minutes before now to 15 minutes after now is kept, so even
            ' an all-day item adds at most about 91 slots. For example, a call at 12:00 for 08:00
            ' to 18:00 fills 10:45 through 12:15 and leaves a marker at 12:16.
            If TimeFrom < Now.AddMinutes(-75) Then TimeFrom = Now.AddMinutes(-75)
            If TimeTo > Now.AddMinutes(15) Then TimeTo = Now.AddMinutes(15)
            ' The walk goes one minute at a time from TimeFrom, so the keys share its seconds; two
            ' items land on the same keys only when their start times have equal seconds.
            tm = TimeFrom
            Do Until tm > TimeTo
                ' An end marker left by an earlier item is removed, so this item can run straight
                ' on from it.
                If minutes.Contains(tm) Then
                    If minutes.Item(tm) = 0 & Chr(10) & 0 Then
                        minutes.Remove(tm)
                    End If
                End If
                ' A minute already held by an earlier item of higher or equal priority stays as it
                ' is; this is what makes the call order decide priority. For example, a Highest
                ' item A on 10:00–10:05 leaves a marker at 10:06. A Lower item B on 10:03–10:10
                ' then leaves 10:03–10:05 to A, takes over the marker at 10:06, holds 10:06–10:10
                ' and puts its own marker at 10:11.
                If Not minutes.Contains(tm) Then
                    minutes.Add(tm, ID & Chr(10) & Priority)
                ElseIf minutes.Item(tm) = "0 & Chr(10) & 0" Then
                    minutes.Remove(tm)
                    minutes.Add(tm, ID & Chr(10) & Priority)
                End If
                tm = tm.AddMinutes(1)
            Loop
            ' After the loop, tm is one minute past TimeTo, and the marker goes there unless that
            ' minute is taken. When TimeFrom is later than TimeTo, no minute is claimed and only
            ' this marker is added, at TimeFrom.
            If Not minutes.Contains(tm) Then minutes.Add(tm, 0 & Chr(10) & 0)
            If TimeFrom < MinEntry Then MinEntry = TimeFrom
            If TimeTo > MaxEntry Then MaxEntry = TimeTo
        End Sub
        ''' <summary>
        ''' The first column's name and type follow the assignment type: the playlist name, the
        ''' AssignmentID, or the ticker name. Any other type gets only the Priority, TimeFrom and
        ''' TimeTo columns.
        ''' </summary>
        Public Function ToDataTable(ByVal type As IPoint.Server.AssignmentType) As DataTable
            Dim dtb As DataTable
            Dim row As DataRow
            Dim firstid, thisid, tmps As String
            Dim firstdt, lastdt As DateTime

            dtb = New DataTable()
            With dtb
                Select Case type
                    Case Server.AssignmentType.VideoPlaylist
                        .Columns.Add("Playlist", GetType(String))
                    Case Server.AssignmentType.AudioPlaylist
                        .Columns.Add("Playlist", GetType(String))
                    Case Server.AssignmentType.VideoSignal
                        .Columns.Add("AssignmentID", GetType(Double))
                    Case Server.AssignmentType.Ticker
                        .Columns.Add("Ticker", GetType(String))
                    Case Server.AssignmentType.StreamingVideo
                        .Columns.Add("AssignmentID", GetType(String))
                End Select

                .Columns.Add("Priority", GetType(Double))
                .Columns.Add("TimeFrom", GetType(Date))
                .Columns.Add("TimeTo", GetType(Date))
            End With

            ' Walks the sorted minutes and starts a new interval each time the ID changes;
            ' priority is not compared. tmps and firstdt hold the first entry of the current run,
            ' and lastdt holds its latest minute.
            If minutes.Count > 0 Then
                Dim dic As IDictionaryEnumerator
                dic = minutes.GetEnumerator
                dic.MoveNext()
                firstdt = dic.Key
                lastdt = firstdt
                tmps = dic.Value
                firstid = tmps.Split(Chr(10))(0)
                Do Until dic.MoveNext() = False
                    thisid = dic.Value
                    thisid = thisid.Split(Chr(10))(0)
                    ' When the ID changes, the finished run becomes a row unless it was a run of
                    ' end markers with ID "0"; its TimeTo is one minute past its last minute. For
                    ' example, A on 10:00–10:05, B on 10:06–10:10 and a marker at 10:11 give the
                    ' rows A 10:00–10:06 and B 10:06–10:11.
                    If firstid <> thisid Then
                        If firstid <> "0" Then
                            row = dtb.NewRow()
                            Select Case type
                                Case Server.AssignmentType.VideoPlaylist
                                    row.Item("Playlist") = tmps.Split(Chr(10))(0)
                                Case Server.AssignmentType.AudioPlaylist
                                    row.Item("Playlist") = tmps.Split(Chr(10))(0)
                                Case Server.AssignmentType.VideoSignal
                                    row.Item("AssignmentID") = tmps.Split(Chr(10))(0)
                                Case Server.AssignmentType.Ticker

                                    row.Item("Ticker") = tmps.Split(Chr(10))(0)
                                Case Server.AssignmentType.StreamingVideo
                                    row.Item("AssignmentID") = tmps.Split(Chr(10))(0)
                            End Select
                            row.Item("Priority") = tmps.Split(Chr(10))(1)
                            row.Item("TimeFrom") = firstdt
                            ' "timeto" finds the TimeTo column through the same case-insensitive
                            ' name lookup.
                            row.Item("timeto") = lastdt.AddMinutes(1)
                            dtb.Rows.Add(row)
                        End If
                        firstdt = dic.Key
                        lastdt = firstdt
                        tmps = dic.Value
                        firstid = tmps.Split(Chr(10))(0)
                    End If
                    lastdt = dic.Key
                Loop
                ' The last run becomes a row unless it is a run of end markers.
                If tmps <> "0" & Chr(10) & "0" Then
                    row = dtb.NewRow()
                    Select Case type
                        Case Server.AssignmentType.VideoPlaylist
                            row.Item("Playlist") = tmps.Split(Chr(10))(0)
                        Case Server.AssignmentType.AudioPlaylist
                            row.Item("Playlist") = tmps.Split(Chr(10))(0)
                        Case Server.AssignmentType.VideoSignal
                            row.Item("AssignmentID") = tmps.Split(Chr(10))(0)
                        Case Server.AssignmentType.Ticker
                            row.Item("Ticker") = tmps.Split(Chr(10))(0)
                        Case Server.AssignmentType.StreamingVideo
                            row.Item("AssignmentID") = tmps.Split(Chr(10))(0)
                    End Select
                    row.Item("Priority") = tmps.Split(Chr(10))(1)
                    row.Item("TimeFrom") = firstdt
                    row.Item("TimeTo") = lastdt.AddMinutes(1)
                    dtb.Rows.Add(row)
                End If
            End If
            Return dtb
        End Function
    End Class

    ''' <summary>
    ''' Both arrays are indexed by the numeric AssignmentType value, which must lie between 0 and 5.
    ''' RefreshPlaylists fills them, and UpdateServerPlaylistInfo reads their VideoPlaylist slots.
    ''' </summary>
    Private _CurrPlaylist(5) As Schedule
    Private _NextPlaylist(5) As Schedule

    ''' <summary>
    ''' The current file name and sequence that UpdateServerPlaylistInfo sends to the server along
    ''' with the playlist names.
    ''' </summary>
    Private _CurrentFileName As String
    Private _CurrentSequence As Double
    ''' <summary>
    ''' Rebuilds the schedule table for the type from scratch on every call, then picks one
    ''' interval: with index 0 the one that covers now, otherwise one that starts later. It returns
    ''' Nothing when GetPlaylists does or when the table is empty, and sched stays Nothing when no
    ''' row matches.
    ''' </summary>
    Private Function GetPlaylist(ByVal type As Server.AssignmentType, ByVal index As Double) As Schedule
        Dim dtb As DataTable
        Dim rows() As DataRow

        dtb = GetPlaylists(type)
        If dtb Is Nothing Then Return Nothing

        Dim pl As Server.Playlist
        Dim tick As Server.Ticker
        Dim asg As Server.Assignment
        Dim sched As Schedule = Nothing

        If AdvancedLogging() And type = Server.AssignmentType.VideoPlaylist Then myLogging.LogDebug("GetPlaylist A1 ")

        If dtb.Rows.Count > 0 Then
            If AdvancedLogging() And type = Server.AssignmentType.VideoPlaylist Then myLogging.LogDebug("GetPlaylist A2 ")
            Dim tm As Date = Now()
            ' Builds a DataTable expression date literal of the form #MM/dd/yyyy HH:mm:ss#.
            ' ToString copies the '#' as it is, and the separators are added as literal strings so
            ' that a culture's own date or time separator cannot replace them.
            Dim sql As String = tm.ToString("#MM") & "/" & tm.ToString("dd") & "/" & tm.ToString("yyyy") & " " & tm.ToString("HH") & ":" & tm.ToString("mm") & ":" & tm.ToString("ss#")
            If index = 0 Then
                Try
                    If AdvancedLogging() And type = Server.AssignmentType.VideoPlaylist Then myLogging.LogDebug("GetPlaylist A3 ")
                    ' Keeps the intervals with TimeFrom <= now <= TimeTo, sorted by ascending
                    ' Priority; row 0 is taken, so when several match, the lowest Priority value
                    ' wins.
                    rows = dtb.Select(sql & " >= TimeFrom AND " & sql & " <= TimeTo", "Priority")
                    If AdvancedLogging() And type = Server.AssignmentType.VideoPlaylist Then myLogging.LogDebug("length " & rows.Length)
                Catch ex As Exception
                    myLogging.LogDebug(ex.Message)
                End Try
            Else
                If AdvancedLogging() And type = Server.AssignmentType.VideoPlaylist Then myLogging.LogDebug("GetPlaylist A4 ")
                Try
                    ' The next interval is the one starting after now with the lowest Priority
                    ' value, not the soonest one. Since the timeline stops 15 minutes ahead, it
                    ' can only start within about that span. index is then reset so that row 0 is
                    ' taken.
                    rows = dtb.Select("TimeFrom > " & sql, "Priority")
                    If AdvancedLogging() And type = Server.AssignmentType.VideoPlaylist Then myLogging.LogDebug("length " & rows.Length)
                Catch ex As Exception
                    myLogging.LogDebug(ex.Message)
                End Try
                index = 0
            End If

            If rows.Length >= 1 Then
                If AdvancedLogging() And type = Server.AssignmentType.VideoPlaylist Then myLogging.LogDebug("GetPlaylist A5 ")
                sched = New Schedule()
                ' Priority is stored as Double, so it is converted to Integer before the cast to
                ' the enum.
                sched.Priority = CType(CType(rows(CInt(index)).Item("Priority"), Integer), IPoint.Server.PlaylistPriority)
                sched.TimeFrom = CType(rows(CInt(index)).Item("TimeFrom"), Date)
                sched.TimeTo = CType(rows(CInt(index)).Item("TimeTo"), Date)
                If AdvancedLogging() And type = Server.AssignmentType.VideoPlaylist Then myLogging.LogDebug("adv getplaylist " & CStr(dtb.Rows.Count) & " " & sched.TimeTo.ToShortTimeString)
                Select Case type
                    Case Server.AssignmentType.VideoPlaylist
                        sched.Type = Server.AssignmentType.VideoPlaylist
                        ' The interval carries the playlist name. GetPlaylistID maps it to the
                        ' first playlist with exactly that name, or to 0, and the playlist's own
                        ' settings are copied only when a playlist with that ID is found.
                        sched.PlaylistID = GetPlaylistID(rows(CInt(index)).Item("Playlist"))
                        pl = GetServerPlaylist(sched.PlaylistID)
                        sched.Name = rows(CInt(index)).Item("Playlist")
                        If Not pl Is Nothing Then
                            sched.CopyLocal = pl.CopyLocal
                            sched.Randomize = pl.Randomize
                            sched.AdvanceTime = pl.AdvanceTime
                            sched.Animation = CType(pl.Animation, Server.PlaylistImageAnimation)
                            sched.AnimationSpeed = CType(pl.AnimationSpeed, Server.PlaylistImageAnimationSpeed)
                            sched.Selection = CType(pl.Selection, Server.PlaylistSelection)
                            sched.FolderFiles = CType(pl.FolderFiles, Server.PlaylistFolderFiles)
                        End If
                    Case Server.AssignmentType.AudioPlaylist
                        sched.Type = Server.AssignmentType.AudioPlaylist
                        sched.PlaylistID = GetPlaylistID(rows(CInt(index)).Item("Playlist"))
                        pl = GetServerPlaylist(sched.PlaylistID)
                        sched.Name = rows(CInt(index)).Item("Playlist")
                        If Not pl Is Nothing Then
                            sched.CopyLocal = pl.CopyLocal
                            sched.Randomize = pl.Randomize
                            sched.AdvanceTime = pl.AdvanceTime
                            sched.Animation = CType(pl.Animation, Server.PlaylistImageAnimation)
                            sched.AnimationSpeed = CType(pl.AnimationSpeed, Server.PlaylistImageAnimationSpeed)
                            sched.Selection = CType(pl.Selection, Server.PlaylistSelection)
                            sched.FolderFiles = CType(pl.FolderFiles, Server.PlaylistFolderFiles)
                        End If
                    Case Server.AssignmentType.VideoSignal
                        sched.Type = Server.AssignmentType.VideoSignal
                        ' For video signals the interval's ID is the assignment's DBID, so the TV
                        ' settings come from the assignment itself.
                        sched.AssignmentID = CType(rows(CInt(index)).Item("AssignmentID"), Double)
                        asg = GetAssignment(sched.AssignmentID)
                        If Not asg Is Nothing Then
                            sched.Name = "Video channel " & CStr(asg.TVChannel)
                            sched.TVMode = asg.TVMode
                            sched.TVLeft = asg.TVLeft
                            sched.TVTop = asg.TVTop
                            sched.TVWidth = asg.TVWidth
                            sched.TVHeight = asg.TVHeight
                            sched.TVChannel = asg.TVChannel
                        End If
                    Case Server.AssignmentType.Ticker
                        sched.Type = Server.AssignmentType.Ticker
                        ' Tickers are found by name like playlists. Their text is fetched only
                        ' when _server is set, and the other settings come from the Ticker object.
                        sched.TickerID = GetTickerID(rows(CInt(index)).Item("Ticker"))
                        tick = GetServerTicker(sched.TickerID)
                        asg = GetAssignment(sched.AssignmentID)
                        sched.Name = rows(CInt(index)).Item("Ticker")
                        If Not tick Is Nothing Then
                            If Not (_server Is Nothing) Then
                                sched.TickerText = _server.TickerText(myServer._clientid, sched.TickerID)
                            End If
                            sched.TickerBackColor = tick.BackColor
                            sched.TickerFontColor = tick.FontColor
                            sched.TickerFont = tick.Font
                            sched.TickerLocation = CType(tick.Location, Server.TickerLocation)
                            sched.TickerSize = CType(tick.Size, Double)
                            sched.TickerSpeed = CType(tick.Speed, Double)
                            sched.TickerDirection = tick.Direction
                        End If
                    Case Server.AssignmentType.StreamingVideo
                        sched.Type = Server.AssignmentType.StreamingVideo
                        sched.AssignmentID = CType(rows(CInt(index)).Item("AssignmentID"), Double)
                        asg = GetAssignment(sched.AssignmentID)
                        ' The ?. operator gives Nothing when no assignment has this ID, so the
                        ' name is then just the prefix.
                        sched.Name = "Streaming video " & asg?.MMSChannel
                        If Not asg Is Nothing Then
                            sched.MMSMode = asg.MMSMode
                            sched.MMSLeft = asg.MMSLeft
                            sched.MMSTop = asg.MMSTop
                            sched.MMSWidth = asg.MMSWidth
                            sched.MMSHeight = asg.MMSHeight
                            sched.MMSChannel = asg.MMSChannel
                        End If
                End Select
            End If
            Return sched
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing until myPlayer.Player, Groups and Assignments are set. Otherwise it returns
    ''' the interval table that TimeLine.ToDataTable builds for the given type, using only
    ''' assignments of that type whose DateTo is today or later.
    ''' </summary>
    Private Function GetPlaylists(ByVal type As Server.AssignmentType) As DataTable
        If myPlayer.Player Is Nothing Then Return Nothing
        If _groups Is Nothing Then Return Nothing
        If _assignments Is Nothing Then Return Nothing

        Dim playerid As Double = myPlayer.Player.DBID
        Dim playername As String = myPlayer.Player.Name
        Dim groupNames As ArrayList
        Dim assignmentList As Collection
        Dim asg As Assignment
        Dim tline As TimeLine
        Dim tempExport As DataTable
        Dim scheduleTable As DataTable

        ' Collects, once each, the names of groups that list this player by exact name and that
        ' also exist in _groups. The locks are taken in the order _groups, then _groupplayers.
        Try
            groupNames = New ArrayList
            SyncLock _groups
                For Each grp As IPoint.Server.Group In _groups
                    SyncLock _groupplayers
                        For Each gp As Server.GroupPlayer In _groupplayers
                            If grp.Name = gp.Group AndAlso gp.Player = playername Then
                                If Not groupNames.Contains(gp.Group) Then
                                    groupNames.Add(gp.Group)
                                End If
                            End If
                        Next
                    End SyncLock
                Next
            End SyncLock
            tline = New TimeLine
            assignmentList = New Collection
            SyncLock _assignments
                ' Direct assignments match the player name ignoring case; assignments with no
                ' player are skipped.
                For Each asg In _assignments
                    If Not asg.Player Is Nothing Then
                        If asg.Player.ToUpper = playername.ToUpper Then
                            If asg.DateTo >= Today() Then
                                If asg.Type = type Then
                                    assignmentList.Add(asg)
                                End If
                            End If
                        End If
                    End If
                Next
            End SyncLock
            ' Group assignments are added after the direct ones, matched by exact group name. An
            ' assignment that names both this player and one of its groups is added twice; the
            ' second copy claims no minute, since AddItem keeps the first owner.
            SyncLock _assignments
                For i As Integer = 1 To _assignments.Count()
                    asg = CType(_assignments(i), Server.Assignment)
                    If groupNames.Contains(asg.Group) Then
                        If asg.DateTo >= Today() Then
                            If asg.Type = type Then
                                assignmentList.Add(asg)
                            End If
                        End If
                    End If
                Next
            End SyncLock
            ' Expands the list into dated rows. The timeline is filled only when at least one row
            ' comes out, but ToDataTable still runs and then returns an empty table with its
            ' columns.
            tempExport = GeneratePlaylistRecords(assignmentList)

            If AdvancedLogging() And type = Server.AssignmentType.VideoPlaylist Then myLogging.LogDebug("GetPlaylists 1")
            If tempExport.Rows.Count > 0 Then
                If AdvancedLogging() And type = Server.AssignmentType.VideoPlaylist Then myLogging.LogDebug("GetPlaylists 2")
                GenerateScheduleRecords(type, tempExport, tline)
            End If
            scheduleTable = tline.ToDataTable(type)
            If AdvancedLogging() And type = Server.AssignmentType.VideoPlaylist Then myLogging.LogDebug("GetPlaylists 3 " & scheduleTable.Rows.Count)
            Return scheduleTable
        Catch ex As Exception
            ' As in LoadLocalDb, the failure is rethrown with only its message.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Expands each assignment into rows with real start and end Date values. An assignment that
    ''' runs from 00:00 to 00:00 on all seven days becomes one row from DateFrom to the day after
    ''' DateTo; any other becomes one row for each matching weekday.
    ''' </summary>
    Private Function GeneratePlaylistRecords(ByVal assignmentList As Collection) As DataTable
        Dim dtb As DataTable
        Dim row As DataRow

        dtb = New DataTable()
        With dtb
            .Columns.Add("AssignmentID", GetType(Double))
            .Columns.Add("Group", GetType(String))
            .Columns.Add("Player", GetType(String))
            .Columns.Add("Playlist", GetType(String))
            .Columns.Add("Ticker", GetType(String))
            .Columns.Add("Type", GetType(Double))
            .Columns.Add("Priority", GetType(Double))
            .Columns.Add("TimeFrom", GetType(Date))
            .Columns.Add("TimeTo", GetType(Date))
        End With
        For Each asg As IPoint.Server.Assignment In assignmentList
            ' special case for all day assignment, all days
            If asg.TimeFrom.Hours = 0 And asg.TimeFrom.Minutes = 0 And asg.TimeFrom.Seconds = 0 And _
            asg.TimeTo.Hours = 0 And asg.TimeTo.Minutes = 0 And asg.TimeTo.Seconds = 0 And _
            asg.Mondays And asg.Tuesdays And asg.Wednesdays And asg.Thursdays And asg.Fridays And asg.Saturdays And asg.Sundays Then
                row = dtb.NewRow()
                row.Item("AssignmentID") = asg.DBID
                row.Item("Group") = asg.Group
                row.Item("Player") = asg.Player
                row.Item("Playlist") = asg.Playlist
                row.Item("Ticker") = asg.Ticker
                row.Item("Type") = asg.Type
                row.Item("Priority") = asg.Priority
                row.Item("TimeFrom") = asg.DateFrom
                row.Item("TimeTo") = asg.DateTo.AddDays(1)
                dtb.Rows.Add(row)
            Else
                Dim dfrom As Date = asg.DateFrom
                Dim dto As Date = asg.DateTo
                ' When a range longer than a day includes now, its end is pulled in to one day
                ' from now, so only a few days are expanded. For example, a range over a whole
                ' year gives rows only from about three days ago up to tomorrow.
                If dto > dfrom.AddDays(1) Then
                    If dfrom < Now() And dto > Now() Then
                        dto = Now().AddDays(1)
                    End If
                End If
                Dim tempdate As Date = asg.DateFrom
                ' Steps forward a day at a time to the first day no earlier than three days ago,
                ' keeping DateFrom's time of day; a DateFrom far in the past costs one pass per
                ' day.
                Do Until tempdate >= Now.AddDays(-3)
                    tempdate = tempdate.AddDays(1)
                Loop
                ' Each day up to dto whose weekday flag is set gives a row; the match tests only
                ' DayOfWeek, so the time part of tempdate plays no role in it.
                Do Until tempdate > dto
                    Dim DayMatch As Boolean = False
                    If asg.Mondays And tempdate.DayOfWeek = DayOfWeek.Monday Then DayMatch = True
                    If asg.Tuesdays And tempdate.DayOfWeek = DayOfWeek.Tuesday Then DayMatch = True
                    If asg.Wednesdays And tempdate.DayOfWeek = DayOfWeek.Wednesday Then DayMatch = True
                    If asg.Thursdays And tempdate.DayOfWeek = DayOfWeek.Thursday Then DayMatch = True
                    If asg.Fridays And tempdate.DayOfWeek = DayOfWeek.Friday Then DayMatch = True
                    If asg.Saturdays And tempdate.DayOfWeek = DayOfWeek.Saturday Then DayMatch = True
                    If asg.Sundays And tempdate.DayOfWeek = DayOfWeek.Sunday Then DayMatch = True
                    If DayMatch Then
                        row = dtb.NewRow()
                        row.Item("AssignmentID") = asg.DBID
                        row.Item("Group") = asg.Group
                        row.Item("Player") = asg.Player
                        row.Item("Playlist") = asg.Playlist
                        row.Item("Ticker") = asg.Ticker
                        row.Item("Type") = asg.Type
                        row.Item("Priority") = asg.Priority
                        ' The day and the time of day are joined as text and converted by the Date
                        ' column. For example, a Monday-only assignment from 08:00 to 12:00 gives,
                        ' for each Monday in range, a row from 08:00 to 12:00 on that day.
                        row.Item("TimeFrom") = tempdate & " " & asg.TimeFrom.ToString
                        row.Item("TimeTo") = tempdate & " " & asg.TimeTo.ToString
                        ' A 00:00 to 00:00 pair on selected days means the whole day, so the end
                        ' moves to the next midnight instead of equalling the start.
                        If asg.TimeFrom = asg.TimeTo And asg.TimeFrom.Hours = 0 And asg.TimeFrom.Minutes = 0 And asg.TimeFrom.Seconds = 0 Then
                            row.Item("TimeTo") = tempdate.AddDays(1)
                        End If
                        dtb.Rows.Add(row)
                    End If
                    tempdate = tempdate.AddDays(1)
                Loop
            End If
        Next

        Return dtb
    End Function

    ''' <summary>
    ''' Feeds the rows into the timeline one priority at a time, from Highest down to Lowest, so
    ''' higher priorities claim minutes first. Video signals and tickers use their single dedicated
    ''' priority, streaming video uses the playlist priorities, and any other type adds nothing.
    ''' </summary>
    Private Sub GenerateScheduleRecords(ByVal type As Server.AssignmentType, ByVal dtRecords As DataTable, ByRef tl As TimeLine)

        Select Case type
            Case Server.AssignmentType.VideoPlaylist
                GenerateScheduleRecordsByPriorityPlaylist(dtRecords, Server.PlaylistPriority.Highest, tl)
                GenerateScheduleRecordsByPriorityPlaylist(dtRecords, Server.PlaylistPriority.Higher, tl)
                GenerateScheduleRecordsByPriorityPlaylist(dtRecords, Server.PlaylistPriority.Medium, tl)
                GenerateScheduleRecordsByPriorityPlaylist(dtRecords, Server.PlaylistPriority.Lower, tl)
                GenerateScheduleRecordsByPriorityPlaylist(dtRecords, Server.PlaylistPriority.Lowest, tl)
            Case Server.AssignmentType.AudioPlaylist
                GenerateScheduleRecordsByPriorityPlaylist(dtRecords, Server.PlaylistPriority.Highest, tl)
                GenerateScheduleRecordsByPriorityPlaylist(dtRecords, Server.PlaylistPriority.Higher, tl)
                GenerateScheduleRecordsByPriorityPlaylist(dtRecords, Server.PlaylistPriority.Medium, tl)
                GenerateScheduleRecordsByPriorityPlaylist(dtRecords, Server.PlaylistPriority.Lower, tl)
                GenerateScheduleRecordsByPriorityPlaylist(dtRecords, Server.PlaylistPriority.Lowest, tl)
            Case Server.AssignmentType.VideoSignal
                GenerateScheduleRecordsByPriorityTelevision(dtRecords, Server.PlaylistPriority.VideoSignal, tl)
            Case Server.AssignmentType.Ticker
                GenerateScheduleRecordsByPriorityTicker(dtRecords, Server.PlaylistPriority.Ticker, tl)
            Case Server.AssignmentType.StreamingVideo
                GenerateScheduleRecordsByPriorityMMS(dtRecords, Server.PlaylistPriority.Highest, tl)
                GenerateScheduleRecordsByPriorityMMS(dtRecords, Server.PlaylistPriority.Higher, tl)
                GenerateScheduleRecordsByPriorityMMS(dtRecords, Server.PlaylistPriority.Medium, tl)
                GenerateScheduleRecordsByPriorityMMS(dtRecords, Server.PlaylistPriority.Lower, tl)
                GenerateScheduleRecordsByPriorityMMS(dtRecords, Server.PlaylistPriority.Lowest, tl)
        End Select
    End Sub

    ''' <summary>
    ''' Selects the rows of one priority in start order and adds them keyed by playlist name.
    ''' Concatenating the enum puts its numeric value into the filter.
    ''' </summary>
    Private Sub GenerateScheduleRecordsByPriorityPlaylist(ByVal dtRecords As DataTable, ByVal Priority As Server.PlaylistPriority, ByRef tl As TimeLine)
        Dim NewRows As DataRow()
        NewRows = dtRecords.Select("Priority=" & Priority, "TimeFrom")
        For i As Integer = 0 To NewRows.Length - 1
            tl.AddItem(NewRows(i).Item("Playlist"), NewRows(i).Item("Priority"), NewRows(i).Item("TimeFrom"), NewRows(i).Item("TimeTo"))
        Next
    End Sub
    ''' <summary>
    ''' Same as the playlist helper, but the rows are keyed by AssignmentID, as ToDataTable expects
    ''' for video signals.
    ''' </summary>
    Private Sub GenerateScheduleRecordsByPriorityTelevision(ByVal dtRecords As DataTable, ByVal Priority As Server.PlaylistPriority, ByRef tl As TimeLine)
        Dim NewRows As DataRow()
        NewRows = dtRecords.Select("Priority=" & Priority, "TimeFrom")
        For i As Integer = 0 To NewRows.Length - 1
            tl.AddItem(NewRows(i).Item("AssignmentID"), NewRows(i).Item("Priority"), NewRows(i).Item("TimeFrom"), NewRows(i).Item("TimeTo"))
        Next
    End Sub
    ''' <summary>
    ''' Same as the playlist helper, keyed by AssignmentID for streaming video.
    ''' </summary>
    Private Sub GenerateScheduleRecordsByPriorityMMS(ByVal dtRecords As DataTable, ByVal Priority As Server.PlaylistPriority, ByRef tl As TimeLine)
        Dim NewRows As DataRow()
        NewRows = dtRecords.Select("Priority=" & Priority, "TimeFrom")
        For i As Integer = 0 To NewRows.Length - 1
            tl.AddItem(NewRows(i).Item("AssignmentID"), NewRows(i).Item("Priority"), NewRows(i).Item("TimeFrom"), NewRows(i).Item("TimeTo"))
        Next
    End Sub
    ''' <summary>
    ''' Same as the playlist helper, keyed by ticker name.
    ''' </summary>
    Private Sub GenerateScheduleRecordsByPriorityTicker(ByVal dtRecords As DataTable, ByVal Priority As Server.PlaylistPriority, ByRef tl As TimeLine)
        Dim NewRows As DataRow()
        NewRows = dtRecords.Select("Priority=" & Priority, "TimeFrom")
        For i As Integer = 0 To NewRows.Length - 1
            tl.AddItem(NewRows(i).Item("Ticker"), NewRows(i).Item("Priority"), NewRows(i).Item("TimeFrom"), NewRows(i).Item("TimeTo"))
        Next
    End Sub
    ''' <summary>
    ''' Returns the DBID of the first playlist with exactly this name, or 0 when none has it;
    ''' GetPlaylist passes that 0 on to GetServerPlaylist.
    ''' </summary>
    Private Function GetPlaylistID(ByVal name As String) As Double
        SyncLock _playlists
            For Each pl As Playlist In _playlists
                If pl.Name = name Then Return pl.DBID
            Next
        End SyncLock
        Return 0
    End Function
    ''' <summary>
    ''' Returns the DBID of the first ticker with exactly this name, or 0 when none has it.
    ''' </summary>
    Private Function GetTickerID(ByVal name As String) As Double
        SyncLock _tickers
            For Each tk As Ticker In _tickers
                If tk.Name = name Then Return tk.DBID
            Next
        End SyncLock
        Return 0
    End Function
    ''' <summary>
    ''' A linear search by DBID that returns Nothing when no assignment matches; returning from
    ''' inside SyncLock still releases the lock.
    ''' </summary>
    Private Function GetAssignment(ByVal id As Double) As Assignment
        SyncLock _assignments
            For Each asg As Assignment In _assignments
                If asg.DBID = id Then
                    Return asg
                End If
            Next
        End SyncLock
        Return Nothing
    End Function
    ''' <summary>
    ''' A linear search of _playlists by DBID that returns Nothing when no playlist matches.
    ''' </summary>
    Private Function GetServerPlaylist(ByVal ID As Double) As IPoint.Server.Playlist
        SyncLock _playlists
            For Each p As IPoint.Server.Playlist In _playlists
                If p.DBID = ID Then
                    Return p
                End If
            Next
        End SyncLock
        Return Nothing
    End Function
    ''' <summary>
    ''' A linear search of _tickers by DBID that returns Nothing when no ticker matches.
    ''' </summary>
    Private Function GetServerTicker(ByVal ID As Double) As IPoint.Server.Ticker
        SyncLock _tickers
            For Each t As IPoint.Server.Ticker In _tickers
                If t.DBID = ID Then
                    Return t
                End If
            Next
        End SyncLock
        Return Nothing
    End Function
    Public Overloads Function GetCurrentPlaylist(ByVal type As Server.AssignmentType) As Schedule
        ' Index 0 selects the interval that covers now.
        Return GetPlaylist(type, 0)
    End Function
    Public Overloads Function GetNextPlaylist(ByVal type As Server.AssignmentType) As Schedule
        ' Any non-zero index selects a future interval, and GetPlaylist then takes the first one
        ' after sorting.
        Return GetPlaylist(type, 1)
    End Function
    Public Sub RefreshPlaylists(ByVal type As Server.AssignmentType)
        ' With On Error Resume Next, a lookup that fails leaves its slot at the previous value,
        ' and the other lookup still runs.
        On Error Resume Next
        CurrentPlaylist(type) = GetCurrentPlaylist(type)
        NextPlaylist(type) = GetNextPlaylist(type)
    End Sub
    ''' <summary>
    ''' This is the default property, so indexing an instance by type returns the cached current
    ''' schedule.
    ''' </summary>
    Default Public Property CurrentPlaylist(ByVal type As Server.AssignmentType) As Schedule
        Get
            Return _CurrPlaylist(type)
        End Get
        Set(ByVal value As Schedule)
            _CurrPlaylist(type) = value
        End Set
    End Property
    Public Property NextPlaylist(ByVal type As Server.AssignmentType) As Schedule
        Get
            Return _NextPlaylist(type)
        End Get
        Set(ByVal value As Schedule)
            _NextPlaylist(type) = value
        End Set
    End Property

    ''' <summary>
    ''' Looks up the names of the cached current and next video playlists by their PlaylistID and
    ''' sends them to the server, with the current file, the sequence and the next start time. It
    ''' sends only when _server and myServer are set, myServer is connected and myViewer is set, and
    ''' On Error Resume Next ignores any failure. When no next playlist matches, the time stays at
    ''' the default Date value.
    ''' </summary>
    Private Sub UpdateServerPlaylistInfo()
        On Error Resume Next
        Dim currplaylistname As String
        Dim nextplaylistname As String
        Dim nextplaylisttime As Date

        If Not _server Is Nothing Then
            currplaylistname = Nothing
            nextplaylistname = Nothing
            nextplaylisttime = Nothing
            If _playlists Is Nothing Then Exit Sub
            SyncLock _playlists
                For Each pl As Server.Playlist In _playlists
                    ' AndAlso keeps PlaylistID from being read when the slot is Nothing.
                    If Not _CurrPlaylist(Server.AssignmentType.VideoPlaylist) Is Nothing AndAlso pl.DBID = _CurrPlaylist(Server.AssignmentType.VideoPlaylist).PlaylistID Then
                        currplaylistname = pl.Name
                    End If
                    If Not _NextPlaylist(Server.AssignmentType.VideoPlaylist) Is Nothing AndAlso pl.DBID = _NextPlaylist(Server.AssignmentType.VideoPlaylist).PlaylistID Then
                        nextplaylistname = pl.Name
                        nextplaylisttime = _NextPlaylist(Server.AssignmentType.VideoPlaylist).TimeFrom
                    End If
                Next
                If Not myServer Is Nothing Then
                    If myServer.Connected Then
                        If Not myViewer Is Nothing Then
                            If Not _server Is Nothing Then
                                _server.UpdatePlaylistInfo(myServer._clientid, myPlayer.Player, currplaylistname, _CurrentFileName, _CurrentSequence, 0, nextplaylistname, nextplaylisttime)
                            End If
                        End If
                    End If
                End If
            End SyncLock
        End If
    End Sub

#End Region

#Region " Randomization Methods "

    'Randomize the playlist
    Public Class PlaylistItemDetail
        ''' <summary>
        ''' The values start at 1, and Unknown is the default until RemoteFilename is set.
        ''' </summary>
        Enum ePlayerType
            PowerPoint = 1
            Image = 2
            Video = 3
            Flash = 4
            Audio = 5
            Unknown = 6
        End Enum
        Public PlayerType As ePlayerType = ePlayerType.Unknown
        Public AssignmentType As Server.AssignmentType
        Private _RemoteFilename As String
        Private _LocalFilename As String
        Public Sequence As Double
        Public Present As Boolean
        Public Loaded As Boolean
        Public Cached As Boolean
        Public LastModified As Date
        Public Expiration As Date

        Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Returns True once Expiration has passed; otherwise the function ends without a Return
        ''' and gives False. Expiration defaults to the minimum Date, so a detail whose Expiration
        ''' was never set counts as expired.
        ''' </summary>
        Function Expired() As Boolean
            If Expiration < Now() Then Return True
        End Function
        ''' <summary>
        ''' Setting the remote name also sets PlayerType from its extension, using AssignmentType as
        ''' it is at that moment, so AssignmentType must be set first.
        ''' </summary>
        Public Property RemoteFilename() As String
            Set(ByVal Value As String)
                _RemoteFilename = Value
                Me.PlayerType = GetPlayerType(Me.AssignmentType, Value)
            End Set
            Get
                Return _RemoteFilename
            End Get
        End Property
        Public Property LocalFilename() As String
            Set(ByVal Value As String)
                _LocalFilename = Value
            End Set
            Get
                Return _LocalFilename
            End Get
        End Property
        ''' <summary>
        ''' Maps a file extension, ignoring case, to a player type. Audio playlists recognise only
        ''' audio extensions; every other type recognises PowerPoint, image and video extensions.
        ''' Anything else, including a name with no extension, gives Unknown. For example, ".MP4" is
        ''' Audio in an audio playlist and Video elsewhere.
        ''' </summary>
        Private Function GetPlayerType(ByVal AssignmentType As Server.AssignmentType, ByVal filename As String) As ePlayerType
            Dim extension As String = Path.GetExtension(filename)

            Select Case AssignmentType
                Case Server.AssignmentType.AudioPlaylist
                    Select Case extension.ToLower
                        Case ".mp2", ".mp3", ".mp4", ".wav", ".wma"
                            Return ePlayerType.Audio
                    End Select
                Case Else
                    Select Case extension.ToLower
                        Case ".ppt", ".pps", ".pptx", ".ppsx", ".pptm"
                            Return ePlayerType.PowerPoint
                        Case ".bmp", ".jpg", ".gif", ".png"
                            Return ePlayerType.Image
                        Case ".avi", ".wmv", ".mpeg", ".asf", ".wmd", ".mpg", ".divx", ".vob", ".asx", ".wax", ".m3u", ".wvx", ".wmx" _
                             , ".mid", ".m1v", ".mp2", ".mpa", ".mpe", ".ifo", ".wm", ".mov", ".mp4"
                            Return ePlayerType.Video
                    End Select
            End Select
            Return ePlayerType.Unknown
        End Function
        ''' <summary>
        ''' Builds a path under myIO.TempFolder, then ccProgramCompany, then the playlist ID,
        ''' creating that folder if needed, with a random file name and the given extension. For
        ''' example, playlist 12 and ".pps" give a path ending in "12\", a random name and ".ppt".
        ''' Any exception is swallowed, and the result is then Nothing.
        ''' </summary>
        Public Function NewFilename(ByVal playlistid As Double, ByVal extension As String) As String
            Dim folder As String
            Dim filename As String

            Try
                folder = System.IO.Path.Combine(myIO.TempFolder, ccProgramCompany, CStr(playlistid))
                If Not System.IO.Directory.Exists(folder) Then
                    System.IO.Directory.CreateDirectory(folder)
                End If

                Do
                    ' GetRandomFileName returns a random name.ext; its random extension is dropped
                    ' on the next step.
                    filename = System.IO.Path.GetRandomFileName()
                Loop Until Not System.IO.File.Exists(filename)
                filename = System.IO.Path.GetFileNameWithoutExtension(filename)

                ' The extension is compared in upper case, so ".pps" in any case is stored as
                ' ".ppt"; other extensions are kept as given.
                Select Case extension.ToUpper
                    Case ".PPS"
                        extension = ".ppt"
                End Select
                NewFilename = System.IO.Path.Combine(folder, filename & extension)
            Catch ex As Exception
            End Try
            Return NewFilename
        End Function
    End Class
    ''' <summary>
    ''' Shuffles only when Randomize is set and the selection is Files, or Folder with LastModified
    ''' files. Otherwise col is returned unchanged. Shuffling empties col and returns a
    ''' new collection with Sequence renumbered 1 to n. Returns Nothing when either argument is
    ''' Nothing.
    ''' </summary>
    Public Function RandomizePlaylistItems(ByVal Playlist As Schedule, ByVal col As Collection) As Collection
        'Randomly Select and add items until the number of items is met.
        Dim pick As Integer
        Dim intCount As Integer = 0
        Dim Item As PlaylistItemDetail
        Dim colFiles As Collection
        Dim boolRandomize As Boolean

        Try
            If Playlist Is Nothing Then Return Nothing
            If col Is Nothing Then Return Nothing

            If Playlist.Randomize Then
                If Playlist.Selection = IPoint.Server.PlaylistSelection.Files Then
                    boolRandomize = True
                ElseIf Playlist.Selection = IPoint.Server.PlaylistSelection.Folder Then
                    If Playlist.FolderFiles = IPoint.Server.PlaylistFolderFiles.LastModified Then
                        boolRandomize = True
                    End If
                End If
            End If

            If boolRandomize Then
                'Do randomization here...
                colFiles = New Collection
                intCount = 0
                ' Empty input gives an empty new collection rather than col itself.
                If col.Count = 0 Then Return colFiles

                Do
                    intCount = intCount + 1
                    ' Randomize reseeds Rnd from the system timer on every pass.
                    Randomize()
                    ' Rnd returns a value from 0 up to but not including 1, so pick runs from 1 to
                    ' Count, matching the 1-based Collection. Example: with 4 items and Rnd at
                    ' 0.6, Int(2.4) + 1 gives 3.
                    pick = CInt(Int(col.Count * Rnd()) + 1)
                    Item = CType(col.Item(pick), PlaylistItemDetail)
                    ' Sequence records the draw order, so the first item drawn gets 1.
                    Item.Sequence = intCount
                    colFiles.Add(Item)
                    ' Removing the drawn item shrinks col, so each item is drawn exactly once, the
                    ' loop ends when col is empty, and the caller's col is left empty.
                    col.Remove(pick)
                Loop Until col.Count = 0
                Return colFiles
            Else
                'Do selection only here...
                Return col
            End If
        Catch ex As Exception
            ' On an exception col is returned, by then without the items already moved to
            ' colFiles.
            Return col
        End Try

    End Function
#End Region

End Class
