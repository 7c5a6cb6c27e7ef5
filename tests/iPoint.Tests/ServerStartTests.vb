''' <summary>
''' Starts the server executable under mono in a fresh copy of its folder, with pristine copies of
''' both databases. A temporary machine-wide settings file points the server at a free port. A lock
''' file makes concurrent test runs take turns with that file, which is restored and unlocked as
''' soon as the port accepts connections. A player connecting over remoting must then be refused
''' with a licence error. The process is killed in Finally even when the test fails.
''' </summary>
<Collection("server")>
Public Class ServerStartTests
    Private ReadOnly fx As ServerFixture

    Public Sub New(fixture As ServerFixture)
        fx = fixture
    End Sub

    ''' <summary>
    ''' server.exe started in a copy of its folder publishes the Server on the port from its
    ''' settings file, and the licensing stand-in's refusal reaches the client.
    ''' </summary>
    <Fact>
    Public Sub ServerExe_PublishesServer_AndRefusesUnlicensedClient()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "ipoint-server-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        For Each f As String In {"server.exe", "ValneRio.Library.dll", "site.xml"}
            File.Copy(Path.Combine(fx.Folder, f), Path.Combine(dir, f))
        Next
        For Each db As String In {"database.mdb", "usage.mdb"}
            File.Copy(Path.Combine(fx.Folder, "pristine", db), Path.Combine(dir, db))
        Next
        Dim port As Integer = ServerFixture.FreePort()
        Dim config As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ValneRio", "iPoint Enterprise Edition.xml")
        ' The settings file is the machine's own: test runs side by side take turns with it.
        Dim lock As String = Path.Combine(Path.GetTempPath(), "ipoint-server-settings.lock")
        ' Tries for up to about 60 seconds, at 100 ms a try. CreateNew fails while another run
        ' holds the lock.
        For i As Integer = 1 To 600
            Try
                File.Open(lock, FileMode.CreateNew).Dispose()
                Exit For
            Catch e As IOException
                ' A lock more than 2 minutes old is treated as left behind and deleted.
                If File.GetCreationTimeUtc(lock) < DateTime.UtcNow.AddMinutes(-2) Then File.Delete(lock)
                Threading.Thread.Sleep(100)
            End Try
        Next
        ' Nothing marks that no settings file existed, so the restore deletes the file instead of
        ' rewriting it.
        Dim saved As String = If(File.Exists(config), File.ReadAllText(config), Nothing)
        Directory.CreateDirectory(Path.GetDirectoryName(config))
        File.WriteAllText(config, "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings><add key=""ServerPortNumber"" value=""" & port & """ /></appSettings></configuration>")
        Dim p As Process = Process.Start(New ProcessStartInfo("mono", "server.exe") With {.WorkingDirectory = dir, .UseShellExecute = False})
        Try
            ' Polls for up to 30 seconds until the server accepts TCP connections.
            For i As Integer = 1 To 60
                Try
                    Using c As New System.Net.Sockets.TcpClient("127.0.0.1", port)
                    End Using
                    Exit For
                Catch e As System.Net.Sockets.SocketException
                    Threading.Thread.Sleep(500)
                End Try
            Next
            If saved Is Nothing Then File.Delete(config) Else File.WriteAllText(config, saved)
            File.Delete(lock)
            Dim srv As IServer = CType(Activator.GetObject(GetType(Server), "tcp://localhost:" & port & "/Connect"), IServer)
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() srv.Connect("*", "player1", False, CType(Nothing, IPlayerApplication), "", New Hashtable))
            Assert.StartsWith("License problem.", ex.Message)
        Finally
            p.Kill()
            p.WaitForExit()
        End Try
    End Sub
End Class
