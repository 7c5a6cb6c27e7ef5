' Plays presentations of the video playlist through a PowerPoint instance driven over COM, and
' reacts to the events that PowerPointSpecific raises about the running show. StartPowerPoint
' creates the application and StopPowerPoint quits it. StartPowerPointSlideShow prepares a
' presentation and runs it, and NextSlide watches slide changes to end or rebuild a looping show.
' The shared flag _PowerPointSlideShowRunning is cleared by the stop and close methods, and the
' start sequence checks it after each step. Most PowerPoint calls sit in 50-try loops; a
' RPC_E_SERVERCALL_RETRYLATER error does not use up a try, so a busy PowerPoint is waited out.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports AudioSwitcher.AudioApi.CoreAudio
Imports System.Threading

Partial Public Class frmViewer
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Decides, on a slide change, whether a show started by StartPowerPointSlideShow has finished
    ''' a pass, reading myPowerPointSingleSlideShowMode as that method set it. With several items,
    ''' or an updated playlist, a finished pass ends the show. With a single looping item, a
    ''' finished pass reloads the item if its file changed, restarts the playlist if its folder
    ''' changed, and otherwise reshuffles the items. pos is the slide now shown.
    ''' </summary>
    Sub NextSlide(ByVal pos As Double)

        ' Up to 50 tries. A try that fails because PowerPoint is busy is not counted, so the loop
        ' can run longer than 50 passes.
        For x = 1 To 50
            Try

                ' With no video layer, or no show window, nothing is done and the loop ends at the
                ' Exit For below.
                If Me.VideoLayer IsNot Nothing Then

                    ' Only retries are logged, so the first pass stays quiet.
                    If x > 1 Then
                        myLogging.LogDebug("NextSlide retry " & x)
                    End If

                    If myPowerPoint.SlideShowWindows.Count > 0 Then

                        ' The elapsed-time check keeps the very start of the show, which also
                        ' lands on the first visible slide, from counting as the end of a pass.
                        ' Both sides of each And are evaluated, so PlaylistItemPresentCount is
                        ' always called.
                        If myPowerPointSingleSlideShowMode And (PlaylistItemPresentCount(Server.AssignmentType.VideoPlaylist) > 1 Or Me.VideoLayer.UpdatedPlaylist Or Me.VideoLayer.UpdatedPlaylistItems) AndAlso myPowerPoint.SlideShowWindows(1).View.PresentationElapsedTime > 0.1 Then

                            Dim firstVisibleSlide As Double = 0
                            Dim SlideShowPresentation As PowerPoint.Presentation = myPowerPoint.SlideShowWindows(1).Presentation

                            With SlideShowPresentation

                                For i = 1 To .Slides.Count
                                    If .Slides(i).SlideShowTransition.Hidden = MsoTriState.msoFalse Then
                                        firstVisibleSlide = i
                                        Exit For
                                    End If
                                Next

                                ' Example: with slide 1 hidden and slides 2 to 5 visible,
                                ' firstVisibleSlide is 2, and pos 2 after 0.1 s of show means
                                ' slide 5 has finished and the show wrapped around.
                                If pos = firstVisibleSlide Then

                                    ' Looping is switched off before the show is exited. Marking
                                    ' the presentation as saved keeps that change from raising a
                                    ' save prompt later.
                                    If .SlideShowSettings.LoopUntilStopped <> MsoTriState.msoFalse Then
                                        .SlideShowSettings.LoopUntilStopped = MsoTriState.msoFalse
                                        myLogging.LogDebug("Presentation Saved 4 ")
                                        .Saved = MsoTriState.msoTrue
                                    End If

                                    ' Ends the show here instead of letting it start another pass.
                                    myPowerPoint.SlideShowWindows(1).View.Exit()

                                End If

                            End With

                            ' Releases the runtime wrapper of the presentation. The two
                            ' collect-and-wait rounds let the wrappers' finalizers run, so
                            ' PowerPoint's own references are dropped and not left until a later
                            ' collection.
                            Try
                                Marshal.ReleaseComObject(SlideShowPresentation)
                                SlideShowPresentation = Nothing

                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                                GC.Collect()
                                GC.WaitForPendingFinalizers()
                            Catch ex As Exception

                            End Try

                        End If
                        ' The window count is checked again because the block above may have
                        ' exited the show. A single item must have run for more than 1 second
                        ' before a return to the first visible slide counts.
                        If myPowerPointSingleSlideShowMode And PlaylistItemPresentCount(Server.AssignmentType.VideoPlaylist) = 1 And myPowerPoint.SlideShowWindows.Count > 0 AndAlso myPowerPoint.SlideShowWindows(1).View.PresentationElapsedTime > 1 Then

                            Dim firstVisibleSlide As Double = 0
                            Dim SlideShowPresentation As PowerPoint.Presentation = myPowerPoint.SlideShowWindows(1).Presentation

                            With SlideShowPresentation

                                ' firstVisibleSlide ends up as the index of the first slide that is not
                                ' hidden, and stays 0 when every slide is hidden. When pos equals
                                ' it, that counts as the end of a pass.
                                For i = 1 To .Slides.Count
                                    If .Slides(i).SlideShowTransition.Hidden = MsoTriState.msoFalse Then
                                        firstVisibleSlide = i
                                        Exit For
                                    End If
                                Next

                                If pos = firstVisibleSlide Then
                                    'Check folder and restart playlist and reload this single file
                                    If FileModified(Server.AssignmentType.VideoPlaylist, Me.CurrentPlaylist(Server.AssignmentType.VideoPlaylist), Me.CurrentPlaylistItem(Server.AssignmentType.VideoPlaylist)) Then
                                        If .SlideShowSettings.LoopUntilStopped <> MsoTriState.msoFalse Then
                                            .SlideShowSettings.LoopUntilStopped = MsoTriState.msoFalse
                                            .Saved = MsoTriState.msoTrue
                                        End If
                                        ' The changed single file is handled by stopping the whole
                                        ' video playlist, with the looping flag cleared and marked
                                        ' saved as above.
                                        Me.StopPlaylist(Server.AssignmentType.VideoPlaylist, True)
                                    Else
                                        Try
                                            If CurrentPlaylist(Server.AssignmentType.VideoPlaylist).Selection = Server.PlaylistSelection.Folder Then
                                                ' The folder comparison is skipped while the
                                                ' scheduler is downloading. The shuffle further down
                                                ' still runs.
                                                If Not Me.VideoLayer.Scheduler.Downloading Then

                                                    Dim Restart As Boolean = False
                                                    Dim rebuiltItems As Collection = VideoLayer.Scheduler.BuildPlaylistItems(Server.AssignmentType.VideoPlaylist, Me.CurrentPlaylist(Server.AssignmentType.VideoPlaylist))

                                                    ' A different number of files is enough for a
                                                    ' restart. The item-by-item check below runs only
                                                    ' when the counts match, which is why both loops can
                                                    ' run to rebuiltItems.Count.
                                                    If Me.VideoLayer.PlaylistItems.Count <> rebuiltItems.Count Then
                                                        Restart = True
                                                    Else

                                                        Dim currentItem As clsLocalDatabase.PlaylistItemDetail
                                                        Dim rebuiltItem As clsLocalDatabase.PlaylistItemDetail

                                                        ' Each current item is looked up by RemoteFilename
                                                        ' among the rebuilt items. A match with a different
                                                        ' LastModified, or no match at all, sets Restart.
                                                        ' Example: current {a, b} against rebuilt {a, c}
                                                        ' finds no b, so the playlist restarts. The loop
                                                        ' does not stop at the first change, so every change
                                                        ' is logged.
                                                        For X1 As Double = 1 To rebuiltItems.Count
                                                            currentItem = Me.VideoLayer.PlaylistItems.Item(X1)
                                                            Dim FileExists As Boolean = False
                                                            For X2 As Double = 1 To rebuiltItems.Count
                                                                rebuiltItem = rebuiltItems.Item(X2)

                                                                If currentItem.RemoteFilename = rebuiltItem.RemoteFilename Then
                                                                    FileExists = True

                                                                    ' A matching name with an equal LastModified means
                                                                    ' the file is unchanged, so the search for this item
                                                                    ' ends.
                                                                    If currentItem.LastModified = rebuiltItem.LastModified Then
                                                                        Exit For
                                                                    Else
                                                                        myLogging.LogDebug("Folder content changed. RestartNeeded 2 " & currentItem.RemoteFilename & " " & currentItem.LastModified & " " & rebuiltItem.LastModified)
                                                                        Restart = True
                                                                        Exit For
                                                                    End If
                                                                End If
                                                            Next
                                                            If FileExists = False Then
                                                                myLogging.LogDebug("Folder content changed. RestartNeeded 3 " & currentItem.RemoteFilename)
                                                                Restart = True
                                                            End If

                                                        Next

                                                    End If

                                                    ' Stops the playlist and sets the scheduler's timer
                                                    ' interval to 10 so that the scheduler acts on it
                                                    ' soon. Exit Sub also leaves the retry loop.
                                                    If Restart Then
                                                        myLogging.LogEvent("Folder content changed. Restarting playlist. ", EventLogEntryType.Information)
                                                        StopPlaylist(Server.AssignmentType.VideoPlaylist, True)
                                                        VideoLayer.Scheduler.TimerInterval = 10
                                                        Exit Sub
                                                    End If

                                                End If

                                            End If

                                            ' This runs on every pass that needs no restart,
                                            ' including while downloading or when the selection is
                                            ' not Folder. Errors are swallowed, so a failure
                                            ' keeps the previous order.
                                            CurrentPlaylistItems(Server.AssignmentType.VideoPlaylist) = myLocalDatabase.RandomizePlaylistItems(CurrentPlaylist(Server.AssignmentType.VideoPlaylist), CurrentPlaylistItems(Server.AssignmentType.VideoPlaylist))

                                        Catch ex As Exception

                                        End Try

                                    End If
                                End If
                            End With

                            ' Same release as in the block above, guarded here because the With
                            ' block may leave the variable set or not.
                            Try
                                If SlideShowPresentation IsNot Nothing Then
                                    Marshal.ReleaseComObject(SlideShowPresentation)
                                    SlideShowPresentation = Nothing

                                    GC.Collect()
                                    GC.WaitForPendingFinalizers()
                                    GC.Collect()
                                    GC.WaitForPendingFinalizers()
                                End If
                            Catch ex As Exception

                            End Try

                        End If

                    End If
                End If

                ' A pass that throws nothing ends the retries.
                Exit For

            Catch ex As Exception
                ' On the last try the error is only logged. NextSlide never passes an error to its
                ' caller.
                If x = 50 Then
                    myLogging.LogDebug("Give up. NextSlide Error " & ex.Message)
                Else
                    ' Taking one from x repeats this try number, so a busy answer does not bring
                    ' the give-up point closer.
                    If ex.Message.Contains("(RPC_E_SERVERCALL_RETRYLATER)") Then x -= 1
                    myLogging.LogDebug("(warning) NextSlide Error " & ex.Message)
                    Thread.Sleep(100)
                End If
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Stores filename on the presentation as the tag "IPOINT FILENAME", which GetiPointPPTFilename
    ''' reads back. There is no retry loop here: a failure is logged and swallowed after a 10 ms
    ''' pause, and the caller sees no error.
    ''' </summary>
    Private Sub SetiPointPPTFilename(ByVal p As PowerPoint.Presentation, filename As String)
        Dim t As Integer
        Try
            ' A missing presentation or tag collection leaves it untouched.
            If p IsNot Nothing AndAlso p.Tags IsNot Nothing Then
                t = 1
                For i As Integer = 1 To p.Tags.Count
                    ' An existing tag is deleted first, so the filename is written afresh.
                    If p.Tags.Name(i) = "IPOINT FILENAME" Then
                        p.Tags.Delete("IPOINT FILENAME")
                        Exit For
                    End If
                Next
                ' Adding the tag changes the presentation, so it is marked as saved to keep
                ' closing it from prompting.
                p.Tags.Add("IPOINT FILENAME", filename)
                myLogging.LogDebug("Presentation Saved 6 ")
                p.Saved = MsoTriState.msoTrue
            End If
        Catch ex As Exception
            myLogging.LogDebug("SetiPointPPTFilename Error: " & ex.Message)
            If ex.Message.Contains("(RPC_E_SERVERCALL_RETRYLATER)") Then t -= 1
            myLogging.LogDebug("(warning) SetiPointPPTFilename error " & ex.Message)
            If t = 50 Then
                Throw New System.Exception(ex.Message)
            End If
            Threading.Thread.Sleep(10)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the value of the "IPOINT FILENAME" tag, or "" when the presentation has no such tag.
    ''' Each failed read is retried after 10 ms, and busy answers are not counted. The exception
    ''' thrown after 50 failures is caught by the outer Catch, so any failure, including a
    ''' presentation of Nothing, also ends as "".
    ''' </summary>
    Private Function GetiPointPPTFilename(ByRef p As PowerPoint.Presentation) As String
        Try

            For t = 1 To 50
                Try
                    For i = 1 To p.Tags.Count
                        If p.Tags.Name(i) = "IPOINT FILENAME" Then
                            Return p.Tags.Value(i)
                        End If
                    Next
                    Return ""
                Catch ex As Exception
                    If ex.Message.Contains("(RPC_E_SERVERCALL_RETRYLATER)") Then t -= 1
                    myLogging.LogDebug("(warning) GetiPointPPTFilename error " & ex.Message)
                    If t = 50 Then
                        Throw New System.Exception(ex.Message)
                    End If
                    Threading.Thread.Sleep(10)
                End Try
            Next

        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Fits the slides to the screen's aspect ratio only when AspectRatioSet reports a mismatch.
    ''' The shapes whose distortion would show, such as charts, pictures, media and OLE objects on
    ''' the title master and on every slide, get their aspect ratio locked first. Only after that is
    ''' the slide width changed, so those shapes scale evenly with it.
    ''' </summary>
    Private Sub ResizePowerPointAspectRatio(ByRef p As PowerPoint.Presentation)

        Dim shape As PowerPoint.Shape

        Try

            If Not AspectRatioSet(p) Then

                ' Only a presentation with a title master has its master shapes locked as well.
                If p.HasTitleMaster Then

                    For i = 1 To p.TitleMaster.Shapes.Count
                        shape = p.TitleMaster.Shapes(i)

                        If (shape.Type = MsoShapeType.msoChart) Or (shape.Type = MsoShapeType.msoPicture) Or (shape.Type = MsoShapeType.msoLinkedPicture) Or (shape.Type = MsoShapeType.msoLinkedOLEObject) Or (shape.Type = MsoShapeType.msoMedia) Or (shape.Type = MsoShapeType.msoLinkedPicture) Or (shape.Type = MsoShapeType.msoOLEControlObject) Then

                            SetAspectRatio(p, shape)
                        End If
                    Next

                End If

                For s As Integer = 1 To p.Slides.Count
                    For i As Integer = 1 To p.Slides(s).Shapes.Count
                        shape = p.Slides(s).Shapes(i)

                        If (shape.Type = MsoShapeType.msoChart) Or (shape.Type = MsoShapeType.msoPicture) Or (shape.Type = MsoShapeType.msoLinkedPicture) Or (shape.Type = MsoShapeType.msoLinkedOLEObject) Or (shape.Type = MsoShapeType.msoMedia) Or (shape.Type = MsoShapeType.msoLinkedPicture) Or (shape.Type = MsoShapeType.msoOLEControlObject) Then

                            SetAspectRatio(p, shape)

                        End If
                    Next
                Next

                ' Releases the reference still held in the shape variable and collects twice, so
                ' that its wrapper is finalized before the slide size changes.
                Try
                    If shape IsNot Nothing Then
                        Marshal.ReleaseComObject(shape)
                        shape = Nothing

                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                Catch ex As Exception

                End Try

                ' Called without a shape, SetAspectRatio changes the slide width, after every lock
                ' above has been set.
                SetAspectRatio(p)

            End If

        Catch ex As Exception
            ' Any failure restarts PowerPoint unless the form is stopping. Clearing the video
            ' layer's playlist makes the scheduler start it again, and the method returns without
            ' an error. Only a failure of the restart itself sends the original message on to the
            ' caller.
            Try
                myLogging.LogDebug("Restart PowerPoint ResizePowerPointAspectRatio")
                If Me.Stopping Then Exit Sub
                Me.RestartingPowerPointAfterError = True

                Me.StopPowerPoint()
                If VideoLayer IsNot Nothing Then VideoLayer.Playlist = Nothing
                Me.StartPowerPoint()
                Exit Sub
            Catch

            End Try
            Throw New System.Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the presentation p as a show, with looping on when LoopUntilStopped is set. It hides
    ''' the pointer, stretches the show over several monitors, activates and resumes it, and then
    ''' brings its window to the front on a worker thread. Because DoEvents lets other handlers run
    ''' between steps, the show may have been stopped meanwhile, so _PowerPointSlideShowRunning is
    ''' checked again after each stage. If every try fails, PowerPoint is stopped and the host
    ''' restarted.
    ''' </summary>
    Private Sub StartPowerPointSlideShow(ByRef p As PowerPoint.Presentation, LoopUntilStopped As Boolean)

        ' The monitor counts are read once, before the retries. They are used only for the window
        ' stretch further down.
        Dim monHor As Double = MonitorsHorizontal()
        Dim monVer As Double = MonitorsVertical()

        Try
            ' Up to 50 tries of the whole sequence. A busy answer does not use up a try, and the
            ' 50th failure goes to the outer Catch.
            For x = 1 To 50

                Try

                    If AdvancedLogging() Then
                        myLogging.LogDebug("StartPowerPointSlideShow (r " & x & ") " & p.FullName)
                    End If
                    myLogging.LogDebug("StartPowerPointSlideShow 1 " & LoopUntilStopped)
                    ' NextSlide reads this flag to tell a single looping item from a playlist.
                    myPowerPointSingleSlideShowMode = LoopUntilStopped

                    If LoopUntilStopped Then
                        If AdvancedLogging() Then
                            myLogging.LogDebug("StartPowerPointSlideShow 2")
                        End If
                        ' The setting is written only when it differs, so that an unchanged
                        ' presentation is not modified.
                        If p.SlideShowSettings.LoopUntilStopped <> MsoTriState.msoTrue Then
                            p.SlideShowSettings.LoopUntilStopped = MsoTriState.msoTrue

                        End If
                    Else
                        If AdvancedLogging() Then
                            myLogging.LogDebug("StartPowerPointSlideShow 3 a")
                        End If
                        If p.SlideShowSettings.LoopUntilStopped <> MsoTriState.msoFalse Then
                            If modFunctions.AdvancedLogging() Then
                                myLogging.LogDebug("StartPowerPointSlideShow 3 b")
                            End If
                            p.SlideShowSettings.LoopUntilStopped = MsoTriState.msoFalse
                            If modFunctions.AdvancedLogging() Then
                                myLogging.LogDebug("StartPowerPointSlideShow 3 c")
                            End If
                        End If
                    End If
                    If modFunctions.AdvancedLogging() Then
                        myLogging.LogDebug("StartPowerPointSlideShow 3 d")
                    End If
                    If p IsNot Nothing Then
                        myLogging.LogDebug("StartPowerPointSlideShow 3 e")
                        ' The looping change above would make the presentation count as changed,
                        ' so it is marked as saved to keep any save prompt from covering the show.
                        p.Saved = MsoTriState.msoTrue
                    End If
                    Dim myPPSlideShowWindow As PowerPoint.SlideShowWindow = Nothing
                    If p IsNot Nothing Then
                        If modFunctions.AdvancedLogging() Then
                            myLogging.LogDebug("StartPowerPointSlideShow 3 f")
                        End If
                        ' The flag is set before Run so that the watch started below sees a
                        ' running show. StopPowerPoint or ClosePowerPointSlideShows clear it, and
                        ' the checks that follow stop here when that has happened during Run.
                        _PowerPointSlideShowRunning = True
                        myPPSlideShowWindow = p.SlideShowSettings.Run()
                        If modFunctions.AdvancedLogging() Then
                            myLogging.LogDebug("StartPowerPointSlideShow 3 fb")
                        End If
                        If Not _PowerPointSlideShowRunning Then
                            myLogging.LogDebug("StartPowerPointSlideShow: SlideShow was ended already")
                            Exit Sub
                        End If
                    End If
                    ' PowerPointSpecific is created only the first time a show starts, and is kept
                    ' after that.
                    If Me.PowerPointSpecific Is Nothing Then
                        If modFunctions.AdvancedLogging() Then
                            myLogging.LogDebug("KXD: PowerPointSpecific 4 ")
                        End If
                        Me.PowerPointSpecific = New clsPowerPointSpecific()
                    End If

                    If modFunctions.AdvancedLogging() Then
                        myLogging.LogDebug("StartPowerPointSlideShow 3 g")
                    End If
                    Me.PowerPointSpecific.PowerPointSlideShowStarted()
                    If modFunctions.AdvancedLogging() Then
                        myLogging.LogDebug("StartPowerPointSlideShow 4")
                    End If
                    If Not _PowerPointSlideShowRunning Then
                        myLogging.LogDebug("StartPowerPointSlideShow: SlideShow was ended already")
                        Exit Sub
                    End If

                    Try
                        ' Puts the ticker form back above the newly opened show window. A failure
                        ' here does not stop the start.
                        If _ppTicker IsNot Nothing Then
                            myLogging.LogDebug("ppTicker frmviewer.StartPowerPointSlideShow bringtofront")
                            _ppTicker.BringToFront()
                        End If
                    Catch

                    End Try
                    If modFunctions.AdvancedLogging() Then
                        myLogging.LogDebug("StartPowerPointSlideShow 5")
                    End If
                    System.Windows.Forms.Application.DoEvents()
                    If modFunctions.AdvancedLogging() Then
                        myLogging.LogDebug("StartPowerPointSlideShow 6")
                    End If

                    If myPPSlideShowWindow IsNot Nothing Then
                        ' The pointer is hidden in a loop of its own, with the same busy-retry
                        ' rule, and throws after 50 failures. Its exception falls into the outer
                        ' try, which then repeats the whole sequence, Run included.
                        For x2 = 1 To 50

                            If modFunctions.AdvancedLogging() Then
                                myLogging.LogDebug("StartPowerPointSlideShow 7a")
                            End If

                            If Not _PowerPointSlideShowRunning Then
                                myLogging.LogDebug("StartPowerPointSlideShow: SlideShow was ended already")
                                Exit Sub
                            End If

                            System.Windows.Forms.Application.DoEvents()
                            Try
                                System.Windows.Forms.Application.DoEvents()
                                If myPPSlideShowWindow IsNot Nothing Then
                                    Dim DoNotHidePointers As String = ""
                                    Try
                                        DoNotHidePointers = myLogging.GetConfigFileSetting(_configfile, "DoNotHidePointers")
                                        If DoNotHidePointers Is Nothing Then DoNotHidePointers = ""
                                    Catch ex As Exception
                                    End Try
                                    ' Any non-empty DoNotHidePointers setting in the configuration
                                    ' file leaves the pointer as PowerPoint shows it. A missing
                                    ' setting or a failed read counts as empty.
                                    If DoNotHidePointers = "" Then
                                        If myPPSlideShowWindow.View.PointerType <> PowerPoint.PpSlideShowPointerType.ppSlideShowPointerAlwaysHidden Then
                                            myPPSlideShowWindow.View.PointerType = PowerPoint.PpSlideShowPointerType.ppSlideShowPointerAlwaysHidden
                                        End If
                                    End If
                                End If
                                If modFunctions.AdvancedLogging() Then
                                    myLogging.LogDebug("StartPowerPointSlideShow 7b")
                                End If
                                Exit For
                            Catch ex As Exception
                                myLogging.LogDebug("StartPowerPointSlideShow catch 1 " & ex.Message)
                                If ex.Message.Contains("(RPC_E_SERVERCALL_RETRYLATER)") Then x2 -= 1
                                System.Windows.Forms.Application.DoEvents()
                                Threading.Thread.Sleep(100)
                                If x2 = 50 Then
                                    myLogging.LogDebug("StartPowerPointSlideShow catch 1b " & ex.Message)
                                    Throw New System.Exception(ex.Message)
                                End If
                            End Try

                        Next

                        If modFunctions.AdvancedLogging() Then
                            myLogging.LogDebug("StartPowerPointSlideShow 7d")
                        End If
                        'need to redo the extend the slide show if required
                        If monHor > 1 Or monVer > 1 Then
                            If myPlayer.Player.DisplayMonitor = 0 Then
                                If myPPSlideShowWindow IsNot Nothing Then
                                    myPPSlideShowWindow.Width = myPPSlideShowWindow.Width * monHor
                                    myPPSlideShowWindow.Height = myPPSlideShowWindow.Height * monVer
                                    myPPSlideShowWindow.Left = 0
                                    myPPSlideShowWindow.Top = 0
                                End If
                            End If
                            If modFunctions.AdvancedLogging() Then
                                myLogging.LogDebug("StartPowerPointSlideShow 8")
                            End If
                        End If


                        ' Activates the show window and resumes a paused show. The window count is
                        ' checked first because the show may have closed meanwhile.
                        For x4 = 1 To 50
                            Try

                                If Not _PowerPointSlideShowRunning Then
                                    myLogging.LogDebug("StartPowerPointSlideShow: SlideShow was ended already")
                                    Exit Sub
                                End If
                                If myPPSlideShowWindow IsNot Nothing Then

                                    If Me.myPowerPoint.SlideShowWindows.Count > 0 Then

                                        If modFunctions.AdvancedLogging() Then
                                            myLogging.LogDebug("StartPowerPointSlideShow 9")
                                        End If
                                        myPPSlideShowWindow.Activate()
                                        If myPPSlideShowWindow.View.State = PowerPoint.PpSlideShowState.ppSlideShowPaused Then
                                            myPPSlideShowWindow.View.State = PowerPoint.PpSlideShowState.ppSlideShowRunning
                                        End If
                                        If modFunctions.AdvancedLogging() Then
                                            myLogging.LogDebug("StartPowerPointSlideShow 10")
                                        End If

                                    End If

                                End If

                                If modFunctions.AdvancedLogging() Then
                                    myLogging.LogDebug("StartPowerPointSlideShow 10a")
                                End If

                                Exit For

                            Catch ex As System.Exception
                                myLogging.LogDebug("StartPowerPointSlideShow catch 2 " & ex.Message)
                                If ex.Message.Contains("(RPC_E_SERVERCALL_RETRYLATER)") Then x4 -= 1
                                System.Windows.Forms.Application.DoEvents()
                                Threading.Thread.Sleep(100)
                                If x4 = 50 Then
                                    myLogging.LogDebug("StartPowerPointSlideShow catch 2b " & ex.Message)
                                    Throw New System.Exception(ex.Message)
                                End If
                            End Try

                        Next

                        If modFunctions.AdvancedLogging() Then
                            myLogging.LogDebug("StartPowerPointSlideShow 10b")
                        End If

                        System.Windows.Forms.Application.DoEvents()

                        If modFunctions.AdvancedLogging() Then
                            myLogging.LogDebug("StartPowerPointSlideShow 10c")
                        End If

                        If myPPSlideShowWindow IsNot Nothing Then

                            If Not _PowerPointSlideShowRunning Then
                                myLogging.LogDebug("StartPowerPointSlideShow: SlideShow was ended already")
                                Exit Sub
                            End If

                            If modFunctions.AdvancedLogging() Then
                                myLogging.LogDebug("StartPowerPointSlideShow 10d")
                            End If

                            ' BeginInvoke runs BringPowerPointToFront on a thread-pool thread, so
                            ' this method does not wait for it. The presentation is found again
                            ' there by its full name.
                            Dim BringPowerPointToFrontDelegate = New BringPowerPointToFrontDel(AddressOf BringPowerPointToFront)
                            BringPowerPointToFrontDelegate.BeginInvoke(myPPSlideShowWindow.Presentation.FullName, Nothing, Nothing)
                        End If

                        If modFunctions.AdvancedLogging() Then
                            myLogging.LogDebug("StartPowerPointSlideShow 11")
                        End If
                    End If

                    Try
                        ' Only the runtime wrapper of the window is released. The show itself
                        ' keeps running.
                        If myPPSlideShowWindow IsNot Nothing Then Marshal.ReleaseComObject(myPPSlideShowWindow)
                    Catch ex As Exception

                    End Try
                    Dim VRP As clsLocalDatabase.Schedule = Me.TelevisionLayer.Playlist
                    Dim TSP As clsLocalDatabase.Schedule = Me.TickerLayer.Playlist

                    If modFunctions.AdvancedLogging() Then
                        myLogging.LogDebug("StartPowerPointSlideShow 12")
                    End If

                    ' A full pass ends the retries.
                    Exit For

                Catch ex As Exception
                    myLogging.LogDebug("(warning) StartPowerPointSlideShow catch 3 (" & x & ") " & ex.Message)
                    ' Same busy-retry rule as the loops above. The 50th failure throws into the
                    ' outer Catch.
                    If ex.Message.Contains("(RPC_E_SERVERCALL_RETRYLATER)") Then x -= 1
                    Threading.Thread.Sleep(100)
                    If x = 50 Then
                        Throw New System.Exception(ex.Message)
                    End If
                End Try
            Next

        Catch ex As Exception
            ' The last resort: PowerPoint is stopped, ignoring its own errors, and the host is
            ' restarted. The original error reaches the caller only if that restart throws.
            Try
                myLogging.LogDebug("Restart PowerPoint StartPowerPointSlideShow " & ex.Message)
                Try
                    Me.StopPowerPoint()
                Catch
                End Try
                Dim host As New Hoster
                host.Restart()
                Exit Sub
            Catch exx As Exception
                myLogging.LogDebug("Error Restart PowerPoint StartPowerPointSlideShow " & exx.Message)
            End Try
            Throw New System.Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Starts PowerPoint for the slide shows, with its alerts off.
    ''' </summary>
    Public Sub StartPowerPoint()
        Try
            myLogging.LogDebug("StartPowerPoint")
            ' CreateObject starts a new PowerPoint through its COM ProgID, late bound. On failure
            ' the error goes to the event log, and neither myPowerPoint nor myPowerpointRunning is
            ' updated.
            myPowerPoint = CreateObject("PowerPoint.Application")
            PowerPointSpecific.DisplayAlerts()
            myPowerpointRunning = True
        Catch ex As Exception
            myLogging.LogEvent("Failed to start PowerPoint: " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Ends the watch on the slide shows and quits PowerPoint; a PowerPoint that no longer answers
    ''' is let go all the same.
    ''' </summary>
    Public Sub StopPowerPoint()
        myLogging.LogDebug("StopPowerPoint")
        ' The flag is cleared before Quit, so a StartPowerPointSlideShow still between steps stops
        ' at its next check.
        _PowerPointSlideShowRunning = False
        PowerPointSpecific.PowerPointSlideShowStopped()
        Try
            If myPowerPoint IsNot Nothing Then myPowerPoint.Quit()
        Catch ex As Exception
            myLogging.LogDebug("(warning) StopPowerPoint " & ex.Message)
        End Try
        ' The reference is dropped even when Quit failed.
        myPowerPoint = Nothing
        myPowerpointRunning = False
    End Sub

    ''' <summary>
    ''' Ends the running slide shows, the watch on them first, so that their end starts no next item.
    ''' </summary>
    Public Sub ClosePowerPointSlideShows()
        ' Clearing the flag first lets a start still in progress see that its show has been ended.
        _PowerPointSlideShowRunning = False
        PowerPointSpecific.PowerPointSlideShowStopped()
        Try
            If myPowerPoint Is Nothing Then Exit Sub
            ' Windows are exited from the last one down, because exiting one removes it from the
            ' collection and would shift the indexes of the ones after it. The first failure ends
            ' the loop.
            For i As Integer = myPowerPoint.SlideShowWindows.Count To 1 Step -1
                myPowerPoint.SlideShowWindows(i).View.Exit()
            Next
        Catch ex As Exception
            myLogging.LogDebug("(warning) ClosePowerPointSlideShows " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the open presentations, marked as saved so that PowerPoint asks nothing.
    ''' </summary>
    Public Sub ClosePowerPointPresentations()
        Try
            If myPowerPoint Is Nothing Then Exit Sub
            ' Counts down for the same reason. Closing removes the presentation from the
            ' collection.
            For i As Integer = myPowerPoint.Presentations.Count To 1 Step -1
                myPowerPoint.Presentations(i).Saved = MsoTriState.msoTrue
                myPowerPoint.Presentations(i).Close()
            Next
        Catch ex As Exception
            myLogging.LogDebug("(warning) ClosePowerPointPresentations " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Activates the slide show of the presentation of that full name, bringing it to the front.
    ''' </summary>
    Public Sub BringPowerPointToFront(ByVal presentationname As String)
        ' Runs on a worker thread when StartPowerPointSlideShow calls it, so errors are only
        ' logged. Every show window whose presentation has this full name is activated.
        Try
            If myPowerPoint Is Nothing Then Exit Sub
            For i As Integer = 1 To myPowerPoint.SlideShowWindows.Count
                If myPowerPoint.SlideShowWindows(i).Presentation.FullName = presentationname Then myPowerPoint.SlideShowWindows(i).Activate()
            Next
        Catch ex As Exception
            myLogging.LogDebug("(warning) BringPowerPointToFront " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The media (sound and movie files) on the slides plays once from its start as its slide is
    ''' entered.
    ''' </summary>
    Private Sub ScanForSyncFiles(ByVal p As PowerPoint.Presentation)
        ' Only shapes on the slides themselves are scanned. Masters and layouts are not.
        For s As Integer = 1 To p.Slides.Count
            Dim slide As PowerPoint.Slide = p.Slides(s)
            For i As Integer = 1 To slide.Shapes.Count
                Dim shape As PowerPoint.Shape = slide.Shapes(i)
                If shape.Type = MsoShapeType.msoMedia Then PowerPointSpecific.AddEffect(slide, shape)
            Next
        Next
    End Sub

    ''' <summary>
    ''' True when the slides already have the shape of the viewer's screen.
    ''' </summary>
    Private Function AspectRatioSet(ByVal p As PowerPoint.Presentation) As Boolean
        ' Compares the slide ratio with the screen ratio, within 0.01. Example: 720 by 540 gives
        ' 1.333, against 1920 by 1080 giving 1.778, so the result is False. A slide height of 0
        ' makes the division Infinity or NaN, which also gives False.
        Return Math.Abs(p.PageSetup.SlideWidth / p.PageSetup.SlideHeight - ScreenXmax / ScreenYmax) < 0.01
    End Function

    ''' <summary>
    ''' With a shape, the shape keeps its aspect ratio when the slides are resized; without one, the
    ''' slides take the shape of the viewer's screen at their height.
    ''' </summary>
    Private Sub SetAspectRatio(ByVal p As PowerPoint.Presentation, Optional ByVal shape As PowerPoint.Shape = Nothing)
        If shape IsNot Nothing Then
            shape.LockAspectRatio = MsoTriState.msoTrue
        Else
            ' The height stays and the width follows the screen ratio. Example: height 540 on a
            ' 1920 by 1080 screen gives width 540 × 1920 / 1080 = 960.
            p.PageSetup.SlideWidth = p.PageSetup.SlideHeight * ScreenXmax / ScreenYmax
            p.Saved = MsoTriState.msoTrue
        End If
    End Sub

    ''' <summary>
    ''' The slide show that PowerPointSpecific saw end is the one of the presentation layer's
    ''' current item; its presentation, or Nothing when it is no longer open, goes to
    ''' myPowerPoint_SlideShowEnd.
    ''' </summary>
    Private Sub PowerPointSpecific_SlideShowEnded() Handles PowerPointSpecific.SlideShowEnded
        Dim pres As PowerPoint.Presentation = Nothing
        Try
            ' Presentations are matched on their full name against the current item's local file.
            ' When several match, the last one wins. An error leaves pres as Nothing or as the
            ' match found so far.
            For i As Integer = 1 To myPowerPoint.Presentations.Count
                If myPowerPoint.Presentations(i).FullName = CurrentPlaylistItem(Server.AssignmentType.VideoPlaylist).LocalFilename Then pres = myPowerPoint.Presentations(i)
            Next
        Catch ex As Exception
        End Try
        myPowerPoint_SlideShowEnd(pres)
    End Sub

    ''' <summary>
    ''' A show that has moved on to another slide goes to myPowerPoint_SlideShowNextSlide with its
    ''' window; a show that has ended meanwhile is left to SlideShowEnded.
    ''' </summary>
    Private Sub PowerPointSpecific_SlideShowNextSlide(ByVal Position As Integer) Handles PowerPointSpecific.SlideShowNextSlide
        Try
            ' Only the first show window is passed, and Position is not used. With no show window
            ' left, the index fails and the error is only logged.
            myPowerPoint_SlideShowNextSlide(myPowerPoint.SlideShowWindows(1))
        Catch ex As Exception
            myLogging.LogDebug("(warning) SlideShowNextSlide " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' PowerPoint failed to answer: as when a presentation fails to open, PowerPoint is restarted
    ''' and the presentation layer's playlist cleared, so that its scheduler starts it again.
    ''' </summary>
    Private Sub PowerPointSpecific_ErrorsOnPowerPoint() Handles PowerPointSpecific.ErrorsOnPowerPoint
        ' No restart while the form is stopping, so that shutting down does not start a new
        ' PowerPoint.
        If Stopping Then Exit Sub
        myLogging.LogDebug("Restart PowerPoint ErrorsOnPowerPoint")
        RestartingPowerPointAfterError = True
        StopPowerPoint()
        If VideoLayer IsNot Nothing Then VideoLayer.Playlist = Nothing
        StartPowerPoint()
    End Sub

    ''' <summary>
    ''' The DataPoint add-in's error watch: while a slide show runs PowerPoint's alerts are kept
    ''' off, so that an error of the add-in puts no message box over the show.
    ''' </summary>
    Private Sub _tmrDataPointErrors_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrDataPointErrors.Elapsed
        ' The alerts are set again on each tick, not just once, while a show runs.
        If _PowerPointSlideShowRunning Then PowerPointSpecific.DisplayAlerts()
    End Sub

End Class
