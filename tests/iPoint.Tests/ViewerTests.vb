''' <summary>
''' The player in this process, joined as Player.exe joins it: the program's modules, the tray
''' form with the settings folder its Load names (in a temp folder), and the player connected to
''' the fixture's Server, which has its playlists and assignments as a scheduler adds them; the
''' viewer is started by the tray menu's Start viewer. The tray form is not loaded here: its Load
''' ends other copies of the program, which for a test host are every test host of the machine.
''' </summary>
<Collection("server")>
Public Class ViewerTests
    Implements IDisposable

    Friend Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ipoint-viewer-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Main As frmMain
    Friend ReadOnly fx As ServerFixture
    Friend ReadOnly sched As Guid
    ''' <summary>This test's player and the prefix of its playlists on the server.</summary>
    Friend ReadOnly Name As String = "viewer-" & Guid.NewGuid.ToString("N").Substring(0, 8)

    Shared Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Root)
    End Sub

    Public Sub New(fixture As ServerFixture)
        fx = fixture
        sched = fx.ConnectScheduler("viewer-scheduler")
        Main = New frmMain
        _mainform = Main
        _configfile = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(FileIO.SpecialDirectories.CurrentUserApplicationData)), "iPoint Player.xml")
        Directory.CreateDirectory(Path.GetDirectoryName(_configfile))
    End Sub

    ''' <summary>The tray menu's Exit, which closes the viewer through its DialogResult.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Main.ExitToolStripMenuItem.PerformClick()
        WaitFor(Function() Not myViewer.Visible AndAlso Not myViewer.IsHandleCreated, 20)
        myServer.Stop()
        fx.Client().Disconnect(sched)
    End Sub

    ''' <summary>
    ''' Two pictures played in place, in turn, each for the playlist's AdvanceTime, and the first
    ''' again, until the time slot ends; a picture no longer shown is let go; the player's sound off
    ''' reaches the sound device, and with nothing left to show the monitor's energy saving starts.
    ''' </summary>
    <Fact>
    Public Sub ImagePlaylist_ShowsItsItemsInTurn_UntilItsTimeSlotEnds()
        Dim slotEnd As Date = Now.AddSeconds(45)
        slotEnd = slotEnd.AddTicks(-(slotEnd.Ticks Mod TimeSpan.TicksPerSecond))
        Connect(Assignment(1, "images", 2, slotEnd.AddMinutes(-5), slotEnd.AddSeconds(-1), Picture("red.png", 60, Color.Red), Picture("blue.png", 40, Color.Blue)))
        StartViewer()
        WaitFor(Function() ShownWidth() = 60, 30)
        Dim first As Image = myViewer.PictureBox1.Image
        WaitFor(Function() ShownWidth() = 40, 4)
        Assert.Throws(Of ArgumentException)(Function() first.Width)
        WaitFor(Function() ShownWidth() = 60, 4)
        Assert.True(myViewer.PictureBox1.Visible)
        Assert.True(New AudioSwitcher.AudioApi.CoreAudio.CoreAudioController().DefaultPlaybackDevice.IsMuted)
        WaitFor(Function() myViewer.VideoLayer.Playlist Is Nothing AndAlso myViewer.PictureBox1.Image Is Nothing, CInt((slotEnd - Now).TotalSeconds) + 5)
        Assert.True(Now >= slotEnd)
        Assert.True(ViewerMember(Of System.Timers.Timer)("_tmrMonitorEnergy").Enabled)
    End Sub

    ''' <summary>
    ''' Pictures of a playlist copied to the player are shown: one fetched from the server, one
    ''' taken from the folder cache, which is taken once more, once, when its cache copy is renewed.
    ''' A copy whose file goes from the server while it is fetched lets go of its local file.
    ''' </summary>
    <Fact>
    Public Sub CopiedPicture_IsShown()
        Dim asg As Object() = Assignment(1, "copied", 1, Today, Today, Picture("green.png", 50, Color.Green), Picture("yellow.png", 70, Color.Yellow))
        CType(asg(0), Server.Playlist).CopyLocal = True
        Dim cached As String = Path.Combine(Root, "cache", "yellow.png")
        Directory.CreateDirectory(Path.GetDirectoryName(cached))
        File.Copy(Path.Combine(Root, "yellow.png"), cached, True)
        Connect(asg)
        myPlayer.Player.FolderSynchronization = True : myPlayer.Player.RemoteFolder = Root : myPlayer.Player.LocalFolder = Path.GetDirectoryName(cached)
        StartViewer()
        WaitFor(Function() ShownWidth() = 50, 30)
        WaitFor(Function() ShownWidth() = 70, 5)
        Assert.DoesNotContain("Failed to update image", String.Join("", Directory.GetFiles(myLogging.LogFolder(), "Logfile*").Select(AddressOf File.ReadAllText)))
        Dim copies As String = Directory.GetDirectories(Root, CStr(myViewer.VideoLayer.Playlist.PlaylistID), SearchOption.AllDirectories).Single()
        File.SetLastWriteTimeUtc(cached, Date.UtcNow.AddMinutes(1))
        Thread.Sleep(8000)
        Assert.Equal(3, Directory.GetFiles(copies).Length)

        Dim gone As String = Picture("gone.png", 10, Color.Gray), local As String = Path.Combine(Root, "gone-copy.png")
        Dim info As IOFileInfo = myIO.FileInfo(gone)
        File.Delete(gone)
        Assert.ThrowsAny(Of Exception)(Sub() myIO.CopyFile(Server.AssignmentType.VideoPlaylist, True, info, local))
        File.Open(local, FileMode.Open, FileAccess.ReadWrite).Dispose()
    End Sub

    ''' <summary>
    ''' The media player stand-in ends each item after a second: the video and the audio
    ''' playlist each move on to their second file and back to their first.
    ''' </summary>
    <Fact>
    Public Sub VideoAndAudioPlaylists_MoveOnWhenAnItemEnds()
        Dim v1 As String = Touch("one.avi"), v2 As String = Touch("two.avi"), a1 As String = Touch("one.mp3"), a2 As String = Touch("two.mp3")
        Connect(Assignment(1, "videos", 5, Today, Today, v1, v2), Assignment(2, "songs", 5, Today, Today, a1, a2))
        StartViewer()
        WaitFor(Function() myViewer.wmvideo.URL = v1 AndAlso myViewer.wmvideo.Visible, 30)
        WaitFor(Function() myViewer.wmvideo.URL = v2, 5)
        WaitFor(Function() myViewer.wmvideo.URL = v1, 5)
        WaitFor(Function() myViewer.wmAudio.URL = a2, 5)
        Assert.True(myViewer.wmAudio.settings.mute)
    End Sub

    ''' <summary>
    ''' The shown viewer fills its monitor and answers in its own message loop: Stop in its menu
    ''' stops and hides it, also while it waits behind its splash for a server it does not have yet;
    ''' the tray's Start viewer shows it again, running its loop on a new thread.
    ''' </summary>
    <Fact>
    Public Sub ViewerMenuStop_StopsTheViewer_AndTheTrayStartsItAgain()
        StartViewer()
        WaitFor(Function() myViewer.Modal AndAlso myViewer.Running, 30)
        Thread.Sleep(5000)
        Assert.True(myViewer.ProgressBar1.Visible)
        myViewer.BeginInvoke(New MethodInvoker(Sub() myViewer.ExitToolStripMenuItem.PerformClick()))
        WaitFor(Function() Not myViewer.Running AndAlso Not myViewer.Visible AndAlso Not myViewer.IsHandleCreated, 10)
        Thread.Sleep(1000)
        Assert.Null(myViewer.VideoLayer)
        Connect()
        StartViewer()
        WaitForStarted()
        Assert.Equal(Screen.PrimaryScreen.Bounds, myViewer.Bounds)
        myViewer.BeginInvoke(New MethodInvoker(Sub() myViewer.ExitToolStripMenuItem.PerformClick()))
        WaitFor(Function() Not myViewer.Running AndAlso Not myViewer.Visible AndAlso Not myViewer.IsHandleCreated, 10)
        Assert.Null(myViewer.VideoLayer)
        StartViewer()
        WaitForStarted()
        Assert.True(myViewer.BeginInvoke(New MethodInvoker(Sub() myViewer.Refresh())).AsyncWaitHandle.WaitOne(5000))
    End Sub

    ''' <summary>
    ''' The started viewer parks the pointer at the right edge of its screen, and its watchdog,
    ''' when it finds no slide show, is armed again for its next round.
    ''' </summary>
    <Fact>
    Public Sub Viewer_ParksThePointer_AndItsWatchdogReArms()
        Connect()
        StartViewer()
        WaitForStarted()
        Assert.Equal(New Point(ScreenXmax - 1, ScreenYmax \ 2), Cursor.Position)
        Dim watchdog As System.Timers.Timer = ViewerMember(Of System.Timers.Timer)("_tmrWatchDog")
        watchdog.Stop()
        GetType(frmViewer).GetMethod("_tmrWatchDog_Elapsed", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(myViewer, {watchdog, Nothing})
        Assert.True(watchdog.Enabled)
    End Sub

    Friend Sub StartViewer()
        Main.StartToolStripMenuItem_Click(Nothing, Nothing)
    End Sub

    ''' <summary>The viewer in its loop, past its splash and the rest of its start.</summary>
    Friend Shared Sub WaitForStarted()
        WaitFor(Function() myViewer.Modal AndAlso myViewer.Running AndAlso Not myViewer.ProgressBar1.Visible, 30)
        Thread.Sleep(1000)
    End Sub

    Private Shared Function ViewerMember(Of T)(name As String) As T
        Return CType(GetType(frmViewer).GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(myViewer), T)
    End Function

    Private Shared Function ShownWidth() As Integer
        Dim img As Image = myViewer.PictureBox1.Image
        Return If(img Is Nothing, 0, img.Width)
    End Function

    ''' <summary>A picture of one colour, as the player's files stand on disk.</summary>
    Private Shared Function Picture(name As String, width As Integer, c As Color) As String
        Dim file As String = Path.Combine(Root, name)
        Using b As New Bitmap(width, 30)
            Using g As Graphics = Graphics.FromImage(b)
                g.Clear(c)
            End Using
            b.Save(file, Imaging.ImageFormat.Png)
        End Using
        Return file
    End Function

    Private Shared Function Touch(name As String) As String
        Dim file As String = Path.Combine(Root, name)
        IO.File.WriteAllText(file, "")
        Return file
    End Function

    ''' <summary>
    ''' A playlist of the files, played in place, with its assignment from slot start to end on
    ''' every day (whole days when both are midnight); type is 1 video, 2 audio.
    ''' </summary>
    Friend Shared Function Assignment(type As Integer, name As String, advance As Double, slotStart As Date, slotEnd As Date, ParamArray files() As String) As Object()
        Dim pl As New Server.Playlist With {.Name = name, .Description = "", .Type = type, .AdvanceTime = advance, .CopyLocal = False, .Selection = 1}
        Dim asg As New Server.Assignment With {.Type = type, .Priority = 100,
            .DateFrom = Today, .DateTo = Today, .TimeFrom = slotStart.TimeOfDay, .TimeTo = slotEnd.TimeOfDay,
            .Mondays = True, .Tuesdays = True, .Wednesdays = True, .Thursdays = True, .Fridays = True, .Saturdays = True, .Sundays = True}
        Return {pl, Items(files), asg}
    End Function

    ''' <summary>A playlist's items: the files in their order, never expiring.</summary>
    Friend Shared Function Items(ParamArray files() As String) As Collection
        Dim result As New Collection
        For i As Integer = 0 To files.Length - 1
            result.Add(New Server.PlaylistItem With {.Sequence = i + 1, .Filename = files(i), .Folder = "", .Description = "", .Expiration = #12/31/9999#})
        Next
        Return result
    End Function

    ''' <summary>
    ''' This test's player on the server with the playlists and their assignments, added as a
    ''' scheduler adds them, and the player connected to it as Player.exe connects (passive).
    ''' </summary>
    Friend Sub Connect(ParamArray assignments()() As Object)
        Dim srv As IServer = fx.Client()
        srv.AddPlayer(sched, New Server.Player With {.Name = Name, .TempFolder = Root, .SoundEnabled = False, .SoundVolume = 30, .MonitorEnergySaveMode = True})
        For Each a As Object() In assignments
            Dim pl As Server.Playlist = CType(a(0), Server.Playlist)
            pl.Name = Name & "-" & pl.Name
            srv.AddPlaylist(sched, pl)
            pl = srv.Playlists(sched).Cast(Of Server.Playlist).Single(Function(p) p.Name = pl.Name)
            srv.SavePlaylistItems(sched, pl, CType(a(1), Collection))
            Dim asg As Server.Assignment = CType(a(2), Server.Assignment)
            asg.Player = Name
            asg.Playlist = pl.Name
            srv.AddAssignment(sched, asg)
        Next
        fx.StartPlayer(Name, False)
        WaitFor(Function() myServer.Connected, 30)
    End Sub
End Class
