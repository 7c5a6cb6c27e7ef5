' Sizes and places the full-screen viewer form and its companion windows, shows still images, and
' runs the form's periodic timer handlers. SetFormSize works out the display area from the
' monitors, the chosen monitor and config overrides, and sizes the controls to match. It creates
' the hidden TV and MMS forms once, then parks the mouse with MoveMouse, whose recorded spot the
' screen-saver handler later checks. Several handlers keep a Static busy flag so a tick that
' arrives while one is still running returns at once. When a PowerPoint slide show ends, the next
' video item starts on a new thread.
#Region "Imports"

Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Drawing.Imaging
Imports System.Windows
Imports AxWMPLib
Imports Microsoft.Office.Core
Imports Microsoft.Win32
Imports System.Threading
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Runtime.InteropServices


#End Region

Partial Public Class frmViewer
    Inherits System.Windows.Forms.Form

    Private Sub SetFormSize()

        ' Any failing statement, such as a config value that is not a number, is skipped and the
        ' method carries on with the values it already has.
        On Error Resume Next

        'enum all monitor and calculate total screen size
        Static calconce As Boolean = True

        If calconce Then

            calconce = False

            For Each scrn As Screen In Screen.AllScreens

                myLogging.LogDebug("Detected screen information")
                myLogging.LogDebug(scrn.DeviceName & " L " & scrn.Bounds.Left & " T " & scrn.Bounds.Top & " R " & scrn.Bounds.Right & " B " & scrn.Bounds.Bottom)
                ' Grows the Screen fields to the bounding box of every monitor. Here ScreenXmax
                ' and ScreenYmax hold the right and bottom edges, not a width and height.
                If scrn.Bounds.Left < ScreenXmin Then ScreenXmin = scrn.Bounds.Left
                If scrn.Bounds.Top < ScreenYmin Then ScreenYmin = scrn.Bounds.Top
                If scrn.Bounds.Right > ScreenXmax Then ScreenXmax = scrn.Bounds.Right
                If scrn.Bounds.Bottom > ScreenYmax Then ScreenYmax = scrn.Bounds.Bottom

            Next

        End If

        myLogging.LogDebug("Screen settings 1 ")

        If myPlayer.Player IsNot Nothing Then

            ' Monitor 1 or 2 replaces the union with that single screen's origin and size. Any
            ' other value, or asking for screen 2 when only one exists, keeps the values already
            ' held.
            Select Case myPlayer.Player.DisplayMonitor

                Case 1

                    myLogging.LogDebug("Screen settings A ")

                    'Screen 1
                    Dim screenNumber = 0.0

                    For Each scrn As Screen In Screen.AllScreens

                        screenNumber += 1.0

                        myLogging.LogDebug("Screen settings A1 " & screenNumber)

                        If screenNumber = 1 Then

                            ScreenXmin = scrn.Bounds.Left
                            ScreenYmin = scrn.Bounds.Top
                            ' From here the Max fields hold a width and height. For a second
                            ' screen with Left 1920, Top 0, Right 3840 and Bottom 1080, the result
                            ' is origin (1920, 0) and size 1920 x 1080.
                            ScreenXmax = scrn.Bounds.Right - scrn.Bounds.Left
                            ScreenYmax = scrn.Bounds.Bottom - scrn.Bounds.Top

                        End If

                        myLogging.LogDebug("Screen settings A2 " & ScreenXmin)
                        myLogging.LogDebug("Screen settings A3 " & ScreenYmin)
                        myLogging.LogDebug("Screen settings A4 " & ScreenXmax)
                        myLogging.LogDebug("Screen settings A5 " & ScreenYmax)

                    Next

                Case 2

                    myLogging.LogDebug("Screen settings B ")

                    'Screen 2
                    Dim screenNumber = 0.0

                    For Each scrn As Screen In Screen.AllScreens

                        screenNumber += 1.0
                        myLogging.LogDebug("Screen settings B1 " & screenNumber)

                        If screenNumber = 2 Then

                            ScreenXmin = scrn.Bounds.Left
                            ScreenYmin = scrn.Bounds.Top
                            ScreenXmax = scrn.Bounds.Right - scrn.Bounds.Left
                            ScreenYmax = scrn.Bounds.Bottom - scrn.Bounds.Top

                        End If

                        myLogging.LogDebug("Screen settings B2 " & ScreenXmin)
                        myLogging.LogDebug("Screen settings B3 " & ScreenYmin)
                        myLogging.LogDebug("Screen settings B4 " & ScreenXmax)
                        myLogging.LogDebug("Screen settings B5 " & ScreenYmax)

                    Next

            End Select

        Else

            myLogging.LogDebug("Screen settings 2 ")

        End If

        myLogging.LogDebug("Screen settings 3 ")

        ' Each config value overrides one edge or size when present. It is parsed as Double and
        ' then rounded to Integer, so "1080.6" becomes 1081.
        Dim VarWindowTop As String = myLogging.GetConfigFileSetting(_configfile, "WindowTop")
        If VarWindowTop <> "" Then myLogging.LogDebug("WindowTop " & VarWindowTop) : ScreenYmin = CInt(CDbl(VarWindowTop))

        Dim VarWindowLeft As String = myLogging.GetConfigFileSetting(_configfile, "WindowLeft")
        If VarWindowLeft <> "" Then myLogging.LogDebug("WindowLeft " & VarWindowLeft) : ScreenXmin = CInt(CDbl(VarWindowLeft))

        Dim VarWindowWidth As String = myLogging.GetConfigFileSetting(_configfile, "WindowWidth")
        If VarWindowWidth <> "" Then myLogging.LogDebug("WindowWidth " & VarWindowWidth) : ScreenXmax = CInt(CDbl(VarWindowWidth))

        Dim VarWindowHeight As String = myLogging.GetConfigFileSetting(_configfile, "WindowHeight")
        If VarWindowHeight <> "" Then myLogging.LogDebug("WindowHeight " & VarWindowHeight) : ScreenYmax = CInt(CDbl(VarWindowHeight))

        ' ScreenXmax and ScreenYmax are used as width and height here, which matches what the
        ' monitor branches produce.
        Me.Left = ScreenXmin
        Me.Top = ScreenYmin
        Me.Width = ScreenXmax
        Me.Height = ScreenYmax

        myLogging.LogDebug("Screen settings 4 ")

        ' The video control and both picture boxes sit at the form's own origin and fill it. The
        ' video control starts hidden until something plays.
        wmvideo.Left = 0
        wmvideo.Top = 0
        wmvideo.Width = ScreenXmax
        wmvideo.Height = ScreenYmax
        wmvideo.Visible = False

        PictureBox1.Left = 0
        PictureBox1.Top = 0
        PictureBox1.Width = ScreenXmax
        PictureBox1.Height = ScreenYmax

        PictureBox2.Left = 0
        PictureBox2.Top = 0
        PictureBox2.Width = ScreenXmax
        PictureBox2.Height = ScreenYmax

        ' The logo is offset 40 pixels but keeps the full size, so it runs past the form's right
        ' and bottom edges by 40.
        PictureBoxLogo.Left = 40
        PictureBoxLogo.Top = 40
        PictureBoxLogo.Width = ScreenXmax
        PictureBoxLogo.Height = ScreenYmax

        ' The TV form is created only once, across all calls.
        If _pptv Is Nothing Then

            _pptv = New frmTV

            If _pptv IsNot Nothing Then

                _pptv.Left = 0
                _pptv.Top = 0
                _pptv.Width = 0
                _pptv.Height = 0
                _pptv.BackColor = System.Drawing.Color.Black
                _pptv.ShowIcon = False
                _pptv.Icon = Me.Icon
                _pptv.Text = Me.Text
                _pptv.ShowInTaskbar = False
                _pptv.ContextMenuStrip = ContextMenuStrip1

                _pptv.Pptv1.ContextMenuStrip = ContextMenuStrip1

                ' Show followed by Visible = False creates the form's window without leaving it on
                ' screen. It is also kept at size 0 x 0.
                _pptv.Show()
                _pptv.Visible = False


            End If

        End If

        ' The MMS form gets the same one-time, hidden setup as the TV form, without the inner
        ' control's menu.
        If _ppmms Is Nothing Then

            _ppmms = New frmMMS

            If _ppmms IsNot Nothing Then

                _ppmms.Left = 0
                _ppmms.Top = 0
                _ppmms.Width = 0
                _ppmms.Height = 0
                _ppmms.BackColor = System.Drawing.Color.Black
                _ppmms.ShowIcon = False
                _ppmms.Icon = Me.Icon
                _ppmms.Text = Me.Text
                _ppmms.ShowInTaskbar = False
                _ppmms.ContextMenuStrip = ContextMenuStrip1

                _ppmms.Show()
                _ppmms.Visible = False

            End If

        End If

        ' Parks the cursor for the new size and records its spot for the screen-saver check.
        MoveMouse()
        Me.BringToFront()

    End Sub

    Public Sub ImageClear()

        Try
            ' The cleared image is let go, as ImageUpdate lets go of the one it replaces: on the
            ' viewer's thread, after a paint that may still be drawing it.
            Dim previous As System.Drawing.Image = PictureBox1.Image
            PictureBox1.Image = Nothing
            PictureBox2.Image = Nothing
            ' BeginInvoke queues Dispose on the form's message loop rather than running it now.
            If previous IsNot Nothing Then BeginInvoke(New MethodInvoker(AddressOf previous.Dispose))
        Catch ex As Exception
        End Try

    End Sub

    Public Sub ImageUpdate(ByVal id As Byte, ByVal remotefilename As String, ByVal localfilename As String, ByVal animation As Server.PlaylistImageAnimation, ByVal animationspeed As Server.PlaylistImageAnimationSpeed)

        Try

            If WithWPF = False Then 'WinForms

                ' Image.FromFile keeps the file locked while the image is displayed; the image it
                ' replaces is let go.
                Dim previous As System.Drawing.Image = PictureBox1.Image
                PictureBox1.Image = System.Drawing.Image.FromFile(localfilename) 'rid of white areas
                ' The old image is disposed only after the new one is assigned, so the box never
                ' holds a disposed image.
                If previous IsNot Nothing Then previous.Dispose()

            Else
                ImageUpdateWPF(id, remotefilename, localfilename, animation, animationspeed)
            End If

        Catch ex As Exception
            ' Any failure, including a missing or unreadable local file, is logged with the remote
            ' name and leaves the current image in place.
            myLogging.LogEvent("Failed to update image " + remotefilename + ": " + ex.Message, EventLogEntryType.Error)
        End Try

    End Sub

    ''' <summary>
    ''' The WPF branch of ImageUpdate, apart from it: a method that declares a WPF local cannot run
    ''' where WPF is missing.
    ''' </summary>
    Private Sub ImageUpdateWPF(ByVal id As Byte, ByVal remotefilename As String, ByVal localfilename As String, ByVal animation As Server.PlaylistImageAnimation, ByVal animationspeed As Server.PlaylistImageAnimationSpeed)

                'WPF(new) mode

                If animation <> Server.PlaylistImageAnimation.None Then
                    ' Refresh paints the form right away before an animated change begins.
                    Me.Refresh()
                End If

                Dim imagesource As System.Uri

                ' An empty local name skips building the bitmap source.
                If localfilename <> "" Then

                    imagesource = New System.Uri(localfilename)

                    Dim bi As New BitmapImage(imagesource)

                End If

                Dim animationduration As Duration

                ' The duration depends on the animation and speed. None gives 0 ms, and Fade at
                ' Normal speed gives 2000 ms. Each step down to Slowest adds 1000 ms, while
                ' Fastest is 500 ms.
                Select Case animation

                    Case Server.PlaylistImageAnimation.None

                        animationduration = System.TimeSpan.FromMilliseconds(0)

                    Case Server.PlaylistImageAnimation.Fade

                        Select Case animationspeed

                            Case Server.PlaylistImageAnimationSpeed.Slowest : animationduration = System.TimeSpan.FromMilliseconds(4000)
                            Case Server.PlaylistImageAnimationSpeed.Slow : animationduration = System.TimeSpan.FromMilliseconds(3000)
                            Case Server.PlaylistImageAnimationSpeed.Normal : animationduration = System.TimeSpan.FromMilliseconds(2000)
                            Case Server.PlaylistImageAnimationSpeed.Fast : animationduration = System.TimeSpan.FromMilliseconds(1000)
                            Case Server.PlaylistImageAnimationSpeed.Fastest : animationduration = System.TimeSpan.FromMilliseconds(500)


                        End Select

                        ' Two opposite fades of the same length: one from 1 to 0 and one from 0 to
                        ' 1.
                        Dim da1 As New System.Windows.Media.Animation.DoubleAnimation(1.0, 0.0, animationduration)
                        Dim da2 As New System.Windows.Media.Animation.DoubleAnimation(0.0, 1.0, animationduration)

                End Select

    End Sub

    Public Sub ImageOpacity(ByVal id As Byte, ByVal value As Double)

    End Sub

    Public Sub ImageAnimation(ByVal id As Byte, ByVal from As Double, ByVal [to] As Double, ByVal duration As Duration)

    End Sub

    Private Sub _tmrMonitorEnergy_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrMonitorEnergy.Elapsed

        ' Static busy flag, so an overlapping tick returns before doing any work.
        Static TmrMonitorActive As Boolean = False

        Try

            If TmrMonitorActive = True Then Exit Sub
            ' Until all four layers exist, the check is skipped and the flag is left untouched.
            If VideoLayer Is Nothing Then Exit Sub
            If TelevisionLayer Is Nothing Then Exit Sub
            If TickerLayer Is Nothing Then Exit Sub
            If MMSLayer Is Nothing Then Exit Sub

            TmrMonitorActive = True

            ' The monitor is switched off only when none of the four layers has a playlist. If any
            ' one is playing, the monitor stays on.
            If VideoLayer.Playlist Is Nothing And TelevisionLayer.Playlist Is Nothing And TickerLayer.Playlist Is Nothing And MMSLayer.Playlist Is Nothing Then
                'Para monitor op "out of power" stand zetten als er geen media gespeeld wordt
                myUI.TurnMonitorOff()
            End If

            TmrMonitorActive = False

        Catch ex As Exception
            ' Clearing the flag here as well keeps one failed tick from blocking every later one.
            TmrMonitorActive = False
        End Try

    End Sub

    Private Sub _tmrMoveMouse_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrMoveMouse.Elapsed

        Static Done As Boolean = False

        Try

            ' Same busy-flag guard as the energy timer, so two MoveMouse calls cannot run at once.
            If Done Then Exit Sub

            Done = True
            MoveMouse()
            Done = False

        Catch ex As Exception
            Done = False
        End Try

    End Sub

    Private Sub _tmrScreenCapture_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrScreenCapture.Elapsed

        ' Stays False unless the capture call returns without throwing. The Finally block relies
        ' on this to decide who restarts the timer.
        Dim Started As Boolean

        Try

            ' With no connected server or thumbnails turned off, nothing is captured. The timer is
            ' still restarted through the Finally block.
            If myServer Is Nothing Then Exit Sub
            If myServer.Connected = False Then Exit Sub
            If myPlayer.ThumbnailsEnabled = False Then Exit Sub

            myLogging.LogDebug("Generating and sending thumbnail")

            ' Once this returns, ScreenCaptureDone is not called here. The timer stays as it is
            ' until ScreenCaptureDone runs again.
            myServer.ScreenCapture(myServer._clientid, Handle)

            Started = True

        Catch ex As Exception
            myLogging.LogEvent("Failed to generate and send thumbnail: " + ex.Message, EventLogEntryType.Error)
        Finally
            If Started = False Then ScreenCaptureDone()
        End Try

    End Sub

    ''' <summary>
    ''' Restarts the capture timer, first syncing its interval to the player setting in seconds. For
    ''' example, a setting of 60 gives 60000 ms.
    ''' </summary>
    Public Sub ScreenCaptureDone()

        Try

            If _tmrScreenCapture Is Nothing Then Exit Sub

            ' The interval is only written when it differs from the setting.
            If _tmrScreenCapture.Interval <> myPlayer.ThumbnailsInterval * 1000 Then

                _tmrScreenCapture.Interval = myPlayer.ThumbnailsInterval * 1000

            End If

            myLogging.LogDebug("Screen captured")

            _tmrScreenCapture.Start()

        Catch ex As Exception
        End Try

    End Sub

    Private Sub _tmrWatchDog_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrWatchDog.Elapsed

        Dim restart As Boolean = False

        Try

            ' Inside the Try, so the Finally restarts the watchdog timer on this exit too.
            If _PowerPointSlideShowRunning = False Then Exit Sub


            ' Check if Powerpoint is running

            If VideoLayer Is Nothing Then Exit Sub
            If VideoLayer.Playlist Is Nothing Then Exit Sub

            ' Up to 30 attempts. A successful pass returns on the first try, and a failed one
            ' waits a second before the next.
            Dim LoopCount As Double = 30

            For i As Integer = 1 To LoopCount

                Try

                    ' A restart is asked for when PowerPoint is flagged as running but its object
                    ' is gone. If the object exists, only a log line is written.
                    If myPowerpointRunning = True Or (myPowerPoint IsNot Nothing) Then
                        If myPowerPoint Is Nothing Then
                            myLogging.LogDebug("myPowerPoint is nothing")
                            restart = True
                        Else
                            myLogging.LogDebug("myPowerPoint running")
                        End If

                    End If

                    Dim pl As clsLocalDatabase.PlaylistItemDetail = myViewer.CurrentPlaylistItem(Server.AssignmentType.VideoPlaylist)

                    ' When the current video item is a PowerPoint file, it is brought to the
                    ' front. This goes through the delegate's BeginInvoke, so the watchdog does
                    ' not wait for it.
                    If pl IsNot Nothing AndAlso pl.PlayerType = clsLocalDatabase.PlaylistItemDetail.ePlayerType.PowerPoint Then
                        Dim bringToFrontDel As New BringPowerPointToFrontDel(AddressOf Me.BringPowerPointToFront)
                        bringToFrontDel.BeginInvoke(pl.LocalFilename, Nothing, Nothing)
                    End If

                    ' Leaves the loop and the method after the first pass without an exception.
                    ' The Finally block still runs.
                    Exit Sub

                Catch ex As Exception

                    myLogging.LogDebug("Watchdog error (" & i & "): " & ex.Message)

                    ' Lowering i repeats the same attempt number, so a busy-server reply does not
                    ' use up one of the 30 tries.
                    If ex.Message.Contains("(RPC_E_SERVERCALL_RETRYLATER)") Then i -= 1

                    ' An error whose message contains this code ends the retries at once and asks
                    ' for a restart.
                    If ex.Message.Contains("0x800706BA") Then
                        ' Problems!!
                        restart = True
                        myLogging.LogDebug("Watchdog 0x800706BA Error, the rpc server is unavailable ")
                        Exit For
                    End If

                    ' When the last attempt fails, a restart is asked for. Earlier failures only
                    ' log and wait one second.
                    If i = LoopCount Then
                        restart = True
                        myLogging.LogDebug("xFailed to run watchdog: " & ex.Message)
                        Exit For
                    Else
                        myLogging.LogDebug("(warning Failed to run watchdog: (" & i & "): " & ex.Message)
                        Thread.Sleep(1000)
                    End If

                End Try

            Next

        Catch ex As Exception
            myLogging.LogDebug("Error in watchdog: " & ex.Message)
        Finally

            ' A requested restart sets RestartingPowerPointAfterError before calling
            ' StopPowerPoint, marking the stop as a recovery.
            If restart = True Then
                If myLogging IsNot Nothing Then myLogging.LogDebug("Watchdog restart. ")

                myLogging.LogDebug("Watchdog restart. ")
                RestartingPowerPointAfterError = True
                StopPowerPoint()


            End If

            ' The watchdog timer is started again on every way out of the handler, early exits
            ' included.
            If _tmrWatchDog IsNot Nothing Then _tmrWatchDog.Start()

        End Try

    End Sub

    Private Sub _tmrScreenSaver_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrScreenSaver.Elapsed

        Static Done As Boolean = False
        Dim StopScreensaver As Boolean = False

        Try

            If Done Then Exit Sub
            ' StopScreensaver is a fresh local set to False on each tick, so only Done and Running
            ' can end the tick here.
            If StopScreensaver Then Exit Sub

            If Running = False Then Exit Sub

            Done = True

            ' The mouse check only works after MoveMouse has recorded a parked position.
            If _MouseLocationSet Then

                ' Movement of more than 10 pixels on either axis ends the screen saver. For a
                ' cursor parked at (1920, 540) and moved to (1925, 552), the Y difference of 12 is
                ' enough.
                If Math.Abs(MousePosition.X - _MouseLocation.X) > 10 OrElse Math.Abs(MousePosition.Y - _MouseLocation.Y) > 10 Then
                    ' Stop screensaver
                    myLogging.LogDebug("Screen saver ended by mouse movement")
                    StopScreensaver = True

                    ' Records in the config file that the screen saver is no longer active, then
                    ' stops playback through the viewer.
                    myLogging.SaveConfigFileSetting(_configfile, "ScreenSaverActive", "0")

                    myViewer.StopFromRemote()
                    myViewer.Stop(False)

                End If

            End If

            ' Checked on every tick, even when the mouse check has already stopped playback.
            If KeyStroke() = True Then

                myLogging.LogDebug("Screen saver ended by keyboard stroke")
                StopScreensaver = True

                myLogging.SaveConfigFileSetting(_configfile, "ScreenSaverActive", "0")

                myViewer.StopFromRemote()
                myViewer.Stop(False)

            End If

            Done = False

        Catch ex As Exception
            myLogging.LogDebug("_tmrScreenSaver_Elapsed 999 ")
            Done = False
        End Try

    End Sub

    Private Sub MoveMouse()

        On Error Resume Next

        ' Nothing is moved until a player and its settings exist. A config value of "1" also turns
        ' parking off.
        If myPlayer Is Nothing Then Exit Sub
        If myPlayer.Player Is Nothing Then Exit Sub

        'Disable mouse hiding in Configfile
        Dim DisableMouseHiding As String = myLogging.GetConfigFileSetting(_configfile, "DisableMouseHiding")
        If DisableMouseHiding = "1" Then
            myLogging.LogDebug("DisableMouseHiding is active by configfile")
            Exit Sub
        End If

        ' The cursor is only parked when the display is monitor 0, or monitor 1 on a single-screen
        ' system. Otherwise it is left alone.
        If Not (myPlayer.Player.DisplayMonitor = 0 Or _
            (myPlayer.Player.DisplayMonitor = 1 And Screen.AllScreens.Count = 1)) Then
            'Dual screen... exit
            Exit Sub
        End If

        If WithPowerPointViewer Then

            If myPowerPointCounterPointRunning = False Then
                ' The cursor goes to the right edge of the display area. It sits at the top only
                ' when the PowerPoint viewer is in use and that counter flag is off, and at half
                ' height in every other case.
                System.Windows.Forms.Cursor.Position = New System.Drawing.Point(ScreenXmax + 0, 0)
            Else
                System.Windows.Forms.Cursor.Position = New System.Drawing.Point(ScreenXmax + 0, ScreenYmax / 2)
            End If

        Else
            If myPowerPointCounterPointRunning = False Then
                System.Windows.Forms.Cursor.Position = New System.Drawing.Point(ScreenXmax + 0, ScreenYmax / 2)
            Else
                System.Windows.Forms.Cursor.Position = New System.Drawing.Point(ScreenXmax + 0, ScreenYmax / 2)
            End If
        End If

        ' Saves the spot the cursor actually ended up at, which the screen-saver handler compares
        ' against.
        _MouseLocation = System.Windows.Forms.Cursor.Position
        _MouseLocationSet = True

    End Sub

    Public Function KeyStroke() As Boolean

        ' A key query that fails (user32 is not there outside Windows) is no key stroke.
        On Error GoTo NoKeyStroke

        ' Scans key codes 0 to 127 and returns True at the first one whose state equals -32767. If
        ' none match, it falls through to the False result.
        For keyCode As Integer = 0 To 127
            If GetAsyncKeyState(keyCode) = -32767 Then
                KeyStroke = True
                Exit Function
            End If
        Next

NoKeyStroke:
        KeyStroke = False

    End Function

    Private Sub myPowerPoint_SlideShowEnd(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation)

        myLogging.LogDebug(">>>> PowerPoint Slideshow ended " + If(Pres Is Nothing, "", Pres.FullName))
        ' Clearing the flag first makes later watchdog ticks return early.
        _PowerPointSlideShowRunning = False

        Try

            If Pres IsNot Nothing Then
                myLogging.LogDebug("PowerPoint Slideshow: closing presentation ")
                ' Marking an unsaved presentation as saved lets it close without a save prompt.
                If Not Pres.Saved Then
                    myLogging.LogDebug("Presentation Saved 2 ")
                    myLogging.LogDebug("PowerPoint Slideshow: saving presentation")
                    Pres.Saved = MsoTriState.msoTrue
                    myLogging.LogDebug("PowerPoint Slideshow ended presentation saved")
                End If
            End If

        Catch ex As Exception
            myLogging.LogDebug("PowerPoint Slideshow ended save error: " & ex.Message)
        End Try

        Try

            ' The next video item is only started when the playlist is not being stopped. It runs
            ' on a new thread so this event handler returns quickly.
            If _StoppingPlaylist = False Then

                myLogging.LogDebug("myPowerPoint_SlideShowEnd 1")
                Dim nextThread As New NextItemThread

                nextThread.Parent = Me
                nextThread.AssignmentType = Server.AssignmentType.VideoPlaylist

                Dim trd As New System.Threading.Thread(New ThreadStart(AddressOf nextThread.StartThread))
                trd.Start()
                myLogging.LogDebug("myPowerPoint_SlideShowEnd 2")

            End If

        Catch ex As Exception
            myLogging.LogDebug("PowerPoint Slideshow ended error: " & ex.Message)
        End Try

        Try
            ' Releases the presentation's COM wrapper. The two collect-and-wait rounds let objects
            ' freed by finalizers in the first round be collected in the second. Any failure here,
            ' including a Nothing presentation, is ignored.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(Pres)
            Pres = Nothing
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

        Catch ex As Exception
        End Try

    End Sub

End Class
