''' <summary>Settings, their cache and notice to clients; mapped drives.</summary>
<Collection("server")>
Public Class SettingsTests
    Private ReadOnly fx As ServerFixture

    Public Sub New(fixture As ServerFixture)
        fx = fixture
    End Sub

    ''' <summary>
    ''' A saved setting is read back and a passive scheduler is told of it (tServerSettingEvent).
    ''' Settings are cached: a value changed behind the server's back is read only once a save has
    ''' dropped the cache, also when a read failed in between. Saving "Mapped Network Drive Z"
    ''' reloads the drive letters, so a player's remote folder "X:\media" is listed at the root
    ''' mapped to X.
    ''' </summary>
    <Fact>
    Public Sub SaveSetting_NotifiesAndDropsCache_MappedDriveReachesPlayers()
        Dim srv As IServer = fx.Client()
        Dim sched As Guid = fx.ConnectScheduler("settings-scheduler")
        Dim share As String = Path.Combine(Path.GetTempPath(), "ipoint-share-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(share, "media"))
        srv.AddPlayer(sched, New Server.Player With {.Name = "settings-player", .RemoteFolder = "X:\media"})
        Try
            srv.GetNotifications(sched)
            srv.SaveSetting(sched, "settings-test", "one")
            Assert.Equal("one", srv.GetSetting(sched, "settings-test"))
            Dim sent As Notifications.tServerSettingEvent = fx.Drain(sched).OfType(Of Notifications.tServerSettingEvent).Single
            Assert.Equal({"settings-test", "one"}, {sent.Name, CStr(sent.Value)})

            TestData.Execute(Path.Combine(fx.Folder, "database.mdb"), "UPDATE TblSettings SET [Value]=? WHERE Name=?", "two", "settings-test")
            Assert.Equal("one", srv.GetSetting(sched, "settings-test"))
            srv.SaveSetting(sched, "Mapped Network Drive X", share)
            TestData.Execute(Path.Combine(fx.Folder, "database.mdb"), "ALTER TABLE TblSettings RENAME TO TblSettingsGone")
            Try
                Assert.ThrowsAny(Of Exception)(Function() srv.GetSetting(sched, "settings-test"))
            Finally
                TestData.Execute(Path.Combine(fx.Folder, "database.mdb"), "ALTER TABLE TblSettingsGone RENAME TO TblSettings")
            End Try
            Assert.Equal("two", srv.GetSetting(sched, "settings-test"))

            srv.SaveSetting(sched, "Mapped Network Drive Z", "")
            Dim player As Server.Player = srv.Players(sched).Cast(Of Server.Player).Single(Function(p) p.Name = "settings-player")
            Assert.Equal(share & "\media", player.RemoteFolder)
        Finally
            srv.DeletePlayer(sched, srv.Players(sched).Cast(Of Server.Player).Single(Function(p) p.Name = "settings-player"))
            srv.SaveSetting(sched, "Mapped Network Drive X", "")
            srv.SaveSetting(sched, "Mapped Network Drive Z", "")
            srv.SaveSetting(sched, "settings-test", "")
            srv.Disconnect(sched)
            Directory.Delete(share, True)
        End Try
    End Sub
End Class
