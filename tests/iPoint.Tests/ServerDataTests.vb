''' <summary>
''' What a scheduler changes through IServer: each change is made by one connected scheduler, on
''' the server's database, and a second, passive scheduler finds the notifications in its queue.
''' </summary>
<Collection("server")>
Public Class ServerDataTests
    Implements IDisposable
    ''' <summary>
    ''' The fixture is shared by every test in the "server" collection. It owns the one Server and
    ''' its database copies, so anything a test changes there stays for the tests that run after it.
    ''' </summary>
    Private ReadOnly fx As ServerFixture
    Private ReadOnly srv As IServer
    ''' <summary>
    ''' This is the connection ID of the scheduler that makes every change. ConnectScheduler
    ''' connects it as passive (active False), and the server passes it to each IServer call as the
    ''' caller.
    ''' </summary>
    Private ReadOnly sched As Guid
    ''' <summary>
    ''' This second passive scheduler never makes a change. The tests read the notifications the
    ''' server queued for it through fx.Drain, which shows what every other scheduler would be told.
    ''' </summary>
    Private ReadOnly observer As Guid

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test connects its own pair of schedulers
    ''' here and drops them in Dispose.
    ''' </summary>
    Public Sub New(fixture As ServerFixture)
        fx = fixture
        srv = fx.Client()
        sched = fx.ConnectScheduler("scheduler")
        observer = fx.ConnectScheduler("observer")
    End Sub

    ''' <summary>
    ''' Both connections are dropped after every test. Otherwise they would stay in
    ''' ModServer._schedulerapplications and raise the count that the licence test uses to set its
    ''' capacity.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        srv.Disconnect(sched)
        srv.Disconnect(observer)
    End Sub

    ''' <summary>
    ''' The player is looked up by name in the full list. SingleOrDefault gives Nothing when no
    ''' player has the name, which the delete checks rely on, and throws if two players share it.
    ''' </summary>
    Private Function Player(name As String) As Server.Player
        Return srv.Players(sched).Cast(Of Server.Player).SingleOrDefault(Function(p) p.Name = name)
    End Function

    ''' <summary>
    ''' The player is read back after adding, because the object passed to AddPlayer carries no
    ''' DBID. Only the stored row has the ID the server assigned.
    ''' </summary>
    Private Function AddPlayer(name As String) As Server.Player
        srv.AddPlayer(sched, New Server.Player With {.Name = name, .Description = ""})
        Return Player(name)
    End Function

    Private Function Group(name As String) As Server.Group
        Return srv.Groups(sched).Cast(Of Server.Group).SingleOrDefault(Function(g) g.Name = name)
    End Function

    Private Function Playlist(name As String) As Server.Playlist
        Return srv.Playlists(sched).Cast(Of Server.Playlist).SingleOrDefault(Function(p) p.Name = name)
    End Function

    ''' <summary>
    ''' All assignment fields are filled with fixed values. DateFrom is ten days before dateTo, so
    ''' dateTo = today+30 covers today+20 to today+30, and dateTo = today-40 lies wholly in the
    ''' past. Only Mondays and Fridays are set, so the other days keep False. Targets that are not
    ''' named stay empty strings.
    ''' </summary>
    Private Shared Function NewAssignment(type As Double, dateTo As Date, Optional group As String = "", Optional player As String = "", Optional playlist As String = "") As Server.Assignment
        Return New Server.Assignment With {.Type = type, .Group = group, .Player = player, .Playlist = playlist, .Ticker = "", .Priority = 1,
            .DateFrom = dateTo.AddDays(-10), .DateTo = dateTo, .TimeFrom = New TimeSpan(8, 30, 0), .TimeTo = New TimeSpan(17, 0, 0),
            .Mondays = True, .Fridays = True, .TVChannel = 5, .MMSChannel = "news"}
    End Function

    ''' <summary>Records the calls made on a scheduler's callback object.</summary>
    Private Class Recorder
        Inherits RealProxy
        ''' <summary>
        ''' Each entry has the form "Method(arg1,arg2)", built from the intercepted call's name and
        ''' its arguments joined by commas.
        ''' </summary>
        Public ReadOnly Calls As New List(Of String)

        Public Sub New()
            ' The proxy poses as ISchedulerApplication, so its transparent proxy can be cast to
            ' that interface and handed to code that calls a scheduler back.
            MyBase.New(GetType(ISchedulerApplication))
        End Sub

        Public Overrides Function Invoke(msg As IMessage) As IMessage
            Dim message As IMethodCallMessage = CType(msg, IMethodCallMessage)
            Calls.Add(message.MethodName & "(" & String.Join(",", message.Args) & ")")
            ' The call is answered with a Nothing return value and no out arguments. A call that
            ' returns nothing completes without any real scheduler behind the proxy.
            Return New ReturnMessage(Nothing, Nothing, 0, message.LogicalCallContext, message)
        End Function
    End Class

    <Fact>
    Public Sub Connections_CheckCapacityAndAuthentication_DropSilentClients_AndNotify()
        ' The player row must exist before it connects, so that the connect, alive and disconnect
        ' notices can carry its DBID, which is compared below.
        Dim dbid As Double = AddPlayer("player-connections").DBID
        ' The stored authentication string is empty, so "wrong" is refused with this exact
        ' message.
        Assert.Equal("Invalid authentication string.", Assert.ThrowsAny(Of Exception)(Function() srv.Connect("*", "scheduler-wrong", False, CType(Nothing, ISchedulerApplication), "wrong", New Hashtable)).Message)
        ' Capacity counts every scheduler, and the players whose names have no "/".
        Try
            ' Capacity is set one above the schedulers connected now. For example, with 2
            ' connected the capacity is 3: "scheduler-last" takes the third place and
            ' "scheduler-too-many" is refused.
            ServerFixture.SetLicence(fx.Server, ModServer._schedulerapplications.Count + 1, Date.MaxValue)
            Dim last As Guid = fx.ConnectScheduler("scheduler-last")
            Assert.StartsWith("License problem. There are already", Assert.ThrowsAny(Of Exception)(Function() fx.ConnectScheduler("scheduler-too-many")).Message)
            srv.Disconnect(last)
            ' Capacity is set equal to the connected players whose names have no "/", leaving no
            ' room. The named player is then refused, while "site/player" is not counted and still
            ' connects; it is disconnected at once.
            ServerFixture.SetLicence(fx.Server, ModServer._playerapplications.Values.Cast(Of Server.ConnectionInfo).Count(Function(c) Not c.Name.Contains("/")), Date.MaxValue)
            Assert.StartsWith("License problem. There are already", Assert.ThrowsAny(Of Exception)(Function() srv.Connect("*", "player-connections", False, CType(Nothing, IPlayerApplication), "", New Hashtable)).Message)
            srv.Disconnect(srv.Connect("*", "site/player", False, CType(Nothing, IPlayerApplication), "", New Hashtable))
        Finally
            ' Capacity is reset to 100 in Finally, so that a failed assertion does not leave the
            ' shared server with a tight licence for the rest of the run.
            ServerFixture.SetLicence(fx.Server, 100, Date.MaxValue)
        End Try

        ' An SDK client is kept, alive and let go like the others.
        Dim sdk As Guid = srv.Connect("*", "sdk", False, CType(Nothing, ISDKApplication), "", New Hashtable)
        ' An SDK client answers IsAlive like the others, but it has no notification queue:
        ' GetNotifications gives Nothing.
        srv.IsAlive(sdk)
        Assert.Null(srv.GetNotifications(sdk))
        srv.Disconnect(sdk)
        Assert.Equal("You are not logged on.", Assert.ThrowsAny(Of Exception)(Sub() srv.IsAlive(sdk)).Message)

        ' The observer's queue is emptied first. Then the Single calls below see exactly the one
        ' connect, one alive and one disconnect notice this player causes.
        fx.Drain(observer)
        Dim player As Guid = srv.Connect("*", "player-connections", False, CType(Nothing, IPlayerApplication), "", New Hashtable)
        srv.IsAlive(player)
        srv.Disconnect(player)
        Dim notes As List(Of Object) = fx.Drain(observer)
        Assert.Equal(dbid, notes.OfType(Of tPlayerConnected).Single.ID)
        Assert.Equal(dbid, notes.OfType(Of tIsAlive).Single.ID)
        ' Delivered to an active scheduler, the disconnect notice calls PlayerDisconnected.
        Dim disconnected As tPlayerDisconnected = notes.OfType(Of tPlayerDisconnected).Single
        ' The recorder stands in for an active scheduler's callback. Send on the queued notice
        ' then calls it directly, and exactly one PlayerDisconnected call with the player's DBID
        ' must be recorded.
        Dim recorder As New Recorder
        disconnected.SchedulerApp = CType(recorder.GetTransparentProxy, ISchedulerApplication)
        disconnected.Send()
        Assert.Equal({"PlayerDisconnected(" & dbid & ")"}, recorder.Calls)
        ' After Drain the observer's queue is empty, and GetNotifications then gives Nothing
        ' rather than an empty list. It does the same for a Guid that never connected.
        Assert.Null(srv.GetNotifications(observer))
        Assert.Null(srv.GetNotifications(Guid.NewGuid))

        ' The 10 s timer drops a client silent past "Player Dead" (120 s here).
        player = srv.Connect("*", "player-connections", False, CType(Nothing, IPlayerApplication), "", New Hashtable)
        ' The last-alive time is backdated one hour, far past the 120 s "Player Dead" span. A
        ' single forced pass of the connections timer then drops the player without waiting for
        ' the real timer.
        ModServer._alivetimestamps(player) = Date.UtcNow.AddHours(-1)
        fx.RunTimer("tmrConnections")
        Assert.Equal("You are not logged on.", Assert.ThrowsAny(Of Exception)(Sub() srv.IsAlive(player)).Message)
    End Sub

    <Fact>
    Public Sub Players_AddEditDelete_StoreConnectProperties_AndNotify()
        srv.AddPlayer(sched, New Server.Player With {.Name = "player-a", .Description = "first"})
        ' Single with Action = Added requires exactly one add notice. Its player must carry the
        ' DBID that was stored.
        Dim a As Server.Player = fx.Drain(observer).OfType(Of tPlayer).Single(Function(n) n.Action = EventAction.Added).Player
        Assert.Equal(Player("player-a").DBID, a.DBID)

        ' The VERSION, SCREENWIDTH and SCREENHEIGHT entries of the connect properties are written
        ' onto the player row. Comparing them as strings keeps the check independent of the
        ' numeric field types.
        Dim id As Guid = srv.Connect("*", "player-a", False, CType(Nothing, IPlayerApplication), "", New Hashtable From {{"VERSION", "9.1"}, {"SCREENWIDTH", 1920}, {"SCREENHEIGHT", 1080}})
        a = Player("player-a")
        Assert.Equal({"9.1", "1920", "1080"}, {a.Version, CStr(a.ScreenWidth), CStr(a.ScreenHeight)})

        a.Description = "changed"
        srv.EditPlayer(sched, a)
        Assert.Equal("changed", Player("player-a").Description)
        Assert.Equal("changed", fx.Drain(observer).OfType(Of tPlayer).Single(Function(n) n.Action = EventAction.Changed).Player.Description)

        ' This call is made with the player's own connection ID, not the scheduler's. It still
        ' reaches the observer as a tPlayerPlaylistInfo notice.
        srv.UpdatePlaylistInfo(id, a, "lobby", "a.jpg", "1", 0, "night", Date.Today)
        Assert.Equal("lobby", fx.Drain(observer).OfType(Of tPlayerPlaylistInfo).Single.CurrentPlaylistName)

        ' Capacity counts the connected players without "/" in their names, other than the new one.
        Try
            ' player-a is still connected here, so a capacity equal to the current count leaves no
            ' room. AddPlayer refuses a new player with the "You can have only" message, which
            ' differs from the one Connect gives.
            ServerFixture.SetLicence(fx.Server, ModServer._playerapplications.Values.Cast(Of Server.ConnectionInfo).Count(Function(c) Not c.Name.Contains("/")), Date.MaxValue)
            Assert.StartsWith("License problem. You can have only", Assert.ThrowsAny(Of Exception)(Sub() srv.AddPlayer(sched, New Server.Player With {.Name = "player-b"})).Message)
        Finally
            ServerFixture.SetLicence(fx.Server, 100, Date.MaxValue)
        End Try

        ' Deleting a player takes its assignments and group memberships along.
        srv.AddGroup(sched, New Server.Group With {.Name = "group-players"})
        srv.AddGroupPlayer(sched, New Server.GroupPlayer With {.Group = "group-players", .Player = "player-a"})
        srv.AddAssignment(sched, NewAssignment(3, Date.Today.AddDays(30), player:="player-a"))
        srv.DeletePlayer(sched, a)
        Assert.Null(Player("player-a"))
        Assert.DoesNotContain(srv.GroupPlayers(sched).Cast(Of Server.GroupPlayer), Function(gp) gp.Player = "player-a")
        Assert.DoesNotContain(srv.Assignments(sched).Cast(Of Server.Assignment), Function(x) x.Player = "player-a")
        Assert.Equal("player-a", fx.Drain(observer).OfType(Of tPlayer).Single(Function(n) n.Action = EventAction.Deleted).Player.Name)
        ' The connection is dropped only after the player row is gone, which shows that deleting a
        ' connected player's row does not need the connection closed first.
        srv.Disconnect(id)
    End Sub

    <Fact>
    Public Sub Groups_AndMembers_AddEditSaveDelete_AndNotify()
        ' Memberships are made by player name, so all three players must exist before they can be
        ' saved into the group.
        For Each name As String In {"member-1", "member-2", "member-3"}
            AddPlayer(name)
        Next
        srv.AddGroup(sched, New Server.Group With {.Name = "group-g", .Description = "first"})
        Dim g As Server.Group = Group("group-g")
        Assert.Equal(g.DBID, fx.Drain(observer).OfType(Of tGroup).Single(Function(n) n.Action = EventAction.Added).Group.DBID)
        g.Description = "changed"
        srv.EditGroup(sched, g)
        Assert.Equal("changed", Group("group-g").Description)
        Assert.Equal("changed", fx.Drain(observer).OfType(Of tGroup).Single(Function(n) n.Action = EventAction.Changed).Group.Description)

        srv.AddGroupPlayer(sched, New Server.GroupPlayer With {.Group = "group-g", .Player = "member-1"})
        Assert.Equal("member-1", fx.Drain(observer).OfType(Of tGroupPlayer).Single(Function(n) n.Action = EventAction.Added).GroupPlayer.Player)
        ' Adding the same membership twice is refused. Assert.Throws requires the exception to be
        ' exactly of type Exception.
        Assert.Throws(Of Exception)(Sub() srv.AddGroupPlayer(sched, New Server.GroupPlayer With {.Group = "group-g", .Player = "member-1"}))
        ' Members are ordered by player name, so the indexes are predictable: first member-1 and
        ' member-2, then member-2 and member-3.
        Dim members As Func(Of List(Of Server.GroupPlayer)) = Function() srv.GroupPlayers(sched, g.DBID).Cast(Of Server.GroupPlayer).OrderBy(Function(gp) gp.Player).ToList
        Dim first As Double = members()(0).DBID

        ' Saving keeps the members still listed (member-1 keeps its row), adds and removes the rest.
        srv.SaveGroupPlayers(sched, g, New Collection From {"member-1", "member-2"})
        Assert.Equal({"member-1", "member-2"}, members().Select(Function(gp) gp.Player))
        Assert.Equal(first, members()(0).DBID)
        ' member-1 drops out and member-3 joins, while member-2 stays. Across both saves this
        ' makes the Added notices member-2 and member-3, and the single Deleted notice member-1.
        srv.SaveGroupPlayers(sched, g, New Collection From {"member-2", "member-3"})
        Assert.Equal({"member-2", "member-3"}, members().Select(Function(gp) gp.Player))
        Dim notes As List(Of tGroupPlayer) = fx.Drain(observer).OfType(Of tGroupPlayer).ToList
        Assert.Equal({"member-2", "member-3"}, notes.Where(Function(n) n.Action = EventAction.Added).Select(Function(n) n.GroupPlayer.Player))
        Assert.Equal({"member-1"}, notes.Where(Function(n) n.Action = EventAction.Deleted).Select(Function(n) n.GroupPlayer.Player))

        ' After ordering, index 1 is member-3, so only member-2 remains in the group.
        srv.DeleteGroupPlayer(sched, members()(1))
        Assert.Equal({"member-2"}, srv.GroupPlayers(sched).Cast(Of Server.GroupPlayer).Where(Function(gp) gp.Group = "group-g").Select(Function(gp) gp.Player))

        ' Deleting a group takes its assignments and memberships along.
        srv.AddAssignment(sched, NewAssignment(3, Date.Today.AddDays(30), group:="group-g"))
        srv.DeleteGroup(sched, g)
        Assert.Null(Group("group-g"))
        Assert.DoesNotContain(srv.GroupPlayers(sched).Cast(Of Server.GroupPlayer), Function(gp) gp.Group = "group-g")
        Assert.DoesNotContain(srv.Assignments(sched).Cast(Of Server.Assignment), Function(x) x.Group = "group-g")
        Assert.Equal("group-g", fx.Drain(observer).OfType(Of tGroup).Single(Function(n) n.Action = EventAction.Deleted).Group.Name)
    End Sub

    <Fact>
    Public Sub Playlists_AndItems_AddEditSaveDelete_AndNotify()
        ' A real temp folder holds one existing file and one subfolder, so the check for whether
        ' an item is found has real paths to test.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "ipoint-items-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "folder"))
        Dim file As String = Path.Combine(dir, "a.jpg")
        IO.File.WriteAllText(file, "")

        srv.AddPlaylist(sched, New Server.Playlist With {.Name = "playlist-p", .Description = "", .AdvanceTime = 5})
        Dim p As Server.Playlist = Playlist("playlist-p")
        Assert.Equal(p.DBID, fx.Drain(observer).OfType(Of tPlaylist).Single(Function(n) n.Action = EventAction.Added).Playlist.DBID)
        p.AdvanceTime = 7
        srv.EditPlaylist(sched, p)
        Assert.Equal(7.0, Playlist("playlist-p").AdvanceTime)
        Assert.Equal(7.0, fx.Drain(observer).OfType(Of tPlaylist).Single(Function(n) n.Action = EventAction.Changed).Playlist.AdvanceTime)

        ' Items are saved by position; only those whose file or folder exists, or web addresses, count as found.
        Dim expires As New Date(2030, 12, 31)
        ' The four items cover an existing file, an existing folder, a missing file and a web
        ' address. Only the missing file is left out when found is True.
        srv.SavePlaylistItems(sched, p, New Collection From {
            New Server.PlaylistItem With {.Sequence = 1, .Filename = file, .Folder = "", .Description = "file", .Expiration = expires},
            New Server.PlaylistItem With {.Sequence = 2, .Filename = "", .Folder = Path.Combine(dir, "folder"), .Description = "folder", .Expiration = expires},
            New Server.PlaylistItem With {.Sequence = 3, .Filename = Path.Combine(dir, "missing.jpg"), .Folder = "", .Description = "missing", .Expiration = expires},
            New Server.PlaylistItem With {.Sequence = 4, .Filename = "http://localhost/news.html", .Folder = "", .Description = "web", .Expiration = expires}})
        ' PlaylistItems with found True keeps only the items counted as found. With False it lists
        ' all of them, in the order shown by the assertions.
        Dim items As Func(Of Boolean, List(Of Server.PlaylistItem)) = Function(found) srv.PlaylistItems(sched, p.DBID, found).Cast(Of Server.PlaylistItem).ToList
        Assert.Equal({"file", "folder", "missing", "web"}, items(False).Select(Function(i) i.Description))
        Assert.Equal({"file", "folder", "web"}, items(True).Select(Function(i) i.Description))
        Assert.Equal(expires, items(False)(0).Expiration)
        Assert.Equal(4, fx.Drain(observer).OfType(Of tPlaylistItem).Where(Function(n) n.Action = EventAction.Added).Count)

        ' This is the row ID of the sequence-1 item. Saving a one-item list with the same sequence
        ' updates that row and deletes the other three, giving one Changed notice and then three
        ' Deleted, in that order.
        Dim kept As Double = items(False)(0).DBID
        srv.SavePlaylistItems(sched, p, New Collection From {New Server.PlaylistItem With {.Sequence = 1, .Filename = file, .Folder = "", .Description = "renamed", .Expiration = expires}})
        Assert.Equal({kept}, items(False).Select(Function(i) i.DBID))
        Assert.Equal("renamed", items(False)(0).Description)
        Dim notes As List(Of tPlaylistItem) = fx.Drain(observer).OfType(Of tPlaylistItem).ToList
        Assert.Equal({"Changed", "Deleted", "Deleted", "Deleted"}, notes.Select(Function(n) n.Action.ToString))

        ' Deleting a playlist takes its items and the assignments that show it along.
        srv.AddAssignment(sched, NewAssignment(1, Date.Today.AddDays(30), playlist:="playlist-p"))
        srv.DeletePlaylist(sched, p)
        Assert.Null(Playlist("playlist-p"))
        Assert.Empty(items(False))
        Assert.DoesNotContain(srv.Assignments(sched).Cast(Of Server.Assignment), Function(x) x.Playlist = "playlist-p")
        Assert.Equal("playlist-p", fx.Drain(observer).OfType(Of tPlaylist).Single(Function(n) n.Action = EventAction.Deleted).Playlist.Name)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub Assignments_AddEditSaveDelete_Archive_AndNotify()
        Dim member As Server.Player = AddPlayer("player-as")
        srv.AddGroup(sched, New Server.Group With {.Name = "group-as", .Description = ""})
        Dim gid As Double = Group("group-as").DBID
        srv.AddGroupPlayer(sched, New Server.GroupPlayer With {.Group = "group-as", .Player = "player-as"})
        srv.AddPlaylist(sched, New Server.Playlist With {.Name = "playlist-as", .Description = ""})
        ' The notices from the setup are drained, so the Single calls below see only assignment
        ' notices.
        fx.Drain(observer)

        ' The new assignment's ID is found again by all its fields (#date# literals, Yes/No as -1).
        srv.AddAssignment(sched, NewAssignment(2, Date.Today.AddDays(30), group:="group-as", playlist:="playlist-as"))
        Dim added As Server.Assignment = fx.Drain(observer).OfType(Of tAssignment).Single(Function(n) n.Action = EventAction.Added).Assignment
        Dim a As Server.Assignment = srv.Assignments(sched, gid).Cast(Of Server.Assignment).Single
        ' A positive DBID shows the server found the new row again after inserting it. It must
        ' match the ID carried by the Added notice.
        Assert.True(a.DBID > 0)
        Assert.Equal(a.DBID, added.DBID)
        ' The fields are compared as strings. Tuesdays reads False because NewAssignment never
        ' sets it.
        Assert.Equal({"2", "group-as", "playlist-as", "08:30:00", "17:00:00", "True", "False", "5", "news"},
                     {CStr(a.Type), a.Group, a.Playlist, a.TimeFrom.ToString, a.TimeTo.ToString, CStr(a.Mondays), CStr(a.Tuesdays), CStr(a.TVChannel), a.MMSChannel})
        ' With True, the player's assignments include the one that reaches it through group-as.
        ' With False none are listed, since no assignment names the player directly.
        Assert.Equal({a.DBID}, srv.Assignments(sched, member.DBID, True).Cast(Of Server.Assignment).Select(Function(x) x.DBID))
        Assert.Empty(srv.Assignments(sched, member.DBID, False))
        ' A playlist's assignment that names a ticker is stored without it and found again all the same.
        Dim db As String = Path.Combine(fx.Folder, "database.mdb")
        ' The ticker row is inserted straight into the database so that the assignment can name
        ' it. It is removed again right after AddAssignment.
        Dim tickerId As Long = TestData.Execute(db, "INSERT INTO TblTickers (Name, Mode, RefreshRate) VALUES (?, ?, ?)", "ticker-as", 1, 1)
        Dim ticked As Server.Assignment = NewAssignment(2, Date.Today.AddDays(30), player:="player-as", playlist:="playlist-as")
        ticked.Ticker = "ticker-as"
        srv.AddAssignment(sched, ticked)
        TestData.Execute(db, "DELETE FROM TblTickers WHERE ID=?", tickerId)
        ticked = fx.Drain(observer).OfType(Of tAssignment).Single(Function(n) n.Action = EventAction.Added).Assignment
        Assert.Equal(srv.Assignments(sched, member.DBID, False).Cast(Of Server.Assignment).Single.DBID, ticked.DBID)
        ' This assignment is deleted and its notice drained, so that the later player and group
        ' lists and notice counts are not affected by it.
        srv.DeleteAssignment(sched, ticked)
        fx.Drain(observer)

        a.Priority = 3
        srv.EditAssignment(sched, a)
        Assert.Equal(3.0, srv.Assignments(sched).Cast(Of Server.Assignment).Single(Function(x) x.DBID = a.DBID).Priority)
        ' A playlist assignment has no ticker: NULL, as AddAssignment stores it.
        Assert.True(IsDBNull(fx.Query("SELECT TickerID FROM tblassignments WHERE ID=" & a.DBID).Rows(0)(0)))
        Assert.Equal(3.0, fx.Drain(observer).OfType(Of tAssignment).Single(Function(n) n.Action = EventAction.Changed).Assignment.Priority)

        ' Saving a group's list leaves unchanged ones alone, adds the new and deletes the missing.
        Dim b As Server.Assignment = NewAssignment(2, Date.Today.AddDays(60), group:="group-as", playlist:="playlist-as")
        ' a is unchanged since its last edit, so the save adds only b, and just one Added notice
        ' appears.
        srv.SaveAssignments(sched, gid, 0, New Collection From {a, b})
        ' The rows are ordered by DBID, so saved(0) is the older a and saved(1) is b.
        Dim saved As List(Of Server.Assignment) = srv.Assignments(sched, gid).Cast(Of Server.Assignment).OrderBy(Function(x) x.DBID).ToList
        Assert.Equal(a.DBID, saved(0).DBID)
        Assert.Equal(Date.Today.AddDays(60), saved(1).DateTo)
        Assert.Equal({"Added"}, fx.Drain(observer).OfType(Of tAssignment).Select(Function(n) n.Action.ToString))
        srv.SaveAssignments(sched, gid, 0, New Collection From {saved(1)})
        Assert.Equal({saved(1).DBID}, srv.Assignments(sched, gid).Cast(Of Server.Assignment).Select(Function(x) x.DBID))
        srv.DeleteAssignment(sched, saved(1))
        Assert.Empty(srv.Assignments(sched, gid))
        Assert.Equal({"Deleted", "Deleted"}, fx.Drain(observer).OfType(Of tAssignment).Select(Function(n) n.Action.ToString))

        ' The daily archive pass: "Archive Action" 2 moves assignments past "Archive Value" days to
        ' tblArchivedAssignments, 1 deletes them; archived rows past "Archive Permanent Delete" go.
        Dim ids As Func(Of String, List(Of Double)) = Function(table) fx.Query("SELECT ID FROM " & table).Rows.Cast(Of DataRow).Select(Function(r) CDbl(r(0))).ToList
        Dim archive As Action =
            Sub()
                ' The private NextArchive is set a minute into the past so that the forced
                ' tmrArchive pass finds the archive due. Afterwards NextArchive must be in the
                ' future, which shows the pass actually ran.
                Dim due As Reflection.FieldInfo = GetType(Server).GetField("NextArchive", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                due.SetValue(fx.Server, Now.AddMinutes(-1))
                fx.RunTimer("tmrArchive")
                Assert.True(CDate(due.GetValue(fx.Server)) > Now)
            End Sub
        srv.SaveSetting(sched, "Archive Action", "2")
        srv.AddAssignment(sched, NewAssignment(3, Date.Today.AddDays(-40), player:="player-as"))
        srv.AddAssignment(sched, NewAssignment(3, Date.Today.AddDays(-400), player:="player-as"))
        ' Ordered by DateTo, old(0) is the assignment that ended 400 days ago and old(1) the one
        ' that ended 40 days ago.
        Dim old As List(Of Double) = srv.Assignments(sched, member.DBID, False).Cast(Of Server.Assignment).OrderBy(Function(x) x.DateTo).Select(Function(x) x.DBID).ToList
        archive()
        Assert.Empty(srv.Assignments(sched, member.DBID, False))
        ' The 40-day assignment was moved to the archive. The 400-day one is absent: under the
        ' current "Archive Permanent Delete" it is older than that span, so it goes in the same
        ' pass.
        Assert.Contains(old(1), ids("tblArchivedAssignments"))
        Assert.DoesNotContain(old(0), ids("tblArchivedAssignments"))
        ' With action 1 the next pass deletes the expired assignment, and deleted records its ID
        ' to check that it reached neither table.
        srv.SaveSetting(sched, "Archive Action", "1")
        srv.AddAssignment(sched, NewAssignment(3, Date.Today.AddDays(-40), player:="player-as"))
        Dim deleted As Double = srv.Assignments(sched, member.DBID, False).Cast(Of Server.Assignment).Single.DBID
        ' A zero "Archive Permanent Delete" keeps the archived rows.
        srv.SaveSetting(sched, "Archive Permanent Delete", "0")
        archive()
        Assert.Contains(old(1), ids("tblArchivedAssignments"))
        srv.SaveSetting(sched, "Archive Permanent Delete", "365")
        Assert.Empty(srv.Assignments(sched, member.DBID, False))
        Assert.DoesNotContain(deleted, ids("tblArchivedAssignments"))
        Assert.DoesNotContain(deleted, ids("tblAssignments"))
        ' Archive Action is set back to 0 before the test ends, since the setting lives in the
        ' database that the whole run shares.
        srv.SaveSetting(sched, "Archive Action", "0")
    End Sub

End Class
