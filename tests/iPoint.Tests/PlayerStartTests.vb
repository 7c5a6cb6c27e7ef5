''' <summary>
''' Player.exe started as its README says (mono with MONO_IOMAP=all) under the test run's X
''' display, from its own copy of the program folder and with its own home, so that its settings
''' file and registry stay in a temp folder; it is driven with xdotool as a user would.
''' </summary>
Public Class PlayerStartTests
    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' The first start finds no server configured and asks for one: OK writes the four values
    ''' into "iPoint Player.xml", and the tray form stays up.
    ''' </summary>
    <Fact>
    Public Sub FirstStart_SettingsDialogOK_WritesTheConnectionSettings()
        Using p As New PlayerRun("")
            Dim dialog As String = p.WaitForWindow("^Connection settings$")
            Xdo("windowfocus", dialog)
            Xdo("type", "--delay", "30", "localhost")
            Xdo("key", "Tab", "ctrl+a")
            Xdo("type", "--delay", "30", "8123")
            Xdo("key", "Tab")
            Xdo("type", "--delay", "30", "secret")
            Xdo("key", "Tab", "space", "Return")
            For i As Integer = 1 To 60
                If p.Setting("ServerActiveConnection") IsNot Nothing Then Exit For
                Threading.Thread.Sleep(500)
            Next
            Assert.Equal("localhost", p.Setting("ServerComputerName"))
            Assert.Equal("8123", p.Setting("ServerPortNumber"))
            Assert.Equal("secret", p.Setting("ServerAuthenticationString"))
            Assert.Equal("0", p.Setting("ServerActiveConnection"))
            Assert.False(p.Player.HasExited)
        End Using
    End Sub

    ''' <summary>
    ''' With a server configured the player starts to the tray; Exit in the tray icon's menu ends
    ''' the program.
    ''' </summary>
    <Fact>
    Public Sub TrayMenuExit_EndsThePlayer()
        Dim tray As Process = Process.Start(New ProcessStartInfo("trayer", "--edge top --align left --widthtype pixel --width 30 --heighttype pixel --height 30") With {.UseShellExecute = False})
        Try
            Using p As New PlayerRun("<add key=""ServerComputerName"" value=""localhost"" /><add key=""StartWarningGiven"" value=""1"" />")
                p.WaitForWindow("^iPoint Player$")
                For i As Integer = 1 To 10
                    Threading.Thread.Sleep(1000)
                    Xdo("mousemove", "15", "15", "click", "3")
                    Threading.Thread.Sleep(1000)
                    Xdo("key", "Up", "Return")
                    If p.Player.WaitForExit(5000) Then Exit For
                Next
                Assert.True(p.Player.HasExited)
                Assert.Equal(0, p.Player.ExitCode)
                Assert.Contains("ExitToolStripMenuItem_Click", String.Join("", Directory.GetFiles(p.ConfigFolder, "Logfile*", SearchOption.AllDirectories).Select(AddressOf File.ReadAllText)))
            End Using
        Finally
            tray.Kill()
            tray.WaitForExit()
        End Try
    End Sub

    Private Shared Function Xdo(ParamArray args() As String) As String
        Dim psi As New ProcessStartInfo("xdotool", String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using x As Process = Process.Start(psi)
            Dim output As String = x.StandardOutput.ReadToEnd()
            x.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>Player.exe running from a copy of its folder, with its own home.</summary>
    Private Class PlayerRun
        Implements IDisposable

        Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ipoint-player-" & Guid.NewGuid.ToString("N"))
        Public ReadOnly Player As Process

        ''' <summary>The folder of "iPoint Player.xml": two above the user's application data.</summary>
        Public ReadOnly Property ConfigFolder As String
            Get
                Return Path.Combine(Root, "home", ".config", "ValneRio")
            End Get
        End Property

        Public Sub New(settings As String)
            Dim bin As String = Path.Combine(Root, "bin")
            Directory.CreateDirectory(bin)
            For Each f As String In Directory.GetFiles(Folder)
                If f.EndsWith(".dll") OrElse Path.GetFileName(f).StartsWith("Player.exe") OrElse f.EndsWith("server.exe") Then File.Copy(f, Path.Combine(bin, Path.GetFileName(f)))
            Next
            Directory.CreateDirectory(ConfigFolder)
            If settings <> "" Then File.WriteAllText(Path.Combine(ConfigFolder, "iPoint Player.xml"), "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings>" & settings & "</appSettings></configuration>")
            Dim psi As New ProcessStartInfo("mono", "Player.exe") With {.WorkingDirectory = bin, .UseShellExecute = False}
            psi.EnvironmentVariables("MONO_IOMAP") = "all"
            psi.EnvironmentVariables("HOME") = Path.Combine(Root, "home")
            psi.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(Root, "home", ".config")
            Player = Process.Start(psi)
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

        Public Function WaitForWindow(name As String) As String
            For i As Integer = 1 To 120
                Dim ids As String = Xdo("search", "--name", name)
                If ids <> "" Then
                    Threading.Thread.Sleep(1000)
                    Return ids.Split(ControlChars.Lf)(0)
                End If
                Assert.False(Player.HasExited, "Player.exe ended")
                Threading.Thread.Sleep(500)
            Next
            Throw New TimeoutException("No window " & name)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not Player.HasExited Then Player.Kill()
            Player.WaitForExit()
            Directory.Delete(Root, True)
        End Sub
    End Class
End Class
