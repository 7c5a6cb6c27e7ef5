''' <summary>
''' Player.exe started as its README says (ProgramRun), with its own settings file; where it
''' connects, it connects to the fixture's Server, which a scheduler has told of the player.
''' </summary>
<Collection("server")>
Public Class PlayerStartTests
    Private ReadOnly fx As ServerFixture
    Private ReadOnly Name As String = "start-" & Guid.NewGuid.ToString("N").Substring(0, 8)

    Public Sub New(fixture As ServerFixture)
        fx = fixture
    End Sub

    ''' <summary>
    ''' The first start finds no server configured and asks for one: a letter typed into the port
    ''' is not taken, OK writes the four values into "iPoint Player.xml", and the tray form stays up.
    ''' </summary>
    <Fact>
    Public Sub FirstStart_SettingsDialogOK_WritesTheConnectionSettings()
        Using p As New PlayerRun("")
            Dim dialog As String = p.WaitForWindow("^Connection settings$")
            Xdo("windowfocus", dialog)
            Xdo("type", "--delay", "30", "localhost")
            Xdo("key", "Tab", "ctrl+a")
            Xdo("type", "--delay", "30", "81x23")
            Xdo("key", "Tab")
            Xdo("type", "--delay", "30", "secret")
            Xdo("key", "Tab", "space", "Return")
            WaitFor(Function() p.Setting("ServerActiveConnection") IsNot Nothing, 30)
            Assert.Equal("localhost", p.Setting("ServerComputerName"))
            Assert.Equal("8123", p.Setting("ServerPortNumber"))
            Assert.Equal("secret", p.Setting("ServerAuthenticationString"))
            Assert.Equal("0", p.Setting("ServerActiveConnection"))
            Assert.False(p.Program.HasExited)
        End Using
    End Sub

    ''' <summary>
    ''' With a server configured the player starts to the tray, also from a local database that a
    ''' broken-off save has cut short; Exit in the tray icon's menu ends the program.
    ''' </summary>
    <Fact>
    Public Sub TrayMenuExit_EndsThePlayer()
        Dim tray As Process = StartTray()
        Dim saved As New DataSet
        saved.Tables.Add("Player").Columns.Add("ID", GetType(Double))
        saved.Tables("Player").Rows.Add(1.0)
        Dim cut As New StringWriter
        saved.WriteXml(cut, XmlWriteMode.WriteSchema)
        Try
            Using p As New PlayerRun("<add key=""ServerComputerName"" value=""localhost"" /><add key=""StartWarningGiven"" value=""1"" />", cut.ToString.Substring(0, cut.ToString.Length - 30))
                p.WaitForWindow("^iPoint Player$")
                For i As Integer = 1 To 10
                    Threading.Thread.Sleep(1000)
                    Xdo("mousemove", "15", "15", "click", "3")
                    Threading.Thread.Sleep(1000)
                    Xdo("key", "Up", "Return")
                    If p.Program.WaitForExit(5000) Then Exit For
                Next
                Assert.True(p.Program.HasExited)
                Assert.Equal(0, p.Program.ExitCode)
                Assert.Contains("ExitToolStripMenuItem_Click", p.Log())
            End Using
        Finally
            tray.Kill()
            tray.WaitForExit()
        End Try
    End Sub

    ''' <summary>The server's ExitPlayer to an active player, its icon in the tray, ends its program.</summary>
    <Fact>
    Public Sub ExitPlayerCommand_EndsAnActivePlayer()
        Dim sched As Guid = fx.ConnectScheduler("start-scheduler")
        Dim tray As Process = StartTray()
        Try
            Using p As New PlayerRun(Connection(sched, True))
                WaitFor(Function() p.Log().Contains("Connected to server"), 60)
                fx.Client().ExitPlayer(sched, Name)
                Assert.True(p.Program.WaitForExit(20000))
            End Using
        Finally
            tray.Kill()
            tray.WaitForExit()
        End Try
        fx.Client().Disconnect(sched)
    End Sub

    ''' <summary>
    ''' ScreenSaverActive=1 written into the settings file starts the viewer in screensaver mode; it
    ''' runs until the pointer leaves the place where the viewer parked it, and then writes
    ''' ScreenSaverActive=0 back.
    ''' </summary>
    <Fact>
    Public Sub ScreenSaverActiveInTheSettingsFile_StartsTheViewer_UntilThePointerMoves()
        Dim sched As Guid = fx.ConnectScheduler("start-scheduler")
        Xdo("mousemove", "0", "0")
        Using p As New PlayerRun(Connection(sched, False))
            WaitFor(Function() p.Log().Contains("Connected to server"), 60)
            Dim settings As String = Path.Combine(p.ConfigFolder, "iPoint Player.xml")
            File.WriteAllText(settings, File.ReadAllText(settings).Replace("</appSettings>", "<add key=""ScreenSaverActive"" value=""1"" /></appSettings>"))
            WaitFor(Function() p.Log().Contains("ScreenSaverMode=True"), 30)
            WaitFor(Function() Xdo("getmouselocation").StartsWith("x:" & (Screen.PrimaryScreen.Bounds.Width - 1) & " "), 30)
            Threading.Thread.Sleep(2000)
            Assert.DoesNotContain("Screen saver ended", p.Log())
            Xdo("mousemove", "100", "100")
            WaitFor(Function() p.Log().Contains("Screen saver ended by mouse movement") AndAlso p.Setting("ScreenSaverActive") = "0", 10)
        End Using
        fx.Client().Disconnect(sched)
    End Sub

    ''' <summary>The settings of a player that connects to the fixture's Server, added there as Name.</summary>
    Private Function Connection(sched As Guid, active As Boolean) As String
        fx.Client().AddPlayer(sched, New Server.Player With {.Name = Name})
        Return "<add key=""ServerComputerName"" value=""127.0.0.1"" /><add key=""ServerPortNumber"" value=""" & fx.Port & """ />" &
            "<add key=""ServerActiveConnection"" value=""" & If(active, "1", "0") & """ /><add key=""PlayerComputerName"" value=""" & Name & """ />" &
            "<add key=""StartWarningGiven"" value=""1"" />"
    End Function

    ''' <summary>A tray on the display, as a desktop has, for the player's tray icon.</summary>
    Private Shared Function StartTray() As Process
        Return Process.Start(New ProcessStartInfo("trayer", "--edge top --align left --widthtype pixel --width 30 --heighttype pixel --height 30") With {.UseShellExecute = False})
    End Function

    Private Shared Function Xdo(ParamArray args() As String) As String
        Return ProgramRun.Run("xdotool", args)
    End Function

    ''' <summary>Player.exe with the settings given, started.</summary>
    Private Class PlayerRun
        Inherits ProgramRun

        ''' <summary>The folder of "iPoint Player.xml": two above the user's application data.</summary>
        Public ReadOnly Property ConfigFolder As String
            Get
                Return Path.Combine(Root, "home", ".config", "ValneRio")
            End Get
        End Property

        Public Sub New(settings As String, Optional localDatabase As String = "")
            MyBase.New("Player.exe", "server.exe")
            Directory.CreateDirectory(Path.Combine(ConfigFolder, "iPoint Player"))
            If settings <> "" Then File.WriteAllText(Path.Combine(ConfigFolder, "iPoint Player.xml"), "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings>" & settings & "</appSettings></configuration>")
            If localDatabase <> "" Then File.WriteAllText(Path.Combine(ConfigFolder, "iPoint Player", "iPoint Player local database.xml"), localDatabase)
            Start()
        End Sub

        ''' <summary>The value of a key in "iPoint Player.xml", or Nothing.</summary>
        Public Function Setting(key As String) As String
            Try
                Dim doc As New Xml.XmlDocument
                doc.Load(Path.Combine(ConfigFolder, "iPoint Player.xml"))
                Return doc.SelectSingleNode("/configuration/appSettings/add[@key='" & key & "']/@value")?.Value
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>The player's log.</summary>
        Public Function Log() As String
            Return String.Join("", Directory.GetFiles(ConfigFolder, "Logfile*", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText))
        End Function
    End Class
End Class
