''' <summary>
''' Thumbnails, usage, mail alerts, player commands, logging, licence information,
''' each through the published Server as a scheduler or player calls it.
''' </summary>
<Collection("server")>
Public Class ServerServicesTests
    Private ReadOnly fx As ServerFixture
    Private Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance

    Public Sub New(fixture As ServerFixture)
        fx = fixture
    End Sub

    ''' <summary>
    ''' Each call builds a new remoting proxy to the "Connect" endpoint on the fixture's port, so
    ''' every call goes over TCP the way a scheduler or player would make it.
    ''' </summary>
    Private Function Srv() As Server
        Return CType(Activator.GetObject(GetType(Server), "tcp://localhost:" & fx.Port & "/Connect"), Server)
    End Function

    ''' <summary>
    ''' Keeps only 8 hex digits of a new GUID, for example "thumb-1a2b3c4d". Tests share one server
    ''' and database, so names must not collide.
    ''' </summary>
    Private Function Unique(prefix As String) As String
        Return prefix & "-" & Guid.NewGuid.ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' The third argument is True only when an application object is given. Without one the player
    ''' connects passively and gets queued notices instead of direct calls. The returned Guid
    ''' identifies the caller on later calls.
    ''' </summary>
    Private Function ConnectPlayer(name As String, Optional app As IPlayerApplication = Nothing) As Guid
        Return Srv().Connect("*", name, app IsNot Nothing, app, "", New Hashtable)
    End Function

    ''' <summary>Saves a setting as the server itself and gives back its old value.</summary>
    Private Function SetSetting(name As String, value As String) As String
        ' Reads and writes as the server's own system Guid. A missing setting comes back as "", so
        ' restoring it later writes "" rather than removing it.
        Dim old As String = fx.Client().GetSetting(ModServer._SystemGuid, name)
        fx.Client().SaveSetting(ModServer._SystemGuid, name, value)
        Return If(old, "")
    End Function

    ''' <summary>
    ''' Builds the temp-folder path where the server writes a player's thumbnail, named after the
    ''' player with ".jpg" appended.
    ''' </summary>
    Private Function ThumbnailFile(name As String) As String
        Return Path.Combine(Path.GetTempPath(), "ValneRio", "iPoint Server", "Thumbnails", name & ".jpg")
    End Function

    ''' <summary>A player in the database, connected passively, as the server lists it.</summary>
    Private Function AddedPlayer(name As String, ByRef conn As Guid) As Server.Player
        ' Adds the player as the system, then connects by name. It returns the object from the
        ' server's Players list rather than the one passed in, so later calls receive the server's
        ' own copy. If no listed player has the name, it throws.
        Srv().AddPlayer(ModServer._SystemGuid, New Server.Player With {.Name = name, .Description = ""})
        conn = ConnectPlayer(name)
        For Each p As Server.Player In Srv().Players(ModServer._SystemGuid)
            If p.Name = name Then Return p
        Next
        Throw New Exception("player " & name & " not listed")
    End Function

    ''' <summary>
    ''' Serializes a 16x12 bitmap with BinaryFormatter, the form UpdateThumbnail receives. The
    ''' single red pixel keeps the image from being uniform.
    ''' </summary>
    Private Shared Function SerializedBitmap() As Byte()
        Using b As New Drawing.Bitmap(16, 12), ms As New MemoryStream
            b.SetPixel(3, 4, Drawing.Color.Red)
            Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            bf.Serialize(ms, b)
            Return ms.ToArray
        End Using
    End Function

    <Fact>
    Public Sub UpdateThumbnail_SavesJpeg_AndPassesItToSchedulers()
        ' The scheduler connects before the update so that the thumbnail notice lands in its
        ' queue.
        Dim sched As Guid = fx.ConnectScheduler(Unique("sched-thumb"))
        Dim conn As Guid
        Dim name As String = Unique("thumb")
        Dim p As Server.Player = AddedPlayer(name, conn)
        Dim thumb As Byte() = SerializedBitmap()
        Srv().UpdateThumbnail(conn, p, thumb)
        ' The first three bytes must be a JPEG file's start marker. That shows the server
        ' re-encoded the bitmap rather than writing the serialized bytes as they came.
        Dim saved As Byte() = File.ReadAllBytes(ThumbnailFile(name))
        Assert.Equal(New Byte() {&HFF, &HD8, &HFF}, saved.Take(3).ToArray)
        ' Filtering by player name is needed because other tests may have queued thumbnail notices
        ' for schedulers too.
        Dim sent = fx.Drain(sched).OfType(Of Notifications.tPlayerThumbnail).Single(Function(n) n.Player.Name = name)
        ' Schedulers get the bytes exactly as the player sent them, not the JPEG written to disk.
        Assert.Equal(thumb, sent.Thumbnail)
        Assert.True(Srv().ThumbnailNeeded(conn))
        ' A Guid of no connection gets False, while the connected player above gets True.
        Assert.False(Srv().ThumbnailNeeded(Guid.NewGuid))
        File.Delete(ThumbnailFile(name))
        Srv().Disconnect(conn)
        Srv().Disconnect(sched)
    End Sub

    ' The FTP upload and the purge of a stale thumbnail on the 10 s connections timer
    <Fact>
    Public Sub ThumbnailFtpUpload_AndPurgeDeleteLocalAndRemoteCopies()
        ' The FTP server starts first because its port is part of the "FTP server" setting.
        Using ftp As New FtpServer
            Dim olds As New Dictionary(Of String, String)
            ' Each entry is split on "=" and only the first two pieces are used. A value
            ' containing "=" would therefore be cut short; none of these does.
            For Each kv In {"FTP upload mode=2", "FTP server=127.0.0.1:" & ftp.Port, "FTP folder=thumbs", "FTP username=u", "FTP password=p"}
                Dim parts As String() = kv.Split("="c)
                ' The old values are kept so the Finally block can put them back, since settings
                ' persist in the shared server for later tests.
                olds(parts(0)) = SetSetting(parts(0), parts(1))
            Next
            Try
                ' A "/" in a player's name becomes "_" in its thumbnail's name, here and on the FTP site.
                Dim conn As Guid
                Dim name As String = Unique("hall")
                Dim p As Server.Player = AddedPlayer(name & "/a", conn)
                Dim file As String = ThumbnailFile(name & "_a")
                Dim remote As String = "/thumbs/" & name & "_a.jpg"
                Srv().UpdateThumbnail(conn, p, SerializedBitmap())
                ' The upload happens on the server's own threads, so the test polls until the STOR
                ' arrives.
                WaitFor(Function() ftp.Stored.ContainsKey(remote), 10)
                Assert.Equal(IO.File.ReadAllBytes(file), ftp.Stored(remote))
                ' Backdating the file by 5 minutes makes it stale. A later tick of the connections
                ' timer then deletes it locally and on the FTP site. Forty seconds allows several
                ' of those ticks.
                IO.File.SetLastWriteTime(file, Now.AddMinutes(-5))
                WaitFor(Function() ftp.Deleted.Contains(remote), 40)
                Assert.False(IO.File.Exists(file))
                ' A changed player's thumbnail is deleted from the FTP site too.
                fx.Client().EditPlayer(ModServer._SystemGuid, p)
                ' The Deleted queue keeps duplicates. One entry comes from the purge and the
                ' second from EditPlayer, hence a count of 2.
                WaitFor(Function() ftp.Deleted.Where(Function(d) d = remote).Count = 2, 10)
                Srv().Disconnect(conn)
            Finally
                ' Runs even when an assertion fails, so the shared server never keeps the FTP
                ' settings.
                For Each kv In olds
                    SetSetting(kv.Key, kv.Value)
                Next
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UsageLog_IsFoundByGetUsage_AndPurgedByUsagePermanentDelete()
        Dim name As String = Unique("usage")
        Dim conn As Guid = ConnectPlayer(name)
        ' Starting two minutes ago keeps the entry before now, within a range that ends at Today.
        ' The assertion below expects that end date to cover today's entries.
        Dim start As Date = Now.AddMinutes(-2)
        Srv().UsageLog(conn, name, "list", 1, "new.jpg", start, start.AddMinutes(1))
        ' An entry from 2001 is older than any 30-day purge limit, so the archive pass must remove
        ' it.
        Srv().UsageLog(conn, name, "list", 1, "old.jpg", #1/1/2001 10:00:00 AM#, #1/1/2001 10:01:00 AM#)
        ' A lambda rather than a list, so every call queries the server afresh. The expected order
        ' is old before new, that is, by time.
        Dim items = Function() Srv().GetUsage(conn, {name}, {1.0}, #1/1/2000#, Today).Rows.Cast(Of Data.DataRow).Select(Function(r) CStr(r("Item"))).ToList
        Assert.Equal(New String() {"old.jpg", "new.jpg"}, items().ToArray)
        ' The same name under the value 2.0 yields no rows, so rows are filtered by that value as
        ' well as by name.
        Assert.Empty(Srv().GetUsage(conn, {name}, {2.0}, #1/1/2000#, Today).Rows)

        ' The daily archive pass (15 min timer) purges usage older than "Usage Permanent Delete" days.
        Dim old As String = SetSetting("Usage Permanent Delete", "30")
        ' The private due time of the daily archive pass is saved first so that the Finally block
        ' can restore it.
        Dim nextArchive As Reflection.FieldInfo = GetType(Server).GetField("NextArchive", Flags)
        Dim due As Object = nextArchive.GetValue(fx.Server)
        ' A time one minute in the past makes the pass due at once when its handler runs.
        nextArchive.SetValue(fx.Server, Now.AddMinutes(-1))
        ' The timer handler is called by reflection on a background thread, with Nothing as sender
        ' and arguments. Its paced deletes would otherwise block the test for minutes.
        Dim pass As New Threading.Thread(Sub() GetType(Server).GetMethod("_tmrArchive_Elapsed", Flags).Invoke(fx.Server, {Nothing, Nothing})) With {.IsBackground = True}
        pass.Start()
        Try
            ' The pass paces its deletes over some 20 minutes; the old row goes with the first one.
            WaitFor(Function() items().Count = 1, 15)
            Assert.Equal("new.jpg", items()(0))
        Finally
            ' Abort ends the paced pass, and Join waits for it to stop before NextArchive is
            ' restored. Without the Join, the pass could run on against the restored state.
            pass.Abort()
            pass.Join()
            ' Putting back the saved due time leaves the server's archive schedule as it was
            ' before the test.
            nextArchive.SetValue(fx.Server, due)
            SetSetting("Usage Permanent Delete", old)
            Srv().Disconnect(conn)
        End Try
    End Sub

    <Fact>
    Public Sub AddMail_IsSentByTheMailTimer_ThroughSmtp()
        Using sink As New SmtpSink
            Dim olds As New Dictionary(Of String, String)
            ' Same setting-and-restore pattern as the FTP test. The SMTP port is the sink's own
            ' port.
            For Each kv In {"Mail Alert Enabled=1", "Mail Alert From Address=server@example.com", "Mail Alert To Address=admin@example.com", "Mail Alert SMTP Server=127.0.0.1", "Mail Alert SMTP Port=" & sink.Port}
                Dim parts As String() = kv.Split("="c)
                olds(parts(0)) = SetSetting(parts(0), parts(1))
            Next
            Try
                Dim text As String = Unique("alert")
                ' AddMail only queues the alert. The mail timer sends it later, hence the
                ' 30-second wait.
                Srv().AddMail(ModServer._SystemGuid, text)
                ' Other alerts may go out first; quoted-printable lines end in "=".
                Dim mine = Function() sink.Messages.FirstOrDefault(Function(m) m.Replace("=" & vbCrLf, "").Contains(text))
                WaitFor(Function() mine() IsNot Nothing, 30)
                ' The recipient address must appear in the message data the sink stored.
                Assert.Contains("admin@example.com", mine())
            Finally
                For Each kv In olds
                    SetSetting(kv.Key, kv.Value)
                Next
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PlayerCommands_CallActivePlayer_AndQueueForPassivePlayer()
        Dim sched As Guid = fx.ConnectScheduler(Unique("sched-cmd"))
        Dim app As New FakePlayer
        Dim activeName As String = Unique("active")
        Dim passiveName As String = Unique("passive")
        ' Only the active player gets a callback object, so commands reach it as direct calls on
        ' the fake player.
        Dim active As Guid = ConnectPlayer(activeName, app)
        ' The passive player has no callback object, so its commands become notices in its queue.
        Dim passive As Guid = ConnectPlayer(passiveName)
        Dim s As Server = Srv()
        ' Every command goes to both names, so each one is checked on both delivery paths.
        For Each name As String In {activeName, passiveName}
            s.RebootPlayer(sched, name)
            s.ShutdownPlayer(sched, name)
            s.LogoffPlayer(sched, name)
            s.RestartPlayer(sched, name)
            s.StartViewer(sched, name)
            s.StopViewer(sched, name)
            s.ExitPlayer(sched, name)
            s.SynchronizeFolder(sched, name)
            ' Three bytes, so the active player records "PutFile a.txt 3".
            s.PutFile(sched, name, "a.txt", New Byte() {1, 2, 3})
        Next
        ' The clock timer's pass pushes the time to every player (it then sleeps 5 minutes).
        Dim clock As New Threading.Thread(Sub() GetType(Server).GetMethod("_tmrCurrentTime_Elapsed", Flags).Invoke(fx.Server, {Nothing, Nothing})) With {.IsBackground = True}
        clock.Start()

        ' These strings follow the format that FakePlayer records, including SetSystemTime from
        ' the clock pass.
        Dim expected As String() = {"Reboot", "Shutdown", "Logoff", "Restart", "StartViewer", "StopViewer", "Exit", "SynchronizeNow", "PutFile a.txt 3", "SetSystemTime"}
        ' Calls may arrive on remoting threads after the commands return, so the test polls.
        WaitFor(Function() expected.All(Function(c) app.Calls.Contains(c)), 10)
        Dim queued As New List(Of Object)
        Dim types As String() = {"tRebootPlayer", "tShutdownPlayer", "tLogoffPlayer", "tRestartPlayer", "tStartViewer", "tStopViewer", "tExitPlayer", "tSynchronizeFolder", "tPutFile", "tSetSystemTime"}
        WaitFor(Function()
                    ' Each poll appends what the drain returns, so notices seen by earlier polls
                    ' still count.
                    queued.AddRange(fx.Drain(passive))
                    Return types.All(Function(t) queued.Any(Function(n) n.GetType.Name = t))
                End Function, 10)
        ' Only one tPutFile is queued for the passive player, and it carries the original bytes.
        Assert.Equal(New Byte() {1, 2, 3}, queued.OfType(Of Notifications.tPutFile).Single.File)
        ' A caller that has not logged on is refused.
        Dim stranger As Guid = Guid.NewGuid
        ' Each call is made with a Guid no one connected with, so every one must be refused with
        ' the same message.
        For Each c As Action In {Sub() s.Players(stranger), Sub() s.Playlists(stranger), Sub() s.TextMessages(stranger), Sub() s.TextMessageAssignments(stranger),
                                 Sub() s.TickerText(stranger, 1), Sub() s.LogPlayerMessage(stranger, EventLogEntryType.Error, passiveName, "x"),
                                 Sub() s.RebootPlayer(stranger, passiveName), Sub() s.ShutdownPlayer(stranger, passiveName), Sub() s.LogoffPlayer(stranger, passiveName),
                                 Sub() s.RestartPlayer(stranger, passiveName), Sub() s.StartViewer(stranger, passiveName), Sub() s.StopViewer(stranger, passiveName),
                                 Sub() s.ExitPlayer(stranger, passiveName), Sub() s.SynchronizeFolder(stranger, passiveName), Sub() s.PutFile(stranger, passiveName, "a.txt", {1})}
            Assert.Equal("You are not logged on.", Assert.ThrowsAny(Of Exception)(c).Message)
        Next
        s.Disconnect(active)
        s.Disconnect(passive)
        s.Disconnect(sched)
    End Sub

    <Fact>
    Public Sub LogEvent_ReachesLogFileAndSchedulers_AndPlayerMessagesReachSchedulers()
        Dim sched As Guid = fx.ConnectScheduler(Unique("sched-log"))
        Dim app As New FakePlayer
        Dim listener As Guid = ConnectPlayer(Unique("listener"), app)
        Dim nobody As String = Unique("nobody")
        ' The unknown player name makes StartViewer throw to the scheduler. The same refusal is
        ' also logged.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Srv().StartViewer(sched, nobody))
        Assert.Equal("Player " & nobody & " is not connected.", ex.Message)
        ' An active player is told too.
        WaitFor(Function() app.Calls.Any(Function(c) c.StartsWith("LogServerMessage") AndAlso c.Contains(nobody)), 10)
        Dim playerName As String = Unique("logger")
        Dim player As Guid = ConnectPlayer(playerName)
        ' Logs as the connected player. The notice must reach schedulers with the name, type and
        ' text unchanged.
        Srv().LogPlayerMessage(player, EventLogEntryType.Warning, playerName, "disk full")

        ' One drain collects both notices, the server's log message and the player's message.
        Dim queued As List(Of Object) = fx.Drain(sched)
        Dim logged As Notifications.tLogServerMessage = queued.OfType(Of Notifications.tLogServerMessage).Single(Function(n) n.Message.Contains(nobody))
        ' The refusal is logged as an error.
        Assert.Equal(EventLogEntryType.Error, logged.EventType)
        Dim fromPlayer As Notifications.tLogPlayerMessage = queued.OfType(Of Notifications.tLogPlayerMessage).Single(Function(n) n.Player = playerName)
        Assert.Equal("disk full", fromPlayer.Message)
        Assert.Equal(EventLogEntryType.Warning, fromPlayer.EventType)
        ' The log file is named by today's date in the fixture folder. FileShare.ReadWrite lets
        ' the test read it while the server holds it open for writing.
        Using fs As New FileStream(Path.Combine(fx.Folder, "Logfile " & Now.ToString("yyyyMMdd") & ".log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite), r As New StreamReader(fs)
            ' Each logged line starts with the name of the method that failed.
            Assert.Contains("StartViewer: Player " & nobody & " is not connected.", r.ReadToEnd)
        End Using
        Srv().Disconnect(player)
        Srv().Disconnect(listener)
        Srv().Disconnect(sched)
    End Sub

    <Fact>
    Public Sub LicenceInformation_ReportsTheLicenceState()
        Dim sched As Guid = fx.ConnectScheduler(Unique("sched-lic"))
        Dim s As IServer = fx.Client()
        Try
            ' A count of 0 with Date.MinValue must read as a demo. Such a server is not licensed
            ' and reports zero for both limits.
            ServerFixture.SetLicence(fx.Server, 0, Date.MinValue)
            Assert.True(s.IsDemo(sched))
            Assert.False(s.IsLicensed(sched))
            Assert.Equal(Date.MinValue, s.EndDate(sched))
            Assert.Equal(0.0, s.MaxPlayers(sched))
            Assert.Equal(0.0, s.MaxSchedulers(sched))
            ' With a count of 7 and Date.MaxValue the server is licensed, and both limits equal
            ' the count.
            ServerFixture.SetLicence(fx.Server, 7, Date.MaxValue)
            Assert.False(s.IsDemo(sched))
            Assert.True(s.IsLicensed(sched))
            Assert.Equal(Date.MaxValue, s.EndDate(sched))
            Assert.Equal(7.0, s.MaxPlayers(sched))
            Assert.Equal(7.0, s.MaxSchedulers(sched))
            ' Licence queries also require a connected caller.
            Assert.ThrowsAny(Of Exception)(Function() s.IsLicensed(Guid.NewGuid))
        Finally
            ' Sets the licence to 100 with Date.MaxValue so that tests that follow on the shared
            ' server run licensed.
            ServerFixture.SetLicence(fx.Server, 100, Date.MaxValue)
            s.Disconnect(sched)
        End Try
    End Sub

    ''' <summary>An active player's callback object, on the player's own base: it records what the server calls.</summary>
    Public Class FakePlayer
        Inherits PlayerApplication

        ''' <summary>
        ''' A concurrent bag, because the server calls in on remoting threads. It keeps no order, so
        ''' tests only check membership.
        ''' </summary>
        Public ReadOnly Calls As New Concurrent.ConcurrentBag(Of String)

        Public Overrides Sub LogServerMessage(s As String)
            Calls.Add("LogServerMessage " & s)
        End Sub

        Public Overrides Sub SetSystemTime(value As Date)
            Calls.Add("SetSystemTime")
        End Sub
        Public Overrides Sub PutFile(name As String, file() As Byte)
            ' Only the name and byte count are recorded, for example "PutFile a.txt 3".
            Calls.Add("PutFile " & name & " " & file.Length)
        End Sub
        Public Overrides Sub Reboot()
            Calls.Add("Reboot")
        End Sub
        Public Overrides Sub Shutdown()
            Calls.Add("Shutdown")
        End Sub
        Public Overrides Sub Logoff()
            Calls.Add("Logoff")
        End Sub
        Public Overrides Sub Restart()
            Calls.Add("Restart")
        End Sub
        Public Overrides Sub StartViewer()
            Calls.Add("StartViewer")
        End Sub
        Public Overrides Sub StopViewer()
            Calls.Add("StopViewer")
        End Sub
        Public Overrides Sub [Exit]()
            Calls.Add("Exit")
        End Sub
        Public Overrides Sub SynchronizeNow()
            Calls.Add("SynchronizeNow")
        End Sub
    End Class

    ''' <summary>A line-protocol server on 127.0.0.1: Serve answers one client connection at a time.</summary>
    Public MustInherit Class LoopbackServer
        Implements IDisposable

        ''' <summary>
        ''' Port 0 lets the system pick a free port. Clients read the chosen one through Port.
        ''' </summary>
        Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)

        Public Sub New()
            ' Listening starts in the constructor, so Port is valid and clients can connect before
            ' the accept thread runs.
            _listener.Start()
            ' A background thread, so a listener still waiting does not keep the test process
            ' alive.
            Dim t As New Threading.Thread(AddressOf AcceptLoop) With {.IsBackground = True}
            t.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(_listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        ''' <summary>
        ''' Serves one client at a time: the next accept waits until Serve returns. An IOException
        ''' ends only that client's session. The outer catch ends the loop once Dispose stops the
        ''' listener and the accept throws.
        ''' </summary>
        Private Sub AcceptLoop()
            Try
                Do
                    ' AutoFlush sends each reply at once, and CRLF is the line ending these
                    ' protocols use.
                    Using c As TcpClient = _listener.AcceptTcpClient(), r As New StreamReader(c.GetStream), w As New StreamWriter(c.GetStream) With {.AutoFlush = True, .NewLine = vbCrLf}
                        Try
                            Serve(r, w)
                        Catch ex As IOException
                        End Try
                    End Using
                Loop
            Catch ex As Exception
            End Try
        End Sub

        Protected MustOverride Sub Serve(r As StreamReader, w As StreamWriter)

        Public Sub Dispose() Implements IDisposable.Dispose
            _listener.Stop()
        End Sub
    End Class

    ''' <summary>An SMTP sink: it accepts every mail and keeps its data.</summary>
    Public Class SmtpSink
        Inherits LoopbackServer

        Public ReadOnly Messages As New Concurrent.ConcurrentQueue(Of String)

        ''' <summary>
        ''' Every command except DATA and QUIT gets "250 ok". After DATA, lines are read up to a
        ''' lone "." and stored with CRLF. The loop ends on QUIT or when the client closes.
        ''' </summary>
        Protected Overrides Sub Serve(r As StreamReader, w As StreamWriter)
            w.WriteLine("220 sink")
            Dim line As String = r.ReadLine
            While line IsNot Nothing AndAlso Not line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase)
                If line.StartsWith("DATA", StringComparison.OrdinalIgnoreCase) Then
                    w.WriteLine("354 end with .")
                    Dim data As New Text.StringBuilder
                    line = r.ReadLine
                    While line IsNot Nothing AndAlso line <> "."
                        data.Append(line & vbCrLf)
                        line = r.ReadLine
                    End While
                    Messages.Enqueue(data.ToString)
                End If
                ' This reply also answers the end of a message's data.
                w.WriteLine("250 ok")
                line = r.ReadLine
            End While
            w.WriteLine("221 bye")
        End Sub
    End Class

    ''' <summary>An FTP server for passive uploads (STOR) and deletes (DELE); it keeps what it gets.</summary>
    Public Class FtpServer
        Inherits LoopbackServer

        ''' <summary>
        ''' Keyed by the absolute remote path, so a repeated upload replaces the earlier bytes.
        ''' </summary>
        Public ReadOnly Stored As New Concurrent.ConcurrentDictionary(Of String, Byte())
        ''' <summary>
        ''' A queue keeps repeated deletes, so tests can count them.
        ''' </summary>
        Public ReadOnly Deleted As New Concurrent.ConcurrentQueue(Of String)

        Protected Overrides Sub Serve(r As StreamReader, w As StreamWriter)
            ' The data listener opened by the most recent PASV. A STOR without a PASV before it
            ' has no listener.
            Dim data As TcpListener = Nothing
            Dim folder As String = "/"
            w.WriteLine("220 ftp")
            Dim line As String = r.ReadLine
            While line IsNot Nothing
                Dim verb As String = line.Split(" "c)(0).ToUpperInvariant
                Dim arg As String = line.Substring(verb.Length).Trim
                ' A relative argument is joined to the current folder. For example, after "CWD
                ' thumbs" the folder is "/thumbs/", and "STOR x.jpg" stores under "/thumbs/x.jpg".
                Dim target As String = If(arg.StartsWith("/"), arg, folder & arg)
                Select Case verb
                    Case "USER" : w.WriteLine("331 password")
                    Case "PASS" : w.WriteLine("230 logged in")
                    Case "PWD" : w.WriteLine("257 """ & folder & """")
                    Case "CWD"
                        ' The folder is kept with exactly one trailing "/" so that joining in a
                        ' relative name works.
                        folder = target.TrimEnd("/"c) & "/"
                        w.WriteLine("250 ok")
                    Case "PASV"
                        data = New TcpListener(IPAddress.Loopback, 0)
                        data.Start()
                        Dim p As Integer = CType(data.LocalEndpoint, IPEndPoint).Port
                        ' The port is sent as two bytes. For port 50000 that is 195 and 80, since
                        ' 195*256+80 = 50000.
                        w.WriteLine("227 Entering Passive Mode (127,0,0,1," & p \ 256 & "," & p Mod 256 & ")")
                    Case "STOR"
                        w.WriteLine("150 ok")
                        ' Reads the data connection until the client closes it. That close marks
                        ' the end of the file.
                        Using c As TcpClient = data.AcceptTcpClient(), ms As New MemoryStream
                            c.GetStream.CopyTo(ms)
                            Stored(target) = ms.ToArray
                        End Using
                        ' The data listener serves one transfer only, so every upload needs its
                        ' own PASV.
                        data.Stop()
                        w.WriteLine("226 done")
                    Case "DELE"
                        Deleted.Enqueue(target)
                        w.WriteLine("250 deleted")
                    Case "QUIT"
                        w.WriteLine("221 bye")
                        Return
                    ' Any other command, such as TYPE, is simply acknowledged.
                    Case Else : w.WriteLine("200 ok")
                End Select
                line = r.ReadLine
            End While
        End Sub
    End Class
End Class
