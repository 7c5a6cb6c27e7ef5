''' <summary>Tickers and the running text the server builds for them.</summary>
<Collection("server")>
Public Class TickerTests
    Private ReadOnly fx As ServerFixture

    Public Sub New(fixture As ServerFixture)
        fx = fixture
    End Sub

    ''' <summary>
    ''' The server has no call that adds a ticker, so the test writes three into the database: a
    ''' fixed text, a database ticker on a table of the test's own database, and one with a ticker
    ''' assignment. DeleteTicker removes that one with its assignment, tells the scheduler and
    ''' reloads the running texts: the fixed text on one line ({VAR NOW} is the player's to fill
    ''' in), the database rows joined. A row added to the test's database reaches TickerText
    ''' through the 1 s timer, and a passive player is sent the new text (tTickerTextChanged).
    ''' </summary>
    <Fact>
    Public Sub DeleteTicker_ReloadsRunningTexts_TimerSendsDatabaseChanges()
        Dim srv As IServer = fx.Client()
        Dim db As String = Path.Combine(fx.Folder, "database.mdb")
        Dim news As String = Path.Combine(Path.GetTempPath(), "ipoint-news-" & Guid.NewGuid.ToString("N") & ".mdb")
        TestData.Execute(news, "CREATE TABLE Headlines (ID INTEGER PRIMARY KEY AUTOINCREMENT, Headline TEXT)")
        TestData.Execute(news, "INSERT INTO Headlines (Headline) VALUES (?), (?)", "Rain at noon", "Trains on time")
        Dim insert As String = "INSERT INTO TblTickers (Name, Mode, [Text], BackColor, FontColor, Font, Location, [Size], Speed, [Database], DataObject, DataField, RecordSeparator, RefreshRate, Direction) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
        Dim fixedId As Long = TestData.Execute(db, insert, "ticker-test-fixed", 1, "Time: ={VAR NOW HH:mm}" & vbCrLf & "Welcome", "#000080", "#FFFF00", "Arial", 2, 24, 5, "", "", "", "", 1, 2)
        Dim dbId As Long = TestData.Execute(db, insert, "ticker-test-database", 2, "", "#000080", "#FFFF00", "Arial", 2, 24, 5, "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & news & ";", "Headlines", "Headline", " +++ ", 1, 2)
        Dim goneId As Long = TestData.Execute(db, insert, "ticker-test-delete", 1, "Gone", "#000080", "#FFFF00", "Arial", 2, 24, 5, "", "", "", "", 1, 2)
        Dim assignmentId As Long = TestData.Execute(db, "INSERT INTO TblAssignments (Priority, DateFrom, DateTo, TimeFrom, TimeTo, Mondays, Tuesdays, Wednesdays, Thursdays, Fridays, Saturdays, Sundays, Type, TVMode, TVLeft, TVTop, TVWidth, TVHeight, TVChannel, TickerID, MMSChannel, MMSMode, MMSLeft, MMSTop, MMSWidth, MMSHeight) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                                                    1, "2030-01-01 00:00:00", "2030-12-31 00:00:00", "1899-12-30 00:00:00", "1899-12-30 23:59:59", -1, -1, -1, -1, -1, -1, -1, 4, 0, 0, 0, 0, 0, 0, goneId, "", 0, 0, 0, 0, 0)
        Dim sched As Guid = fx.ConnectScheduler("ticker-scheduler")
        Dim player As Guid = srv.Connect("*", "ticker-player", False, CType(Nothing, IPlayerApplication), "", New Hashtable)
        Try
            Dim gone As Server.Ticker = CType(srv, Server).Tickers(sched).Cast(Of Server.Ticker).Single(Function(t) t.DBID = goneId)
            Assert.Equal("ticker-test-delete", gone.Name)
            srv.GetNotifications(sched)
            srv.DeleteTicker(sched, gone)
            Assert.DoesNotContain(CType(srv, Server).Tickers(sched).Cast(Of Server.Ticker), Function(t) t.DBID = goneId)
            Assert.DoesNotContain(srv.Assignments(sched).Cast(Of Server.Assignment), Function(a) a.DBID = assignmentId)
            Dim deleted As Notifications.tTicker = fx.Drain(sched).OfType(Of Notifications.tTicker).Single
            Assert.Equal({Notifications.EventAction.Deleted, CDbl(goneId)}, {deleted.Action, deleted.Ticker.DBID})
            Assert.Equal("Time: ={VAR NOW HH:mm} Welcome", srv.TickerText(player, fixedId))
            Assert.Equal("Rain at noon +++ Trains on time", srv.TickerText(player, dbId))

            srv.GetNotifications(player)
            TestData.Execute(news, "INSERT INTO Headlines (Headline) VALUES (?)", "Sun tomorrow")
            Dim sent As New List(Of Notifications.tTickerTextChanged)
            For i As Integer = 1 To 50
                Threading.Thread.Sleep(200)
                sent.AddRange(fx.Drain(player).OfType(Of Notifications.tTickerTextChanged))
                If sent.Count > 0 Then Exit For
            Next
            Dim expected As String = "Rain at noon +++ Trains on time +++ Sun tomorrow"
            Assert.Equal({CStr(dbId), expected}, {CStr(sent.Single.ID), sent.Single.text})
            Assert.Equal(expected, srv.TickerText(player, dbId))
        Finally
            srv.Disconnect(player)
            For Each t As Server.Ticker In CType(srv, Server).Tickers(sched)
                If t.Name.StartsWith("ticker-test-") Then srv.DeleteTicker(sched, t)
            Next
            srv.Disconnect(sched)
            File.Delete(news)
        End Try
    End Sub
End Class
