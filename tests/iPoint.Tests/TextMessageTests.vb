''' <summary>Text messages and their assignments to players.</summary>
<Collection("server")>
Public Class TextMessageTests
    Private ReadOnly fx As ServerFixture

    Public Sub New(fixture As ServerFixture)
        fx = fixture
    End Sub

    ''' <summary>
    ''' Messages and an assignment of one to a player are added, listed, edited and deleted. An
    ''' added row's ID is the one the database gave (listed, and carried by the notice a passive
    ''' scheduler gets), and an assignment lists its player's name.
    ''' </summary>
    <Fact>
    Public Sub TextMessages_AndAssignments_AddListEditDelete()
        Dim srv As IServer = fx.Client()
        Dim sched As Guid = fx.ConnectScheduler("textmessage-scheduler")
        srv.AddPlayer(sched, New Server.Player With {.Name = "textmessage-player"})
        Try
            ' Discards notices already queued for the scheduler, so later drains see only this
            ' test's.
            srv.GetNotifications(sched)
            Dim sendAt As New Date(2030, 5, 4, 13, 30, 0)
            srv.AddTextMessage(sched, New Server.TextMessage With {.Title = "textmessage-drill", .Message = "At two." & vbCrLf & "By the stairs.", .SendAt = sendAt, .AutoClose = 30, .RequestAcknowledgement = True})
            srv.AddTextMessage(sched, New Server.TextMessage With {.Title = "textmessage-lunch", .Message = "Soup", .SendAt = sendAt})
            ' The filter on the title prefix skips messages other tests left in the shared
            ' database. Drill was added first and must be listed first.
            Dim messages As List(Of Server.TextMessage) = srv.TextMessages(sched).Cast(Of Server.TextMessage).Where(Function(m) m.Title.StartsWith("textmessage-")).ToList
            Assert.Equal({"textmessage-drill", "textmessage-lunch"}, messages.Select(Function(m) m.Title).ToArray)
            Dim drill As Server.TextMessage = messages(0)
            ' Values are compared as strings. UserClose was not set, so it must read False.
            Assert.Equal({"At two." & vbCrLf & "By the stairs.", CStr(sendAt), "30", "True", "False"}, {drill.Message, CStr(drill.SendAt), CStr(drill.AutoClose), CStr(drill.RequestAcknowledgement), CStr(drill.UserClose)})
            ' One notice per added message, in the same order and with the same database IDs as
            ' listed.
            Assert.Equal(messages.Select(Function(m) m.DBID).ToArray, fx.Drain(sched).OfType(Of Notifications.tTextMessage).Select(Function(n) n.TextMessage.DBID).ToArray)

            drill.Title = "textmessage-drill today"
            ' The edit is matched by DBID, so the renamed title is read back through that ID.
            srv.EditTextMessage(sched, drill)
            Assert.Equal(drill.Title, srv.TextMessages(sched).Cast(Of Server.TextMessage).Single(Function(m) m.DBID = drill.DBID).Title)

            Dim arrived As New Date(2030, 5, 4, 13, 30, 5)
            ' The assignment refers to the message by its database ID and to the player by name.
            srv.AddTextMessageAssignment(sched, New Server.TextMessageAssignment With {.TextMessageID = drill.DBID, .Player = "textmessage-player", .Arrived = arrived})
            Dim ta As Server.TextMessageAssignment = srv.TextMessageAssignments(sched).Cast(Of Server.TextMessageAssignment).Single(Function(a) a.TextMessageID = drill.DBID)
            Assert.Equal({"textmessage-player", CStr(arrived)}, {ta.Player, CStr(ta.Arrived)})
            Assert.Equal(ta.DBID, fx.Drain(sched).OfType(Of Notifications.tTextMessageAssignment).Single.TextMessageAssignment.DBID)
            ta.Displayed = arrived.AddSeconds(1)
            srv.EditTextMessageAssignment(sched, ta)
            ' The edit is matched by the assignment's DBID, and the Displayed time must read back
            ' unchanged.
            Assert.Equal(ta.Displayed, srv.TextMessageAssignments(sched).Cast(Of Server.TextMessageAssignment).Single(Function(a) a.DBID = ta.DBID).Displayed)

            srv.DeleteTextMessageAssignment(sched, ta)
            Assert.DoesNotContain(srv.TextMessageAssignments(sched).Cast(Of Server.TextMessageAssignment), Function(a) a.DBID = ta.DBID)
            For Each m As Server.TextMessage In messages
                srv.DeleteTextMessage(sched, m)
            Next
            Assert.DoesNotContain(srv.TextMessages(sched).Cast(Of Server.TextMessage), Function(m) m.Title.StartsWith("textmessage-"))
        Finally
            ' Runs even when an assertion fails, so the player never stays in the shared database.
            srv.DeletePlayer(sched, srv.Players(sched).Cast(Of Server.Player).Single(Function(p) p.Name = "textmessage-player"))
            srv.Disconnect(sched)
        End Try
    End Sub
End Class
