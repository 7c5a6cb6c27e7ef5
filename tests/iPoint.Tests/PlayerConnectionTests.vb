''' <summary>
''' The player's connection through its own classes (modVars.myServer and the Hoster it makes)
''' against the fixture's Server: each test writes the player's settings file, adds its player on
''' the server as a scheduler would and starts myServer as frmMain does.
''' </summary>
<Collection("server")>
Public Class PlayerConnectionTests
    Implements IDisposable, IClassFixture(Of PlayerConnectionTests.DataFolder)

    ''' <summary>The player's own application data (logs, local database, Upgrade folder).</summary>
    Friend Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ipoint-conn-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly fx As ServerFixture
    Private ReadOnly srv As IServer
    Private ReadOnly sched As Guid
    Private ReadOnly Name As String = "conn-" & Guid.NewGuid.ToString("N").Substring(0, 8)

    Shared Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"))
        Directory.CreateDirectory(Path.Combine(Root, "config"))
    End Sub

    Public Sub New(fixture As ServerFixture)
        fx = fixture
        srv = fx.Client()
        sched = fx.ConnectScheduler("conn-scheduler")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        modVars.myServer.Stop()
        srv.Disconnect(sched)
    End Sub

    ''' <summary>Adds this test's player on the server and starts the player's connection.</summary>
    Private Sub StartPlayer(active As Boolean, Optional auth As String = "", Optional player As Server.Player = Nothing)
        If player Is Nothing Then player = New Server.Player
        player.Name = Name
        srv.AddPlayer(sched, player)
        modVars._configfile = Path.Combine(Root, Name & ".xml")
        fx.StartPlayer(Name, active, auth)
    End Sub

    ''' <summary>
    ''' A wrong authentication string is refused and the refusal is logged; with the right one the
    ''' player connects in the mode its settings ask for and loads its Player.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub Connect_RefusedWithWrongAuthentication_ThenConnectsInItsMode(active As Boolean)
        Dim refusal As String = "Could not connect to server 127.0.0.1:" & fx.Port & ": Invalid authentication string."
        Dim before As Integer = Regex.Matches(PlayerLog(), Regex.Escape(refusal)).Count
        StartPlayer(active, "wrong")
        WaitFor(Function() Regex.Matches(PlayerLog(), Regex.Escape(refusal)).Count > before)
        Assert.False(modVars.myServer.Connected)

        modVars.myServer.ServerAuthenticationString = ""
        WaitFor(Function() modVars.myServer.Connected)
        Assert.Equal(Name, modVars.myPlayer.Player.Name)
        Dim ci As Server.ConnectionInfo = CType(ModServer._playerapplications(modVars.myServer._clientid), Server.ConnectionInfo)
        Assert.Equal(active, ci.ActiveConnection)
        Assert.Equal(active, ci.PlayerApplication IsNot Nothing)
    End Sub

    ''' <summary>A playlist added on the server reaches the player's local database in each mode.</summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub PlaylistAddedOnServer_ReachesLocalDatabase(active As Boolean)
        StartPlayer(active)
        WaitFor(Function() modVars.myServer.Connected)
        srv.AddPlaylist(sched, New Server.Playlist With {.Name = Name & "-added"})
        WaitFor(Function() modVars.myLocalDatabase.Playlists.Cast(Of Server.Playlist).Any(Function(p) p.Name = Name & "-added"))
    End Sub

    ''' <summary>A playlist assigned to the player on the server becomes its current playlist.</summary>
    <Fact>
    Public Sub PlaylistAssignedOnServer_BecomesCurrentPlaylist()
        StartPlayer(False)
        WaitFor(Function() modVars.myServer.Connected)
        srv.AddPlaylist(sched, New Server.Playlist With {.Name = Name & "-now"})
        srv.AddAssignment(sched, New Server.Assignment With {.Player = Name, .Type = Server.AssignmentType.VideoPlaylist, .Playlist = Name & "-now", .Priority = Server.PlaylistPriority.Highest,
            .DateFrom = Today, .DateTo = Today, .Mondays = True, .Tuesdays = True, .Wednesdays = True, .Thursdays = True, .Fridays = True, .Saturdays = True, .Sundays = True})
        WaitFor(Function() modVars.myLocalDatabase.CurrentPlaylist(Server.AssignmentType.VideoPlaylist)?.Name = Name & "-now")
    End Sub

    ''' <summary>
    ''' The server's SynchronizeFolder command makes the player copy its RemoteFolder: new files
    ''' come, a changed one is fetched again, an unchanged one is left, and what the server no
    ''' longer has goes; a file the server lists but cannot read (a broken link) is not held open.
    ''' </summary>
    <Fact>
    Public Sub SynchronizeFolderCommand_CopiesUpdatesAndDeletesFiles()
        Dim remote As String = Path.Combine(Root, Name, "remote")
        Dim local As String = Path.Combine(Root, Name, "local")
        Directory.CreateDirectory(Path.Combine(remote, "sub"))
        Directory.CreateDirectory(local)
        File.WriteAllText(Path.Combine(remote, "a.txt"), "one")
        File.WriteAllText(Path.Combine(remote, "b.txt"), "two")
        File.WriteAllText(Path.Combine(remote, "keep.txt"), "keep")
        File.WriteAllText(Path.Combine(remote, "sub", "c.txt"), "three")
        File.WriteAllText(Path.Combine(local, "stale.txt"), "stale")
        ProgramRun.Run("ln", "-s", Path.Combine(remote, "missing"), Path.Combine(remote, "broken.txt"))
        StartPlayer(False, player:=New Server.Player With {.FolderSynchronization = True, .SynchronizeSchedule = Server.PlayerSynchronizeSchedule.EveryDay, .RemoteFolder = remote, .LocalFolder = local})
        WaitFor(Function() modVars.myServer.Connected)

        srv.SynchronizeFolder(sched, Name)
        WaitFor(Function() File.Exists(Path.Combine(local, "b.txt")) AndAlso Not modVars.mySynchronization.SynchronizationRunning)
        Assert.Equal("one", File.ReadAllText(Path.Combine(local, "a.txt")))
        Assert.Equal("keep", File.ReadAllText(Path.Combine(local, "keep.txt")))
        Assert.Equal("three", File.ReadAllText(Path.Combine(local, "sub", "c.txt")))
        Assert.False(File.Exists(Path.Combine(local, "stale.txt")))
        File.Open(Path.Combine(local, "broken.txt"), FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()

        File.WriteAllText(Path.Combine(remote, "a.txt"), "one changed")
        File.SetLastWriteTimeUtc(Path.Combine(remote, "a.txt"), Date.UtcNow.AddMinutes(1))
        File.Delete(Path.Combine(remote, "b.txt"))
        srv.SynchronizeFolder(sched, Name)
        WaitFor(Function() Not File.Exists(Path.Combine(local, "b.txt")) AndAlso Not modVars.mySynchronization.SynchronizationRunning)
        Assert.Equal("one changed", File.ReadAllText(Path.Combine(local, "a.txt")))
        Assert.Equal("three", File.ReadAllText(Path.Combine(local, "sub", "c.txt")))
        Assert.Equal(1, Regex.Matches(PlayerLog(), Regex.Escape("Synchronizing file " & Path.Combine(remote, "keep.txt"))).Count)
    End Sub

    ''' <summary>A copy of a file that the viewer's stop cuts short leaves no part of it behind.</summary>
    <Fact>
    Public Sub CopyFileCutShortByTheViewersStop_LeavesNoFile()
        ' The server hands out files of its players' remote folders.
        StartPlayer(False, player:=New Server.Player With {.RemoteFolder = Root})
        WaitFor(Function() modVars.myServer.Connected)
        Dim remote As String = Path.Combine(Root, Name & ".bin")
        File.WriteAllBytes(remote, New Byte(99999) {})
        Dim local As String = Path.Combine(Root, Name & "-copy.bin")
        modVars.myViewer.Stopping = True
        Try
            modVars.myIO.CopyFile(Server.AssignmentType.VideoPlaylist, True, modVars._server.FileInfo(modVars.myServer._clientid, remote), local)
        Finally
            modVars.myViewer.Stopping = False
        End Try
        Assert.False(File.Exists(local))
    End Sub

    ''' <summary>When the server drops the player, its next IsAlive fails and it connects again.</summary>
    <Fact>
    Public Sub ServerDropsThePlayer_PlayerConnectsAgain()
        StartPlayer(False)
        WaitFor(Function() modVars.myServer.Connected)
        Dim first As Guid = modVars.myServer._clientid
        modVars.myPlayer.ConnectionDeadAfter = 2
        srv.Disconnect(first)
        WaitFor(Function() modVars.myServer.Connected AndAlso modVars.myServer._clientid <> first)
    End Sub

    ''' <summary>The player's log entries reach the server, which hands them to the schedulers.</summary>
    <Fact>
    Public Sub LogEvent_ReachesTheSchedulers()
        StartPlayer(False)
        WaitFor(Function() modVars.myServer.Connected)
        Dim received As New List(Of Object)
        modVars.myLogging.LogEvent("Hello from " & Name, EventLogEntryType.Information)
        WaitFor(Function()
                    received.AddRange(fx.Drain(sched))
                    Return received.OfType(Of Notifications.tLogPlayerMessage).Any(Function(m) m.Player = Name AndAlso m.Message = "Hello from " & Name)
                End Function)
        ' Entries logged at once, each on its own thread, all reach the log file.
        For i As Integer = 1 To 20
            modVars.myLogging.LogEvent("Burst " & i & " from " & Name, EventLogEntryType.Information)
        Next
        WaitFor(Function() Regex.Matches(PlayerLog(), "Burst \d+ from " & Name).Count = 20)
    End Sub

    ''' <summary>With the player's LogUsage on, a finished play is recorded on the server.</summary>
    <Fact>
    Public Sub UsageWithLogUsageOn_IsRecordedOnTheServer()
        StartPlayer(False, player:=New Server.Player With {.LogUsage = True})
        WaitFor(Function() modVars.myServer.Connected)
        modVars.myLogging.UsageStart(Name & "-list", Server.AssignmentType.VideoPlaylist, "item.jpg")
        modVars.myLogging.UsageStop(Server.AssignmentType.VideoPlaylist)
        WaitFor(Function() fx.Server.GetUsage(ModServer._SystemGuid, {Name}, {0.0}, Today.AddDays(-1), Today.AddDays(1)).Select("Playlist = '" & Name & "-list' AND Item = 'item.jpg'").Length = 1)
    End Sub

    ''' <summary>
    ''' A file the server puts on an active player lands in its Upgrade folder; a name that climbs
    ''' out of that folder is refused and logged.
    ''' </summary>
    <Fact>
    Public Sub PutFile_WritesIntoTheUpgradeFolder_AndRefusesANameOutsideIt()
        StartPlayer(True)
        WaitFor(Function() modVars.myServer.Connected)
        Dim upgrade As String = Path.Combine(Root, "config", "ValneRio", "iPoint Enterprise Edition", "iPoint Player", "Upgrade")
        srv.PutFile(sched, Name, "sub\" & Name & ".txt", {1, 2, 3})
        srv.PutFile(sched, Name, "..\" & Name & ".txt", {4, 5, 6})
        WaitFor(Function() File.Exists(Path.Combine(upgrade, "sub", Name & ".txt")) AndAlso PlayerLog().Contains("put file: File name ..\" & Name & ".txt does not lie within"))
        Assert.Equal({CByte(1), CByte(2), CByte(3)}, File.ReadAllBytes(Path.Combine(upgrade, "sub", Name & ".txt")))
        Assert.False(File.Exists(Path.Combine(upgrade, "..", Name & ".txt")))
    End Sub

    ''' <summary>A deleted player is handled as deleted: it does not replace the player's own settings.</summary>
    <Fact>
    Public Sub PlayerDeletedNotification_IsNotAppliedAsAChange()
        StartPlayer(False)
        WaitFor(Function() modVars.myServer.Connected)
        Dim own As Server.Player = modVars.myPlayer.Player
        Dim deleted As New Server.Player With {.Name = Name, .DBID = -1}
        Call New Hoster().Notifications(New ArrayList From {New Notifications.tPlayer With {.Action = Notifications.EventAction.Deleted, .Player = deleted}})
        Assert.Same(own, modVars.myPlayer.Player)
    End Sub

    ''' <summary>
    ''' A capture of a window reaches the server, which keeps it as the player's thumbnail and
    ''' hands it to the schedulers as a Bitmap.
    ''' </summary>
    <Fact>
    Public Sub ScreenCapture_SendsAThumbnail()
        StartPlayer(False)
        WaitFor(Function() modVars.myServer.Connected)
        Dim received As New List(Of Object)
        ' A window of the test's own: the viewer's window belongs to the viewer's thread.
        Using shown As New Form
            modVars.myServer.ScreenCapture(modVars.myServer._clientid, shown.Handle)
        End Using
        WaitFor(Function()
                    received.AddRange(fx.Drain(sched))
                    Return received.OfType(Of Notifications.tPlayerThumbnail).Any(Function(t) t.Player.Name = Name)
                End Function)
        Dim bytes() As Byte = received.OfType(Of Notifications.tPlayerThumbnail).First(Function(t) t.Player.Name = Name).Thumbnail
        Dim thumbnail As Bitmap = CType(New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(New MemoryStream(bytes)), Bitmap)
        Assert.Equal(320, thumbnail.Width)
        File.Delete(Path.Combine(Path.GetTempPath(), "ValneRio", "iPoint Server", "Thumbnails", Name & ".jpg"))
    End Sub

    ''' <summary>The server's ExitPlayer reaches a passive player's Exit, handed on by its polling.</summary>
    <Fact>
    Public Sub ExitPlayerCommand_ReachesAPassivePlayersExit()
        StartPlayer(False)
        WaitFor(Function() modVars.myServer.Connected)
        srv.ExitPlayer(sched, Name)
        WaitFor(Function() PlayerLog().Contains("Exiting player software"))
    End Sub

    ''' <summary>Removes the player's application data once the class's tests have run.</summary>
    Public Class DataFolder
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(Root, True)
        End Sub
    End Class

    Private Shared Function PlayerLog() As String
        Threading.Thread.Sleep(500)
        Return String.Join("", Directory.GetFiles(Path.Combine(Root, "config"), "Logfile*", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
    End Function
End Class
