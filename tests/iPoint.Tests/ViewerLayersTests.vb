''' <summary>
''' The viewer's TV, streaming video and ticker layers. The player is joined, its viewer
''' started by the tray menu and ended by its Exit as in ViewerTests; each assignment reaches the
''' running player as the server sends it (Hoster).
''' </summary>
<Collection("server")>
Public Class ViewerLayersTests
    Implements IDisposable

    Private ReadOnly Viewer As ViewerTests
    Private ReadOnly Host As New Hoster

    Public Sub New(fixture As ServerFixture)
        Viewer = New ViewerTests(fixture)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Viewer.Dispose()
    End Sub

    ''' <summary>
    ''' A TV assignment opens frmTV at its place on the viewer, in one step (a step at the size
    ''' zero window's smallest size is handed X as 65532 wide), tuned to its channel, on the
    ''' player's input (cable: input type 0) and, the player's sound being off, at the capture's
    ''' lowest volume (-4000); its removal hides it and lets go of the capture device.
    ''' </summary>
    <Fact>
    Public Sub TVAssignment_OpensFrmTV_OnItsChannel()
        Viewer.Connect()
        myPlayer.Player.TVInput = Server.TVInput.Cable
        Viewer.StartViewer()
        ViewerTests.WaitForStarted()
        Dim asg As Server.Assignment = Assignment(3, 200)
        asg.TVMode = Server.TVMode.Manual : asg.TVLeft = 10 : asg.TVTop = 20 : asg.TVWidth = 320 : asg.TVHeight = 240 : asg.TVChannel = 12
        Dim tv As frmTV = myViewer._pptv
        Dim places As New List(Of Rectangle)
        AddHandler tv.Move, Sub() places.Add(tv.Bounds)
        Host.AssignmentAdded(asg)
        WaitFor(Function() tv.Visible AndAlso tv.Ready, 10)
        Assert.Equal({New Rectangle(myViewer.Left + 10, myViewer.Top + 20, 320, 240)}, places.Append(tv.Bounds).Distinct())
        Assert.Equal({12, 0, -4000}, {tv.Channel, tv.Pptv1.ltmmCapture.TVTuner.InputType, tv.Pptv1.ltmmCapture.Volume})
        Host.AssignmentDeleted(asg)
        WaitFor(Function() Not tv.Visible AndAlso tv.Pptv1.ltmmCapture.TVTuner Is Nothing, 5)
    End Sub

    ''' <summary>
    ''' A streaming assignment opens frmMMS over the whole display, playing its channel muted as the
    ''' player's sound is off; a new channel in the changed assignment is played in its stead, and
    ''' the assignment's removal stops and hides it.
    ''' </summary>
    <Fact>
    Public Sub StreamingAssignment_OpensFrmMMS_AndFollowsItsChannel()
        Viewer.Connect()
        Viewer.StartViewer()
        ViewerTests.WaitForStarted()
        Host.AssignmentAdded(Streaming("mms://127.0.0.1/news"))
        Dim mms As frmMMS = myViewer._ppmms
        WaitFor(Function() mms.Visible AndAlso mms.wmStream.playState = 3, 10)
        Assert.Equal(New Rectangle(ScreenXmin, ScreenYmin, ScreenXmax, ScreenYmax), mms.Bounds)
        Assert.Equal({"mms://127.0.0.1/news", "True"}, {mms.wmStream.URL, CStr(mms.wmStream.settings.mute)})
        Host.AssignmentChanged(Streaming("mms://127.0.0.1/sport"))
        WaitFor(Function() mms.wmStream.URL = "mms://127.0.0.1/sport" AndAlso mms.wmStream.playState = 3, 5)
        Host.AssignmentDeleted(Streaming("mms://127.0.0.1/sport"))
        WaitFor(Function() Not mms.Visible AndAlso mms.wmStream.playState = 1, 5)
    End Sub

    ''' <summary>
    ''' A ticker assignment hands clsTicker the ticker's own fixed text while the server has no
    ''' running text for it, then the server's text (TickerText), then the text the server sends
    ''' on a change (tTickerTextChanged). The WPF display can't be made under Mono: that stays in
    ''' the ticker, and the viewer runs on and answers.
    ''' </summary>
    <Fact>
    Public Sub TickerAssignment_HandsItsTextToClsTicker()
        Viewer.Connect()
        myLocalDatabase.Tickers = New Collection From {New Server.Ticker With {.DBID = 7, .Name = "news", .Mode = Server.TickerDisplayMode.FixedText, .Text = "Welcome"}}
        Dim srv As New TickerServer(_server)
        _server = CType(srv.GetTransparentProxy(), Server)
        Viewer.StartViewer()
        ViewerTests.WaitForStarted()
        Dim asg As Server.Assignment = Assignment(4, 300)
        asg.Ticker = "news"
        Host.AssignmentAdded(asg)
        WaitFor(Function() myViewer._ppTicker IsNot Nothing AndAlso myViewer._ppTicker.TickerText = "Welcome", 10)
        srv.Text = "Rain at noon"
        WaitFor(Function() myViewer._ppTicker.TickerText = "Rain at noon", 5)
        srv.Text = "Sun tomorrow"
        Host.Notifications(New ArrayList From {New Notifications.tTickerTextChanged With {.ID = 7, .text = "Sun tomorrow"}})
        Assert.Equal("Sun tomorrow", myViewer._ppTicker.TickerText)
        Assert.True(myViewer.Running AndAlso myViewer.BeginInvoke(New MethodInvoker(Sub() myViewer.Refresh())).AsyncWaitHandle.WaitOne(5000))
    End Sub

    ''' <summary>
    ''' An assignment of the type to this player for the whole of every day, at the priority the
    ''' player reads for the type (200 for TV, 300 for tickers).
    ''' </summary>
    Private Shared Function Assignment(type As Integer, priority As Integer) As Server.Assignment
        Return New Server.Assignment With {.DBID = 90 + type, .Player = myPlayer.PlayerName, .Type = type, .Priority = priority, .DateFrom = Today, .DateTo = Today,
            .Mondays = True, .Tuesdays = True, .Wednesdays = True, .Thursdays = True, .Fridays = True, .Saturdays = True, .Sundays = True}
    End Function

    Private Shared Function Streaming(channel As String) As Server.Assignment
        Dim asg As Server.Assignment = Assignment(5, 100)
        asg.MMSMode = Server.MMSMode.Full
        asg.MMSChannel = channel
        Return asg
    End Function

    ''' <summary>
    ''' The server as the player reaches it: TickerText answers with Text, every other call goes
    ''' on to the fixture's Server.
    ''' </summary>
    Private Class TickerServer
        Inherits Runtime.Remoting.Proxies.RealProxy
        Public Text As String
        Private ReadOnly Real As Server

        Public Sub New(real As Server)
            MyBase.New(GetType(Server))
            Me.Real = real
        End Sub

        Public Overrides Function Invoke(msg As Runtime.Remoting.Messaging.IMessage) As Runtime.Remoting.Messaging.IMessage
            Dim m As Runtime.Remoting.Messaging.IMethodCallMessage = CType(msg, Runtime.Remoting.Messaging.IMethodCallMessage)
            If m.MethodName = "TickerText" Then Return New Runtime.Remoting.Messaging.ReturnMessage(Text, Nothing, 0, m.LogicalCallContext, m)
            Return RemotingServices.ExecuteMessage(Real, m)
        End Function
    End Class
End Class
