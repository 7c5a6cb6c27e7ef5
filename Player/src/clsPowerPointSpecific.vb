' Runs PowerPoint interop tasks and watches a running slide show for changes.
' PowerPointSlideShowStarted records the number of slide show windows and the first show's
' position, then starts a one-shot 100 ms System.Timers.Timer. Each Elapsed tick compares
' PowerPoint's state with those recorded values, raises the matching event and restarts the same
' timer. PowerPointSlideShowStopped ends the watch. The PowerPoint application used is
' modVars.myViewer.myPowerPoint.
Option Strict Off
Option Explicit On
Imports Microsoft.Office.Interop.PowerPoint
Public Class clsPowerPointSpecific

    ''' <summary>
    ''' This is a WithEvents field, so assigning a new timer or Nothing detaches the handlers from
    ''' the old one; that is how the watch is replaced or switched off.
    ''' </summary>
    Private WithEvents _tmrPowerPointEvents As System.Timers.Timer
    Private _currentSlideshows As Integer = 0
    Private _currentSlideShowPosition As Integer = 0

    Public Event SlideShowEnded()
    Public Event SlideShowNextSlide(ByVal Position As Integer)
    Public Event ErrorsOnPowerPoint()


    Public Sub AddEffect(ByRef slide As Microsoft.Office.Interop.PowerPoint.Slide, ByRef shape As Microsoft.Office.Interop.PowerPoint.Shape)

        Dim effect As Microsoft.Office.Interop.PowerPoint.Effect
        ' The appear effect fires on a page click, and the play settings below make a media shape
        ' start on entry, rewind after playing and not loop.
        effect = slide.TimeLine.MainSequence.AddEffect(shape, Microsoft.Office.Interop.PowerPoint.MsoAnimEffect.msoAnimEffectAppear, Microsoft.Office.Interop.PowerPoint.MsoAnimateByLevel.msoAnimateLevelNone, Microsoft.Office.Interop.PowerPoint.MsoAnimTriggerType.msoAnimTriggerOnPageClick, -1)

        Dim settings As PlaySettings
        settings = effect.EffectInformation.PlaySettings
        settings.LoopUntilStopped = Microsoft.Office.Core.MsoTriState.msoFalse
        settings.RewindMovie = Microsoft.Office.Core.MsoTriState.msoTrue
        settings.PlayOnEntry = Microsoft.Office.Core.MsoTriState.msoTrue


        Try
            If effect IsNot Nothing Then
                ' Releasing the effect's wrapper and then running collect and finalizer passes
                ' twice lets wrappers freed in the first pass be finalized and collected in the
                ' second.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(effect)
                effect = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If
        Catch ex As Exception

        End Try

    End Sub

    Public WriteOnly Property ShowStartupDialog(ByVal ppt As Microsoft.Office.Interop.PowerPoint.Application) As Boolean
        Set(ByVal Value As Boolean)
            ppt.ShowStartupDialog = If(Value, Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse)

            Try
                ' The setter releases the Application wrapper it was handed, so the caller should
                ' not go on using that same wrapper afterwards. Setting ppt to Nothing clears only
                ' the local copy.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(ppt)
                ppt = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
                GC.Collect()
                GC.WaitForPendingFinalizers()
            Catch ex As Exception

            End Try
        End Set
    End Property

#Region " PowerPoint Events "

    Public Sub PowerPointSlideShowStart(ByVal filename As String)
        'not used anymore
    End Sub
    Public Sub PowerPointSlideShowStarted()
        modVars.myLogging.LogDebug("powerpoint events start")

        ' Up to 600 attempts are made. An RPC_E_SERVERCALL_RETRYLATER error, which a busy
        ' PowerPoint returns, decrements i so it costs no attempt and waits 100 ms, while any
        ' other error uses up one attempt.
        For i As Integer = 1 To 600
            modVars.myLogging.LogDebug("PowerPointSlideShowStarted 1")
            Try
                ' If the viewer or its PowerPoint is missing, the loop still exits, but no timer
                ' is started and no events are raised.
                If modVars.myViewer IsNot Nothing Then
                    modVars.myLogging.LogDebug("PowerPointSlideShowStarted 2")
                    If modVars.myViewer.myPowerPoint IsNot Nothing Then
                        modVars.myLogging.LogDebug("PowerPointSlideShowStarted 3")
                        _currentSlideshows = modVars.myViewer.myPowerPoint.SlideShowWindows.Count
                        If _currentSlideshows > 0 Then _currentSlideShowPosition = modVars.myViewer.myPowerPoint.SlideShowWindows(1).View.CurrentShowPosition
                        ' A new timer replaces any earlier one. AutoReset False makes it fire
                        ' once, and the Elapsed handler restarts it.
                        _tmrPowerPointEvents = New System.Timers.Timer
                        _tmrPowerPointEvents.AutoReset = False
                        _tmrPowerPointEvents.Interval = 100
                        _tmrPowerPointEvents.Enabled = True
                        modVars.myLogging.LogDebug("PowerPointSlideShowStarted 4")
                    End If
                End If
                modVars.myLogging.LogDebug("powerpoint events start done")
                Exit For
            Catch ex As Exception
                modVars.myLogging.LogDebug("(warning) PowerPointSlideShowStarted " & ex.Message)
                If ex.Message.Contains("(RPC_E_SERVERCALL_RETRYLATER)") Then
                    i -= 1
                    System.Threading.Thread.Sleep(100)
                Else
                    modVars.myLogging.LogDebug("Error PowerPointSlideShowStarted: " & ex.Message)
                End If
                Continue For
            End Try
        Next

    End Sub

    Public Sub PowerPointSlideShowStopped()
        On Error Resume Next
        If Not _tmrPowerPointEvents Is Nothing Then
            modVars.myLogging.LogDebug("powerpoint events stop")
            _tmrPowerPointEvents.Enabled = False
            ' Dropping the field makes a tick already running see that its sender is no longer the
            ' current timer, so that tick does not restart it.
            _tmrPowerPointEvents = Nothing
            modVars.myLogging.LogDebug("powerpoint events stop done")
        End If
    End Sub

    Private Sub _tmrPowerPointEvents_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _tmrPowerPointEvents.Disposed
        modVars.myLogging.LogDebug("_tmrPowerPointEvents_Disposed ")
    End Sub

    Public Sub MinimizeWindow(ByVal p As Microsoft.Office.Interop.PowerPoint.Presentation)
        On Error Resume Next
        ' Windows(1) is the presentation's first document window; errors, such as there being no
        ' window, are ignored.
        p.Windows(1).WindowState = PpWindowState.ppWindowMinimized
    End Sub

    Public Sub DisplayAlerts()
        On Error Resume Next
        If modVars.myViewer IsNot Nothing Then
            If modVars.myViewer.myPowerPoint IsNot Nothing Then
                modVars.myViewer.myPowerPoint.DisplayAlerts = Microsoft.Office.Interop.PowerPoint.PpAlertLevel.ppAlertsNone
            End If
        End If

    End Sub

    ''' <summary>
    ''' Compares PowerPoint's slide shows with what was recorded: fewer shows raise SlideShowEnded,
    ''' another position of the first show raises SlideShowNextSlide, and a PowerPoint that fails
    ''' to answer raises ErrorsOnPowerPoint. The watch goes on until PowerPointSlideShowStopped or
    ''' a new PowerPointSlideShowStarted takes the timer away.
    ''' </summary>
    Private Sub _tmrPowerPointEvents_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles _tmrPowerPointEvents.Elapsed
        Try
            Dim windows As SlideShowWindows = modVars.myViewer.myPowerPoint.SlideShowWindows
            Dim count As Integer = windows.Count
            Dim position As Integer = _currentSlideShowPosition
            ' With no slide show windows the recorded position is kept, so only the count check
            ' can fire. Example: with 1 show recorded at position 3, a tick that sees 1 show at
            ' position 4 raises SlideShowNextSlide(4). A tick that sees 0 shows raises
            ' SlideShowEnded and records 0.
            If count > 0 Then position = windows(1).View.CurrentShowPosition
            If count < _currentSlideshows Then
                _currentSlideshows = count
                RaiseEvent SlideShowEnded()
            ElseIf position <> _currentSlideShowPosition Then
                _currentSlideShowPosition = position
                RaiseEvent SlideShowNextSlide(position)
            End If
        Catch ex As Exception
            modVars.myLogging.LogDebug("(warning) PowerPoint events " & ex.Message)
            ' Errors from a timer that has been replaced or dropped raise nothing.
            If sender Is _tmrPowerPointEvents Then RaiseEvent ErrorsOnPowerPoint()
        End Try
        ' The field is read once because another thread may set it to Nothing between the check
        ' and Start.
        Dim tmr As System.Timers.Timer = _tmrPowerPointEvents
        If sender Is tmr Then tmr.Start()
    End Sub

#End Region

End Class
