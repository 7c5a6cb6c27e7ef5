' Runs the viewer's life cycle. Loading sets up the splash: logo, icon, company label and progress
' bar. Start shows the form modally, applies the player's taskbar, sound and colour settings,
' builds the five playback layers and arms the timers. It then waits in FormUIStartup for the
' server before replacing the layers with fresh ones. Stop and StopDelPowerPoint tear the same
' layers, timers and PowerPoint state down again, and closing the form runs Stop(False). These
' routines share the Stopping and Running flags, and StopFromRemote waits on
' StopDelPowerPointRunning, which both stop routines clear as their last step.
Imports System.Threading
Imports System.Timers
Imports System.IO
Imports ValneRio.IPoint.Server
Imports System.Reflection

Partial Public Class frmViewer
    Inherits System.Windows.Forms.Form

    Private Sub frmViewer_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        myLogging.LogDebug("FormClosed 1")
        ' CompletelyStopped is set before any window is disposed, so it is already true even if a
        ' Dispose call below throws.
        CompletelyStopped = True
        ' The TV and streaming windows belong to this thread, which ends with the viewer: they close
        ' with it, and the next start, on a new thread, makes them anew (SetFormSize once shown).
        If _pptv IsNot Nothing Then _pptv.Dispose()
        If _ppmms IsNot Nothing Then _ppmms.Dispose()
        _pptv = Nothing
        _ppmms = Nothing
        bshown = False
    End Sub

    Private Sub frmViewer_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        myLogging.LogDebug("FormClosing 1")
        ' Closing goes through the full stop with ForStarting False, so layers, timers,
        ' PowerPoint, cursor and taskbar are all handled before the form goes away.
        [Stop](False)
    End Sub


    Private Sub frmViewer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        myLogging.LogDebug("frmplayer_load initiated")

        Try
            ' The logo is looked for as icon.png in the folder of the executing assembly; when
            ' that file is absent the box keeps whatever image it had.
            Dim logoFile As String = Assembly.GetExecutingAssembly().Location
            logoFile = Path.GetDirectoryName(logoFile) & "\icon.png"
            If File.Exists(logoFile) Then
                PictureBoxLogo.Image = Image.FromFile(logoFile)
            End If
            PictureBoxLogo.BackColor = Color.Transparent
            ' Making PictureBox1 the logo's parent is what lets the Transparent back colour show
            ' PictureBox1 through, since WinForms transparency paints the parent behind the
            ' control.
            PictureBoxLogo.Parent = PictureBox1
        Catch ex As Exception
            ' Any failure while placing the logo leaves it empty rather than stopping the load.
            PictureBoxLogo.Image = Nothing
        End Try


        Try
            ' Unhandled exceptions on UI threads go to a new ThreadExceptionHandler;
            ' Application.ThreadException is shared, so a handler is added each time a viewer
            ' loads.
            AddHandler System.Windows.Forms.Application.ThreadException, New System.Threading.ThreadExceptionEventHandler(AddressOf (New ThreadExceptionHandler).Application_ThreadException)
            Me.Text = ccProgramName
            Dim myfile As String = Assembly.GetExecutingAssembly().Location
            myfile = Path.GetDirectoryName(myfile) & "\icon.ico"
            ' The window icon is optional and comes from icon.ico beside the assembly.
            If File.Exists(myfile) Then Me.Icon = New Icon(myfile)

            ' This property is shared, so it turns off the cross-thread access check for every
            ' control in the process, not only this form.
            CheckForIllegalCrossThreadCalls = False
            Dim company As String = myLogging.GetConfigFileSetting(_configfile, "Company")
            ' An empty Company setting falls back to the built-in ccProgramCompany, so the label
            ' always shows "© " followed by a name.
            If company = "" Then
                company = ccProgramCompany
            End If
            lblCompanyName.Text = "© " & company
            ProgressBar1.Visible = True

            lblCompanyName.Visible = True

            ' The progress bar and company label form the splash; BringToFront lifts them over the
            ' picture boxes and Refresh paints them at once instead of waiting for the message
            ' loop.
            ProgressBar1.BringToFront()
            lblCompanyName.BringToFront()
            Me.Refresh()


            Try
                PictureBox1.Dock = DockStyle.Fill
                PictureBox2.Dock = DockStyle.Fill
            Catch ex As Exception

            End Try


        Catch ex As Exception
            ' Load errors are logged and swallowed, so the form still opens with whatever was set
            ' before the failing step.
            myLogging.LogEvent("Error loading viewer " & ex.Message, EventLogEntryType.Information)
        End Try
    End Sub

    Sub Start()
        ' The starting thread runs the viewer's message loop, modal, so that the viewer paints and
        ' answers until its DialogResult is set; Start goes on inside the loop.
        If Not Modal Then
            ' BeginInvoke needs a window handle, so one is created first. The queued call to Start
            ' only runs once ShowDialog's loop pumps messages, and by then Modal is True, so that
            ' pass falls through to the body below.
            If Not IsHandleCreated Then CreateHandle()
            BeginInvoke(New MethodInvoker(AddressOf Start))
            ' ShowDialog blocks until the form closes, so the first caller of Start gets control
            ' back only after the viewer is closed.
            ShowDialog()
            Exit Sub
        End If
        Try
            Me.Visible = True
            Me.Refresh()
            ' Running is set before setup begins; any error below is caught by the outer handler,
            ' which sets it back to False.
            Running = True

            myLogging.LogEvent("Loading viewer", EventLogEntryType.Information)

            ' On a machine named devstation, in any letter case, the taskbar is left alone.
            ' Elsewhere, DisplayMonitor 0 hides it, and DisplayMonitor 1 hides it only when there
            ' is a single screen; any other value keeps it.
            If MyEnvironmentMachineName().ToLower <> "devstation" Then
                If Not myPlayer Is Nothing And Not myPlayer.Player Is Nothing Then
                    If myPlayer.Player.DisplayMonitor = 0 Then
                        myUI.HideTaskbar()
                    ElseIf myPlayer.Player.DisplayMonitor = 1 And Screen.AllScreens.Count() = 1 Then
                        myUI.HideTaskbar()
                    End If
                End If
            End If
            If Not myPlayer.Player Is Nothing Then
                myLogging.LogDebug("SoundEnabled")
                ' Sound is switched on or off from the player's setting, and the volume is applied
                ' only when sound is on.
                myPlayer.SoundEnabled(myPlayer.Player.SoundEnabled)
                If myPlayer.Player.SoundEnabled Then
                    myLogging.LogDebug("SoundVolume")
                    myPlayer.SoundVolume(myPlayer.Player.SoundVolume)
                End If

                ' If the form rejects the player's colour, the previous back colour stays.
                Try
                    Me.BackColor = myPlayer.Player.BackColor
                Catch
                End Try

                ' Light backgrounds (White, WhiteSmoke, Gray, LightGray) get black company text;
                ' any other colour gets white text.
                Select Case Me.BackColor
                    Case Color.White, Color.WhiteSmoke, Color.Gray, Color.LightGray
                        Me.lblCompanyName.ForeColor = Color.Black
                    Case Else
                        Me.lblCompanyName.ForeColor = Color.White
                End Select
            End If
            Try
                myLogging.LogDebug("New layers from frmviewerstart")
                ' These first layers only live until FormUIStartup, which disposes them and builds
                ' fresh ones after the server wait.
                VideoLayer = New clsPlayerLayer(AssignmentType.VideoPlaylist)
                AudioLayer = New clsPlayerLayer(AssignmentType.AudioPlaylist)
                TelevisionLayer = New clsPlayerLayer(AssignmentType.VideoSignal)
                TickerLayer = New clsPlayerLayer(AssignmentType.Ticker)
                MMSLayer = New clsPlayerLayer(AssignmentType.StreamingVideo)

                ' Both playlists restart at their first item, with no current item.
                PlaylistItemIndex(AssignmentType.VideoPlaylist) = 0
                PlaylistItemIndex(AssignmentType.AudioPlaylist) = 0
                CurrentPlaylistItem(AssignmentType.VideoPlaylist) = Nothing
                CurrentPlaylistItem(AssignmentType.AudioPlaylist) = Nothing

                If Not myViewer.VideoLayer Is Nothing Then myViewer.VideoLayer.Playlist = Nothing
                If Not myViewer.AudioLayer Is Nothing Then myViewer.AudioLayer.Playlist = Nothing
                If Not myViewer.TickerLayer Is Nothing Then myViewer.TickerLayer.Playlist = Nothing
                If Not myViewer.TelevisionLayer Is Nothing Then myViewer.TelevisionLayer.Playlist = Nothing
                If Not myViewer.MMSLayer Is Nothing Then myViewer.MMSLayer.Playlist = Nothing
            Catch ex As Exception
                myLogging.LogDebug("frmViewer Start KXD 11 " & ex.Message)
            End Try

            ' Stopping is cleared before FormUIStartup, because its server wait ends early as soon
            ' as a Stop sets the flag again.
            Stopping = False
            myPowerpointRunning = False
            myPowerPoint = Nothing
            myLogging.LogDebug("myPowerPoint = Nothing ")


            ' Each start gets a fresh set of timers; Stop stops and disposes most of them.
            SetTimers()


            'temporarily set it so it is topmost if another app has taken the focus
            Me.Activate() ' Will focus the form window.
            Me.TopMost = True ' Will put the form above all other windows.
            Application.DoEvents()
            Me.BringToFront()
            Application.DoEvents()
            ' TopMost is dropped again straight away, so the form does not stay above other
            ' windows.
            Me.TopMost = False

            ' FormUIStartup holds this thread for at least three seconds, and then until the
            ' server is connected or the viewer is stopping.
            FormUIStartup()
            MoveMouse()
            Try
                Dim myfile As String = Assembly.GetExecutingAssembly().Location
                ' A background.png beside the assembly replaces the plain back colour, and both
                ' picture boxes are hidden so they do not cover the image.
                myfile = Path.GetDirectoryName(myfile) & "\background.png"
                If File.Exists(myfile) Then
                    Me.BackColor = Color.Empty
                    Me.BackgroundImage = Image.FromFile(myfile)
                    PictureBox1.Visible = False
                    PictureBox2.Visible = False

                End If
            Catch ex As Exception
                PictureBoxLogo.Image = Nothing
            End Try
        Catch ex As Exception
            myLogging.LogEvent("Error starting viewer " & ex.Message, EventLogEntryType.Information)
            ' A failed start is logged and leaves the viewer marked as not running.
            Running = False
        End Try
    End Sub

    Private Sub FormUIStartup()


        Try
            Me.BringToFront()
            Me.Refresh()

            ' Sleeping on the UI thread keeps the splash on screen for three seconds; during that
            ' time the form neither repaints nor answers input.
            Thread.Sleep(3000)

            If Not myServer Is Nothing Then
                ' There is no timeout: the splash stays up until the server connects, the form
                ' answering meanwhile, or until the viewer stops. When myServer is Nothing the
                ' wait is skipped.
                Do Until myServer.Connected() OrElse Stopping
                    Application.DoEvents()
                    Thread.Sleep(100)
                Loop
                ' A viewer stopped while it waited gets no new layers.
                If Stopping Then Exit Sub
            End If

            ' The splash items are hidden only after the wait, so they stay up for the whole time
            ' it takes to connect.
            lblCompanyName.Visible = False
            ProgressBar1.Visible = False
            Me.Refresh()

            'temporarily set it so it is topmost if another app has taken the focus
            Me.Activate() ' Will focus the form window.
            Me.BringToFront()
            Application.DoEvents()
            ' TopMost together with SetForegroundWindow pulls the viewer in front of whatever
            ' application has focus; the handle is used only while the form is not disposed.
            Me.TopMost = True ' Will put the form above all other windows.
            Application.DoEvents()

            Me.BringToFront()
            Application.DoEvents()
            Try
                If Not Me.IsDisposed Then
                    SetForegroundWindow(Me.Handle)
                End If

            Catch ex As Exception

            End Try

            Application.DoEvents()

            Me.TopMost = False ' Will must be set to non-top most again

        Catch ex As Exception

        End Try


        Try
            ' Layers made in Start are disposed and set to Nothing before new ones are built, so
            ' no layer from before the wait survives. An error here is swallowed and can leave
            ' some layers as Nothing.
            If Not VideoLayer Is Nothing Then
                VideoLayer.Dispose()
                VideoLayer = Nothing
            End If
            If Not AudioLayer Is Nothing Then
                AudioLayer.Dispose()
                AudioLayer = Nothing
            End If
            If Not TelevisionLayer Is Nothing Then
                TelevisionLayer.Dispose()
                TelevisionLayer = Nothing
            End If
            If Not TickerLayer Is Nothing Then
                TickerLayer.Dispose()
                TickerLayer = Nothing
            End If
            If Not MMSLayer Is Nothing Then
                MMSLayer.Dispose()
                MMSLayer = Nothing
            End If
            myLogging.LogDebug("New layers from formuistartup")
            VideoLayer = New clsPlayerLayer(AssignmentType.VideoPlaylist)
            AudioLayer = New clsPlayerLayer(AssignmentType.AudioPlaylist)
            TelevisionLayer = New clsPlayerLayer(AssignmentType.VideoSignal)
            TickerLayer = New clsPlayerLayer(AssignmentType.Ticker)
            MMSLayer = New clsPlayerLayer(AssignmentType.StreamingVideo)
        Catch ex As Exception

        End Try

    End Sub
    Sub StopFromRemote()


        Dim ds As New StopDel(AddressOf StopDelPowerPoint)
        ' The flag is set before the call is queued, so the wait loop cannot see False before
        ' StopDelPowerPoint has even begun.
        StopDelPowerPointRunning = True


        ' StopDelPowerPoint runs through the delegate's asynchronous BeginInvoke, while this
        ' thread polls every 100 ms until the flag is cleared, with no timeout. Stop also clears
        ' the same flag at its end.
        ds.BeginInvoke(Nothing, Nothing)
        Do While StopDelPowerPointRunning = True
            Thread.Sleep(100)
        Loop

        myLogging.LogDebug("Stopping viewer cc")


    End Sub

    Sub [Stop](ByVal ForStarting As Boolean)
        ' With On Error Resume Next each step runs even when an earlier one fails, so Running and
        ' StopDelPowerPointRunning are always cleared at the end.
        On Error Resume Next


        ' Setting Stopping first lets a FormUIStartup that is waiting for the server leave its
        ' loop on its next pass.
        Stopping = True

        _MouseLocationSet = False
        ' A ForStarting stop comes ahead of a restart and keeps the form open. Otherwise a visible
        ' form is closed on its own thread, and the same check runs again near the end.
        If ForStarting = False And _
           Me.Visible = True Then
            CloseOnOwnThread()
        End If
        ' ResetCursor puts the pointer in the middle of the screen before the taskbar is shown
        ' again.
        ResetCursor()
        myUI.ShowTaskBar()
        myLogging.LogDebug("Stop ")

        If Not VideoLayer Is Nothing Then
            myLogging.LogEvent("Stopping viewer", EventLogEntryType.Information)
            VideoLayer.Dispose()
            VideoLayer = Nothing
        End If
        If Not AudioLayer Is Nothing Then
            AudioLayer.Dispose()
            AudioLayer = Nothing
        End If
        If Not MMSLayer Is Nothing Then
            MMSLayer.Dispose()
            MMSLayer = Nothing
        End If

        If Not TelevisionLayer Is Nothing Then
            TelevisionLayer.Dispose()
            TelevisionLayer = Nothing
        End If
        If Not TickerLayer Is Nothing Then
            TickerLayer.Dispose()
            TickerLayer = Nothing
        End If

        ' Usage logging is closed for all five assignment types, but only when a player is loaded
        ' and its LogUsage setting is on.
        If Not myPlayer Is Nothing Then
            If Not myPlayer.Player Is Nothing Then
                If myPlayer.Player.LogUsage Then
                    myLogging.UsageStop(AssignmentType.VideoPlaylist)
                    myLogging.UsageStop(AssignmentType.AudioPlaylist)
                    myLogging.UsageStop(AssignmentType.Ticker)
                    myLogging.UsageStop(AssignmentType.VideoSignal)
                    myLogging.UsageStop(AssignmentType.StreamingVideo)
                End If
            End If
        End If

        ' Each timer is stopped, disposed and set to Nothing, so the next SetTimers builds a fresh
        ' one.
        If Not _tmrWatchDog Is Nothing Then
            _tmrWatchDog.Stop()
            _tmrWatchDog.Dispose()
            _tmrWatchDog = Nothing
        End If


        If Not _tmrFlashWatch Is Nothing Then
            _tmrFlashWatch.Stop()
            _tmrFlashWatch.Dispose()
            _tmrFlashWatch = Nothing
        End If

        If Not _tmrScreenCapture Is Nothing Then
            _tmrScreenCapture.Stop()
            _tmrScreenCapture.Dispose()
            _tmrScreenCapture = Nothing
        End If
        If Not _tmrScreenSaver Is Nothing Then
            _tmrScreenSaver.Stop()
            _tmrScreenSaver.Dispose()
            _tmrScreenSaver = Nothing
        End If

        If Not _tmrMoveMouse Is Nothing Then
            _tmrMoveMouse.Stop()
            _tmrMoveMouse.Dispose()
            _tmrMoveMouse = Nothing
        End If

        If Not _tmrImageSwitch Is Nothing Then
            _tmrImageSwitch.Stop()
            _tmrImageSwitch.Dispose()
            _tmrImageSwitch = Nothing
        End If

        If Not _tmrDataPointErrors Is Nothing Then
            _tmrDataPointErrors.Stop()
            _tmrDataPointErrors.Dispose()
            _tmrDataPointErrors = Nothing
        End If


        StopPowerPoint()

        ' The TV, ticker and streaming windows are only stopped here; FormClosed disposes the TV
        ' and streaming ones.
        If Not _pptv Is Nothing Then
            _pptv.Stop()
        End If
        If Not _ppTicker Is Nothing Then
            _ppTicker.Stop()
        End If
        If Not _ppmms Is Nothing Then
            _ppmms.Stop()
        End If

        If myPlayer.TaskbarWasHidden = True Then
            myUI.ShowTaskBar()
        End If
        ' DisableNormalScreenSaver(False) is called unless the player runs in screen-saver mode.
        If Not myPlayer.ScreenSaverMode Then
            myUI.DisableNormalScreenSaver(False)
        End If

        ' Image, video and audio playback stop last, after the layers and timers are gone.
        ImageStop()

        VideoStop()

        AudioStop()
        If Not _ppmms Is Nothing Then _ppmms.Stop()
        Running = False
        If ForStarting = False And _
           Me.Visible = True Then
            CloseOnOwnThread()
        End If
        ResetCursor()
        ' Clearing the flag here also releases a StopFromRemote that is still polling.
        StopDelPowerPointRunning = False

    End Sub

    Public Sub StopDelPowerPoint()
        ' With On Error Resume Next, a failing step does not stop the rest, so the last line that
        ' clears StopDelPowerPointRunning is always reached and StopFromRemote returns.
        On Error Resume Next

        ' Mirrors Stop's teardown of layers, usage logging and timers. It does not close the form,
        ' move the cursor, show the taskbar, stop the playback windows or clear Running; instead
        ' it closes PowerPoint slide shows and presentations.
        Stopping = True

        _MouseLocationSet = False

        If Not VideoLayer Is Nothing Then
            VideoLayer.Dispose()
            VideoLayer = Nothing
        End If
        If Not AudioLayer Is Nothing Then
            AudioLayer.Dispose()
            AudioLayer = Nothing
        End If


        If Not MMSLayer Is Nothing Then
            MMSLayer.Dispose()
            MMSLayer = Nothing
        End If

        If Not TelevisionLayer Is Nothing Then
            TelevisionLayer.Dispose()
            TelevisionLayer = Nothing
        End If
        If Not TickerLayer Is Nothing Then
            TickerLayer.Dispose()
            TickerLayer = Nothing
        End If
        myLogging.LogDebug("Stop 2")

        If Not myPlayer Is Nothing Then
            If Not myPlayer.Player Is Nothing Then
                If myPlayer.Player.LogUsage Then
                    myLogging.UsageStop(AssignmentType.VideoPlaylist)
                    myLogging.UsageStop(AssignmentType.AudioPlaylist)
                    myLogging.UsageStop(AssignmentType.Ticker)
                    myLogging.UsageStop(AssignmentType.VideoSignal)
                    myLogging.UsageStop(AssignmentType.StreamingVideo)
                End If
            End If
        End If
        myLogging.LogDebug("Stop 3")
        If Not _tmrWatchDog Is Nothing Then
            _tmrWatchDog.Stop()
            _tmrWatchDog.Dispose()
            _tmrWatchDog = Nothing
        End If

        If Not _tmrFlashWatch Is Nothing Then
            _tmrFlashWatch.Stop()
            _tmrFlashWatch.Dispose()
            _tmrFlashWatch = Nothing
        End If

        If Not _tmrScreenCapture Is Nothing Then
            _tmrScreenCapture.Stop()
            _tmrScreenCapture.Dispose()
            _tmrScreenCapture = Nothing
        End If
        If Not _tmrScreenSaver Is Nothing Then
            _tmrScreenSaver.Stop()
            _tmrScreenSaver.Dispose()
            _tmrScreenSaver = Nothing
        End If

        If Not _tmrMoveMouse Is Nothing Then
            _tmrMoveMouse.Stop()
            _tmrMoveMouse.Dispose()
            _tmrMoveMouse = Nothing
        End If

        If Not _tmrImageSwitch Is Nothing Then
            _tmrImageSwitch.Stop()
            _tmrImageSwitch.Dispose()
            _tmrImageSwitch = Nothing
        End If

        If Not _tmrDataPointErrors Is Nothing Then
            _tmrDataPointErrors.Stop()
            _tmrDataPointErrors.Dispose()
            _tmrDataPointErrors = Nothing
        End If
        myLogging.LogDebug("Stopping viewer b")
        myLogging.LogDebug("StopDelPowerPoint")
        ' Slide shows are closed before their presentations, and StopPowerPoint then runs as it
        ' does in Stop.
        ClosePowerPointSlideShows()
        ClosePowerPointPresentations()
        StopPowerPoint()

        StopDelPowerPointRunning = False

        myLogging.LogDebug("Stopping viewer b done")
    End Sub

    Private Sub ResetCursor()
        ' ScreenXmax / 2 is a Double that VB rounds to Integer for Point, with halves going to the
        ' even number: 1920 gives 960, and 1921 gives 960.5, which becomes 960.
        System.Windows.Forms.Cursor.Position = New System.Drawing.Point(ScreenXmax / 2, ScreenYmax / 2)
    End Sub

    Private Sub SetTimers()
        ' _tmrStop is created stopped and, once started, fires a single time after 100 ms.
        _tmrStop = New System.Timers.Timer
        With _tmrStop
            .AutoReset = False
            .Interval = 100
            .Enabled = False
        End With

        ' The watchdog fires once, 30 s after start; because AutoReset is False, it fires again
        ' only if it is started again.
        _tmrWatchDog = New System.Timers.Timer
        With _tmrWatchDog
            .AutoReset = False
            .Interval = 30000
            .Enabled = True
            .Start()
        End With



        _tmrScreenCapture = New System.Timers.Timer

        ' Screen capture is a one-shot timer that fires one second after start.
        With _tmrScreenCapture
            .AutoReset = False
            .Interval = 1000
            .Enabled = True
            .Start()
        End With

        _tmrMoveMouse = New System.Timers.Timer

        With _tmrMoveMouse
            .AutoReset = True
            ' The mouse timer repeats every 60,000 ms, that is once a minute.
            .Interval = 1000 * 60
            .Enabled = True
            .Start()
        End With

        _tmrMonitorEnergy = New System.Timers.Timer

        With _tmrMonitorEnergy
            .AutoReset = True
            .Interval = 50000
            .Enabled = True
            ' Enabled True followed by Stop leaves the energy timer set for 50 s repeats but not
            ' running.
            .Stop()
        End With

        _tmrScreenSaver = New System.Timers.Timer

        With _tmrScreenSaver
            .AutoReset = True
            .Interval = 100
            myLogging.LogDebug("ScreenSaverMode=" & myPlayer.ScreenSaverMode.ToString)
            ' The screen-saver timer repeats every 100 ms, but it runs only in screen-saver mode.
            .Enabled = myPlayer.ScreenSaverMode
            If .Enabled Then .Start()
        End With

        _tmrImageSwitch = New System.Timers.Timer
        With _tmrImageSwitch
            ' Image switching is a one-shot 10 s timer that is created stopped.
            .AutoReset = False
            .Interval = 1000 * 10
            .Enabled = False
        End With

        _tmrFlashWatch = New System.Timers.Timer
        With _tmrFlashWatch
            ' The flash watch is a one-shot 25 ms timer that is created stopped.
            .AutoReset = False
            .Interval = 25
            .Enabled = False
        End With

        _tmrDataPointErrors = New System.Timers.Timer
        With _tmrDataPointErrors
            ' The data-point error timer repeats every 5 s and runs from the start.
            .AutoReset = True
            .Interval = 1000 * 5
            .Enabled = True
        End With

    End Sub
End Class
