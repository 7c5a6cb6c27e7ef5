''' <summary>
''' Presentations in the viewer, run in this process as ViewerTests runs it. The PowerPoint
''' stand-in reads a presentation file as one line a slide, the line giving the slide's seconds.
''' </summary>
<Collection("server")>
Public Class ViewerPowerPointTests
    Implements IDisposable

    Private Shared ReadOnly Root As String = ViewerTests.Root
    Private ReadOnly Viewer As ViewerTests

    Public Sub New(fixture As ServerFixture)
        Viewer = New ViewerTests(fixture)
    End Sub

    ''' <summary>The tray menu's Exit; preloading back to its default.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Viewer.Dispose()
        PowerPointPresentationPreLoading = True
    End Sub

    ''' <summary>
    ''' Two presentations in turn: the first plays its two slides and at its end the second shows;
    ''' after it the first shows again, kept open (preloaded), with its file-name tag and its slides
    ''' in the screen's shape.
    ''' </summary>
    <Fact>
    Public Sub Presentations_PlayTheirSlides_AndMoveOnAtTheirEnd()
        Dim a As String = Presentation("a.ppt", 1, 1), b As String = Presentation("b.ppt", 1)
        Viewer.Connect(ViewerTests.Assignment(1, "slides", 5, Today, Today, a, b))
        myPlayer.Player.PowerPointObjectResize = True
        Viewer.StartViewer()
        WaitFor(Function() Position(a) = 2, 30)
        WaitFor(Function() Position(b) = 1, 3)
        WaitFor(Function() Position(a) = 1, 3)
        Dim pres As Microsoft.Office.Interop.PowerPoint.Presentation = RunningShow(a).Presentation
        Assert.Equal(2, myViewer.myPowerPoint.Presentations.Count)
        Assert.Equal(a, pres.Tags.Value(1))
        Assert.Equal(ScreenXmax / ScreenYmax, pres.PageSetup.SlideWidth / pres.PageSetup.SlideHeight, 2)
    End Sub

    ''' <summary>
    ''' Without preloading, the playlist's one presentation loops; an item added to the playlist on
    ''' the server ends the show at the end of its round, and the playlist starts again with both.
    ''' </summary>
    <Fact>
    Public Sub SinglePresentation_Loops_UntilItsPlaylistGetsAnotherItem()
        PowerPointPresentationPreLoading = False
        Dim a As String = Presentation("a.ppt", 1, 1), b As String = Presentation("b.ppt", 1)
        Viewer.Connect(ViewerTests.Assignment(1, "slides", 5, Today, Today, a))
        Viewer.StartViewer()
        WaitFor(Function() Position(a) = 2, 30)
        Dim show As Microsoft.Office.Interop.PowerPoint.SlideShowWindow = RunningShow(a)
        WaitFor(Function() Position(a) = 1, 3)
        Assert.Same(show, RunningShow(a))
        Dim srv As IServer = Viewer.fx.Client()
        Dim pl As Server.Playlist = srv.Playlists(Viewer.sched).Cast(Of Server.Playlist).Single(Function(p) p.Name = Viewer.Name & "-slides")
        srv.SavePlaylistItems(Viewer.sched, pl, ViewerTests.Items(a, b))
        WaitFor(Function() Position(b) = 1, 10)
        Assert.Equal(1, myViewer.myPowerPoint.Presentations.Count)
    End Sub

    ''' <summary>
    ''' PowerPoint goes away during the show: the viewer starts a new PowerPoint and the
    ''' presentation plays again in it.
    ''' </summary>
    <Fact>
    Public Sub PowerPointGoneAway_IsRestarted_AndThePresentationShowsAgain()
        Dim a As String = Presentation("a.ppt", 1, 1)
        Viewer.Connect(ViewerTests.Assignment(1, "slides", 5, Today, Today, a))
        Viewer.StartViewer()
        WaitFor(Function() Position(a) > 0, 30)
        Dim gone As Microsoft.Office.Interop.PowerPoint.Application = myViewer.myPowerPoint
        gone.Quit()
        WaitFor(Function() myViewer.myPowerPoint IsNot gone AndAlso Position(a) = 2, 10)
    End Sub

    ''' <summary>A presentation file as the stand-in reads it.</summary>
    Private Shared Function Presentation(name As String, ParamArray seconds() As Integer) As String
        Dim file As String = Path.Combine(Root, name)
        IO.File.WriteAllLines(file, seconds.Select(Function(s) s.ToString))
        Return file
    End Function

    ''' <summary>The viewer's running slide show of the file, or Nothing.</summary>
    Private Shared Function RunningShow(file As String) As Microsoft.Office.Interop.PowerPoint.SlideShowWindow
        Try
            Dim windows As Microsoft.Office.Interop.PowerPoint.SlideShowWindows = myViewer.myPowerPoint.SlideShowWindows
            For i As Integer = 1 To windows.Count
                If windows(i).Presentation.FullName = file Then Return windows(i)
            Next
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>The slide the file's show stands on, 0 with no show.</summary>
    Private Shared Function Position(file As String) As Integer
        Dim show As Microsoft.Office.Interop.PowerPoint.SlideShowWindow = RunningShow(file)
        Return If(show Is Nothing, 0, show.View.CurrentShowPosition)
    End Function
End Class
