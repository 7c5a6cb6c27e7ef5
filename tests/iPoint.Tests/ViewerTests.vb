''' <summary>
''' The player in this process, joined as Player.exe joins it: the program's modules, the tray
''' form with the settings folder its Load names (in a temp folder), and the player's local data
''' filled as the connection fills it; the viewer is started by the tray menu's Start viewer.
''' The tray form is not loaded here: its Load ends other copies of the program, which for a test
''' host are every test host of the machine. The viewer takes the screen and the pointer, so
''' these tests run alone.
''' </summary>
<Collection("viewer")>
Public Class ViewerTests
    Implements IDisposable

    Friend Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ipoint-viewer-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Main As frmMain

    Shared Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Root)
    End Sub

    Public Sub New()
        Main = New frmMain
        _mainform = Main
        _configfile = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(FileIO.SpecialDirectories.CurrentUserApplicationData)), "iPoint Player.xml")
        Directory.CreateDirectory(Path.GetDirectoryName(_configfile))
    End Sub

    ''' <summary>The tray menu's Exit, which closes the viewer through its DialogResult.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Main.ExitToolStripMenuItem.PerformClick()
        WaitFor(Function() Not myViewer.Visible AndAlso Not myViewer.IsHandleCreated, 20)
    End Sub

    ''' <summary>
    ''' Two pictures in turn, each for the playlist's AdvanceTime, until the time slot ends; the
    ''' player's sound off reaches the sound device, and with nothing left to show the monitor's
    ''' energy saving starts.
    ''' </summary>
    <Fact>
    Public Sub ImagePlaylist_ShowsItsItemsInTurn_UntilItsTimeSlotEnds()
        Dim slotEnd As Date = Now.AddSeconds(25)
        slotEnd = slotEnd.AddTicks(-(slotEnd.Ticks Mod TimeSpan.TicksPerSecond))
        Connect(Assignment(1, "images", 2, slotEnd.AddMinutes(-5), slotEnd.AddSeconds(-1), Picture("red.png", 60, Color.Red), Picture("blue.png", 40, Color.Blue)))
        StartViewer()
        WaitFor(Function() ShownWidth() = 60, 30)
        WaitFor(Function() ShownWidth() = 40, 4)
        Assert.True(myViewer.PictureBox1.Visible)
        Assert.True(New AudioSwitcher.AudioApi.CoreAudio.CoreAudioController().DefaultPlaybackDevice.IsMuted)
        WaitFor(Function() myViewer.VideoLayer.Playlist Is Nothing AndAlso myViewer.PictureBox1.Image Is Nothing, CInt((slotEnd - Now).TotalSeconds) + 5)
        Assert.True(Now >= slotEnd)
        Assert.True(ViewerMember(Of System.Timers.Timer)("_tmrMonitorEnergy").Enabled)
    End Sub

    ''' <summary>
    ''' The media player stand-in ends each item after a second: the video and the audio
    ''' playlist each move on to their second file.
    ''' </summary>
    <Fact>
    Public Sub VideoAndAudioPlaylists_MoveOnWhenAnItemEnds()
        Dim v1 As String = Touch("one.avi"), v2 As String = Touch("two.avi"), a1 As String = Touch("one.mp3"), a2 As String = Touch("two.mp3")
        Connect(Assignment(1, "videos", 5, Today, Today, v1, v2), Assignment(2, "songs", 5, Today, Today, a1, a2))
        StartViewer()
        WaitFor(Function() myViewer.wmvideo.URL = v1 AndAlso myViewer.wmvideo.Visible, 30)
        WaitFor(Function() myViewer.wmvideo.URL = v2, 5)
        WaitFor(Function() myViewer.wmAudio.URL = a2, 5)
        Assert.True(myViewer.wmAudio.settings.mute)
    End Sub

    ''' <summary>
    ''' The shown viewer fills its monitor and answers in its own message loop: Stop in its menu
    ''' stops and hides it; the tray's Start viewer shows it again, running its loop on a new thread.
    ''' </summary>
    <Fact>
    Public Sub ViewerMenuStop_StopsTheViewer_AndTheTrayStartsItAgain()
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
    ''' A playlist of the files, played in place, assigned to this player from slot start to end
    ''' on every day (whole days when both are midnight); id is also the type: 1 video, 2 audio.
    ''' </summary>
    Friend Shared Function Assignment(id As Integer, name As String, advance As Double, slotStart As Date, slotEnd As Date, ParamArray files() As String) As Object()
        Dim pl As New Server.Playlist With {.DBID = id, .Name = name, .Type = id, .AdvanceTime = advance, .CopyLocal = False, .Selection = 1}
        Dim items As New List(Of Server.PlaylistItem)
        For i As Integer = 0 To files.Length - 1
            items.Add(New Server.PlaylistItem With {.DBID = id * 10 + i, .PlaylistID = id, .Sequence = i + 1, .Filename = files(i), .Expiration = #12/31/9999#})
        Next
        Dim asg As New Server.Assignment With {.DBID = id, .Player = myPlayer.PlayerName, .Type = id, .Playlist = name, .Priority = 100,
            .DateFrom = Today, .DateTo = Today, .TimeFrom = slotStart.TimeOfDay, .TimeTo = slotEnd.TimeOfDay,
            .Mondays = True, .Tuesdays = True, .Wednesdays = True, .Thursdays = True, .Fridays = True, .Saturdays = True, .Sundays = True}
        Return {pl, items, asg}
    End Function

    ''' <summary>The player's data as the connection leaves it: the player, its assignments, connected.</summary>
    Friend Shared Sub Connect(ParamArray assignments()() As Object)
        myPlayer.Player = New Server.Player With {.DBID = 1, .Name = myPlayer.PlayerName, .TempFolder = Root, .SoundEnabled = False, .SoundVolume = 30, .MonitorEnergySaveMode = True}
        Dim pls As New Collection, items As New Collection, asgs As New Collection
        For Each a As Object() In assignments
            pls.Add(a(0))
            For Each i As Server.PlaylistItem In CType(a(1), List(Of Server.PlaylistItem))
                items.Add(i)
            Next
            asgs.Add(a(2))
        Next
        myLocalDatabase.Groups = New Collection
        myLocalDatabase.GroupPlayers = New Collection
        myLocalDatabase.Tickers = New Collection
        myLocalDatabase.Playlists = pls
        myLocalDatabase.PlaylistItems = items
        myLocalDatabase.Assignments = asgs
        myServer._clientid = Guid.NewGuid
        _server = CType(Activator.GetObject(GetType(Server), "tcp://127.0.0.1:1/Connect"), Server)
    End Sub

    Friend Shared Sub WaitFor(condition As Func(Of Boolean), seconds As Integer)
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until condition()
            Assert.True(Now < until, "timed out")
            Thread.Sleep(100)
        Loop
    End Sub
End Class

<CollectionDefinition("viewer", DisableParallelization:=True)>
Public Class ViewerCollection
End Class
