''' <summary>
''' Fans server-side changes and log entries out to the connected scheduler and player clients. Each
''' public broadcast method takes a snapshot of the shared registries
''' ModServer._schedulerapplications and ModServer._playerapplications. It then builds one message
''' object per Server.ConnectionInfo. For an active connection it starts a new thread that calls the
''' object's Send; otherwise it appends the object, under a lock, to that connection's Notifications
''' list so it can be sent later. Each message object holds everything Send needs, so Send behaves
''' the same whether it runs at once or from the queue. EventAction picks the added, changed or
''' deleted callback.
''' </summary>
Public Class Notifications


    ''' <summary>
    ''' Log entry for scheduler and player applications. Send swallows every exception, because an
    ''' unhandled exception on a worker thread would end the whole server process.
    ''' </summary>
    <System.SerializableAttribute()> _
   Public Class tLogServerMessage
        Public Parent As Server
        ''' <summary>
        ''' Receives both the event type and the text. It stays Nothing in objects built for player
        ''' connections, because LogServerMessage fills only one of the two targets per object.
        ''' </summary>
        Public SchedulerApp As IPoint.ISchedulerApplication
        ''' <summary>
        ''' Receives only the message text, because the player interface call takes no event type.
        ''' It stays Nothing in objects built for scheduler connections.
        ''' </summary>
        Public PlayerApp As IPoint.IPlayerApplication
        Public EventType As System.Diagnostics.EventLogEntryType
        Public Message As String

        ''' <summary>
        ''' Runs either on its own thread or later from a connection's queue. With neither
        ''' SchedulerApp nor PlayerApp it is a no-op.
        ''' </summary>
        Public Sub Send()
            ' Both calls share one Try. If the scheduler call throws, the player call in the same
            ' object is skipped. LogServerMessage never sets both targets on one object, so the
            ' two calls do not meet in practice.
            Try
                If Not SchedulerApp Is Nothing Then
                    SchedulerApp.LogServerMessage(EventType, Message)
                End If
                If Not PlayerApp Is Nothing Then
                    PlayerApp.LogServerMessage(Message)
                End If
            Catch ex As Exception
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Carries a log entry tied to a named player to one scheduler client. It has no
    ''' player-interface target, so only scheduler connections ever receive it.
    ''' </summary>
    <System.SerializableAttribute()> _
   Public Class tLogPlayerMessage
        Public SchedulerApp As IPoint.ISchedulerApplication
        Public EventType As System.Diagnostics.EventLogEntryType
        ''' <summary>
        ''' Passed straight to the scheduler with the message. It is not checked or matched against
        ''' any connection name here.
        ''' </summary>
        Public Player As String
        Public Message As String

        ''' <summary>
        ''' Does nothing when SchedulerApp is Nothing. A failing remote call is dropped without any
        ''' log, so that client simply never sees the entry.
        ''' </summary>
        Public Sub Send()
            Try
                If Not SchedulerApp Is Nothing Then
                    SchedulerApp.LogPlayerMessage(EventType, Player, Message)
                End If
            Catch ex As Exception
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Sends one log entry to every registered scheduler connection, then to every registered
    ''' player connection. Each connection gets its own tLogServerMessage: two schedulers and three
    ''' players give five objects, and each is either started on a thread or queued. An exception
    ''' anywhere in the loops is swallowed, and connections not yet reached are skipped for this
    ''' entry.
    ''' </summary>
    Public Sub LogServerMessage(ByVal srv As Server, ByVal EventType As System.Diagnostics.EventLogEntryType, ByVal s As String)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim SchedulerApp As IPoint.ISchedulerApplication
            Dim tmp As tLogServerMessage
            Dim t As System.Threading.Thread

            ' Clone gives a shallow snapshot of the shared Hashtable. Other threads can then add
            ' or remove connections during the loop without invalidating this enumerator, while
            ' the ConnectionInfo objects themselves are still the shared instances.
            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ' Every value must be a Server.ConnectionInfo. Anything else throws
                ' InvalidCastException, and the outer Catch silently ends the broadcast.
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                ' The interface reference is captured into the message now. Send uses this
                ' captured reference rather than looking it up on the connection again.
                SchedulerApp = ci.SchedulerApplication
                tmp = New tLogServerMessage
                tmp.SchedulerApp = SchedulerApp
                tmp.EventType = EventType
                tmp.Message = s

                ' An active connection gets a new thread per message, so a slow or blocked client
                ' holds up neither the caller nor the other connections. The threads are never
                ' joined, so delivery order across connections, or between messages to one
                ' connection, is not fixed.
                If ci.ActiveConnection = True Then
                    t = New System.Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    ' For an inactive connection the message waits in its Notifications list.
                    ' Locking on that list object keeps this Add apart from other threads adding
                    ' to or draining the same list, and the code that drains it must lock the same
                    ' object.
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock
                End If
            End While

            Dim playerApp As IPoint.IPlayerApplication
            Dim tmp2 As tLogServerMessage

            ' The player pass begins only after every scheduler connection has been dispatched.
            ' Scheduler threads started above may still be running.
            enumerator = CType(ModServer._playerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                ' Player clients get the text only. EventType is stored in tmp2, but the player
                ' interface call does not take it.
                playerApp = ci.PlayerApplication
                tmp2 = New tLogServerMessage
                ' Parent is filled only on the player-side copies.
                tmp2.Parent = srv
                tmp2.PlayerApp = playerApp
                tmp2.EventType = EventType
                tmp2.Message = s

                If ci.ActiveConnection = True Then
                    t = New System.Threading.Thread(AddressOf tmp2.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp2)
                    End SyncLock
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sends a player-attributed log entry to scheduler connections only; player connections are
    ''' not notified. The name is forwarded exactly as given. The method uses the same
    ''' snapshot-then-dispatch pattern as LogServerMessage, without the second pass.
    ''' </summary>
    Public Sub LogPlayerMessage(ByVal EventType As System.Diagnostics.EventLogEntryType, ByVal name As String, ByVal s As String)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim SchedulerApp As IPoint.ISchedulerApplication
            Dim tmp As tLogPlayerMessage
            Dim t As System.Threading.Thread

            ' The snapshot means a scheduler registering during this call either appears in the
            ' copy or misses this entry entirely. It is never seen half-registered by the
            ' enumerator.
            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                SchedulerApp = ci.SchedulerApplication
                tmp = New tLogPlayerMessage
                tmp.SchedulerApp = SchedulerApp
                tmp.EventType = EventType
                tmp.Player = name
                tmp.Message = s
                ' Active versus queued is decided per connection at broadcast time. A connection
                ' that becomes active a moment later still receives this entry only through its
                ' queue.
                If ci.ActiveConnection = True Then

                    t = New System.Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

#Region "ServerSetting"
    ''' <summary>
    ''' Carries one setting name and value to a single connection. Unlike the log messages, it keeps
    ''' the whole ConnectionInfo and reads the client interfaces inside Send. A queued setting
    ''' therefore goes to whatever interfaces the connection holds when the queue is finally
    ''' drained.
    ''' </summary>
    <System.SerializableAttribute()> _
    Public Class tServerSettingEvent
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public Name As String
        ''' <summary>
        ''' Typed Object, so any value is forwarded without conversion. Both client interfaces of
        ''' the connection receive the same Value.
        ''' </summary>
        Public Value As Object

        ''' <summary>
        ''' Two independent Try blocks. A scheduler failure is dropped silently and does not stop
        ''' the player call. A player failure is logged and reported through Parent.
        ''' </summary>
        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    conninfo.SchedulerApplication.ServerSetting(Name, Value)
                End If
            Catch ex As Exception
            End Try

            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    conninfo.PlayerApplication.ServerSetting(Name, Value)
                End If
            Catch ex As Exception
                ' With no Parent, a player-side failure is swallowed with neither a log entry nor
                ' an error report.
                If Not Parent Is Nothing Then
                    ' Logged as FailureAudit with the exception text and the connection name. For
                    ' example: "Error <exception message> at tServerSettingEvent Player1".
                    LogEvent("Error " + ex.Message + " at tServerSettingEvent " + conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    ' After logging, the failing connection's name is passed to the owning Server,
                    ' so the server side learns which player rejected the call.
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Broadcasts a setting change to every scheduler connection, then every player connection. One
    ''' message type serves both passes because Send checks both interfaces on the connection. A
    ''' connection listed in both registries gets two objects, one from each pass.
    ''' </summary>
    Public Sub ServerSettingEvent(ByVal srv As Server, ByVal name As String, ByVal value As Object)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim tmp As tServerSettingEvent
            Dim t As Threading.Thread

            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp = New tServerSettingEvent
                ' srv becomes Parent. Send needs it to log and report player-side failures;
                ' without it those failures vanish silently.
                tmp.Parent = srv
                tmp.conninfo = ci
                tmp.Name = name
                tmp.Value = value

                ' Threads are started before the loop moves on, so early connections may already
                ' be receiving the setting while later ones are still being enqueued.
                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock
                End If
            End While


            ' The player pass starts only after the scheduler loop has finished dispatching. The
            ' scheduler threads may still be in flight.
            Dim tmp2 As tServerSettingEvent
            enumerator = CType(ModServer._playerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp2 = New tServerSettingEvent
                tmp2.Parent = srv
                tmp2.conninfo = ci
                tmp2.Name = name
                tmp2.Value = value

                ' An active player connection gets the setting on its own thread. A failure there
                ' is logged and reported through Parent, not swallowed.
                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp2.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp2)
                    End SyncLock
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "PlayerIsAlive"
    ''' <summary>
    ''' Tells one scheduler client that the player with this ID is alive. It targets schedulers
    ''' only, and any failure is dropped without a trace.
    ''' </summary>
    <System.SerializableAttribute()> _
       Public Class tIsAlive
        Public SchedulerApp As IPoint.ISchedulerApplication
        ''' <summary>
        ''' IDs are Double throughout this file and are passed to the client unchanged.
        ''' </summary>
        Public ID As Double

        Public Sub Send()
            Try
                If Not SchedulerApp Is Nothing Then
                    SchedulerApp.PlayerIsAlive(ID)
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Alive signals go to scheduler connections only. For id 42 with three scheduler connections,
    ''' two active and one not, two threads each call PlayerIsAlive(42) and one tIsAlive waits in
    ''' the third connection's Notifications list.
    ''' </summary>
    Public Sub IsAlive(ByVal id As Double)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim schedulerApp As ISchedulerApplication
            Dim tmp As tIsAlive
            Dim t As Threading.Thread

            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                ' Read from the connection at broadcast time. A connection whose
                ' SchedulerApplication is Nothing still gets a message, which then does nothing
                ' when sent.
                schedulerApp = ci.SchedulerApplication
                tmp = New tIsAlive
                tmp.SchedulerApp = schedulerApp
                tmp.ID = id

                ' A queued alive signal reaches the scheduler only when the list is drained, so it
                ' may arrive well after the player reported in.
                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock

                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "PlayerConnected"

    ''' <summary>
    ''' Tells one scheduler client that the player with this ID has connected. Failures are
    ''' swallowed, so a client that misses it is not retried from here.
    ''' </summary>
    <System.SerializableAttribute()> _
   Public Class tPlayerConnected
        Public SchedulerApp As IPoint.ISchedulerApplication
        Public ID As Double

        ''' <summary>
        ''' Does nothing when SchedulerApp is Nothing. The remote call is attempted once only.
        ''' </summary>
        Public Sub Send()
            Try
                If Not SchedulerApp Is Nothing Then
                    SchedulerApp.PlayerConnected(ID)
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Notifies every scheduler connection that a player connected; player connections are not
    ''' told. If PlayerConnected and PlayerDisonnected are raised for the same id in quick
    ''' succession, each runs on separate threads, so a scheduler may receive them in either order.
    ''' </summary>
    Public Sub PlayerConnected(ByVal id As Double)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim schedulerApp As ISchedulerApplication
            Dim tmp As tPlayerConnected
            Dim t As Threading.Thread

            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                schedulerApp = ci.SchedulerApplication
                tmp = New tPlayerConnected
                tmp.SchedulerApp = schedulerApp
                tmp.ID = id

                ' Each active scheduler gets its own thread, even when several connections share
                ' the same client.
                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "PlayerDisconnected"

    ''' <summary>
    ''' Tells one scheduler client that the player with this ID has disconnected. Like the other
    ''' scheduler-only messages, a failing call leaves no log entry.
    ''' </summary>
    <System.SerializableAttribute()> _
  Public Class tPlayerDisconnected
        Public SchedulerApp As IPoint.ISchedulerApplication
        Public ID As Double

        Public Sub Send()
            Try
                If Not SchedulerApp Is Nothing Then
                    SchedulerApp.PlayerDisconnected(ID)
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Notifies every scheduler connection that a player disconnected. It mirrors PlayerConnected
    ''' step for step, so the same rule holds: between the two, delivery order to a scheduler is not
    ''' guaranteed.
    ''' </summary>
    Public Sub PlayerDisonnected(ByVal id As Double)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim schedulerApp As ISchedulerApplication
            Dim tmp As tPlayerDisconnected
            Dim t As Threading.Thread

            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                schedulerApp = ci.SchedulerApplication
                tmp = New tPlayerDisconnected
                tmp.SchedulerApp = schedulerApp
                tmp.ID = id

                ' An inactive scheduler keeps the disconnect in its queue. If a connect for the
                ' same id is queued on that connection too, the drain order decides what the
                ' scheduler sees last.
                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Player"

    ''' <summary>
    ''' Carries an added, changed or deleted player record to one connection. It calls the matching
    ''' callback on whichever client interfaces that connection holds at send time.
    ''' </summary>
    <System.SerializableAttribute()> _
  Public Class tPlayer
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public Player As Server.Player
        ''' <summary>
        ''' Only Added, Changed and Deleted match a case. Any other numeric value makes Send call
        ''' nothing on either interface.
        ''' </summary>
        Public Action As Notifications.EventAction

        ''' <summary>
        ''' Scheduler callbacks are tried first. A failure there is dropped silently, and the player
        ''' callback below is still attempted.
        ''' </summary>
        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.PlayerAdded(Player)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.PlayerChanged(Player)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.PlayerDeleted(Player)
                    End Select
                End If
            Catch ex As Exception
            End Try

            ' This is the only block whose failures are logged and reported. An error in the
            ' scheduler block above leaves no trace.
            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.PlayerAdded(Player)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.PlayerChanged(Player)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.PlayerDeleted(Player)
                    End Select
                End If
            Catch ex As Exception
                ' Reporting needs Parent. Both broadcasts in this file set it from srv, so it is
                ' Nothing only if srv was passed as Nothing.
                If Not Parent Is Nothing Then
                    LogEvent("Error " + ex.Message + " at tPlayer " + conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Broadcasts a player record change to all scheduler connections, then to all player
    ''' connections. For action Deleted with one active scheduler and one inactive player
    ''' connection, the scheduler thread calls PlayerDeleted at once. The player's tPlayer waits in
    ''' its Notifications list until drained.
    ''' </summary>
    Public Sub PlayerEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.Player)
        Try

            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim tmp As tPlayer
            Dim t As Threading.Thread

            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp = New tPlayer
                tmp.Parent = srv
                tmp.conninfo = ci
                ' Every message in both passes holds the same value passed in by the caller.
                tmp.Player = value
                tmp.Action = action

                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock
                End If
            End While


            ' Same record and action, now for the player registry. A failure on any player
            ' connection is logged by that connection's own Send without affecting the others.
            Dim tmp2 As tPlayer
            enumerator = CType(ModServer._playerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp2 = New tPlayer
                tmp2.Parent = srv
                tmp2.conninfo = ci
                tmp2.Player = value
                tmp2.Action = action

                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp2.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp2)
                    End SyncLock

                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Group"

    ''' <summary>
    ''' Carries an added, changed or deleted group to one connection. Scheduler failures are silent,
    ''' while player failures are logged and reported via Parent.
    ''' </summary>
    <System.SerializableAttribute()> _
Public Class tGroup
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public Group As Server.Group
        Public Action As Notifications.EventAction

        ''' <summary>
        ''' The two Try blocks keep the targets separate, so a broken scheduler interface on the
        ''' connection never stops the player callback.
        ''' </summary>
        Public Sub Send()

            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.GroupAdded(Group)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.GroupChanged(Group)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.GroupDeleted(Group)
                    End Select
                End If
            Catch ex As Exception
            End Try

            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.GroupAdded(Group)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.GroupChanged(Group)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.GroupDeleted(Group)
                    End Select
                End If
            Catch ex As Exception
                ' Skipped when Parent is Nothing, which leaves the player-side exception
                ' unrecorded.
                If Not Parent Is Nothing Then
                    LogEvent("Error " + ex.Message + " at tGroup " + conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Broadcasts a group change to every scheduler connection, then every player connection. Each
    ''' connection gets its own tGroup, so one failing or slow client affects only its own thread or
    ''' queue entry.
    ''' </summary>
    Public Sub GroupEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.Group)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim tmp As tGroup
            Dim t As Threading.Thread

            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp = New tGroup
                tmp.Parent = srv
                tmp.conninfo = ci
                tmp.Group = value
                tmp.Action = action

                ' The active flag is read once per connection. A connection that goes inactive
                ' after this check still gets a thread that tries the remote call directly.
                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock
                End If
            End While


            ' The player registry is snapshotted separately and later than the scheduler one, so
            ' the two passes may see registries from slightly different moments.
            Dim tmp2 As tGroup
            enumerator = CType(ModServer._playerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp2 = New tGroup
                tmp2.Parent = srv
                tmp2.conninfo = ci
                tmp2.Group = value
                tmp2.Action = action

                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp2.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp2)
                    End SyncLock
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "GroupPlayer"

    ''' <summary>
    ''' Carries a group-membership addition or removal to one connection. There is no Changed
    ''' callback for memberships.
    ''' </summary>
    <System.SerializableAttribute()> _
Public Class tGroupPlayer
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public GroupPlayer As Server.GroupPlayer
        Public Action As Notifications.EventAction

        ''' <summary>
        ''' An EventAction.Changed object reaches this Send but matches no case, so neither
        ''' interface is called and nothing is logged.
        ''' </summary>
        Public Sub Send()

            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.GroupPlayerAdded(GroupPlayer)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.GroupPlayerDeleted(GroupPlayer)
                    End Select
                End If
            Catch ex As Exception
            End Try

            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.GroupPlayerAdded(GroupPlayer)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.GroupPlayerDeleted(GroupPlayer)
                    End Select
                End If
            Catch ex As Exception
                ' Logs and reports only failures of the player callbacks; scheduler callback
                ' errors are dropped in the block above.
                If Not Parent Is Nothing Then
                    LogEvent("Error " + ex.Message + " at tGroupPlayer " + conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' Broadcasts a membership change to all scheduler connections, then all player connections.
    ''' Passing EventAction.Changed still builds, starts or queues one object per connection, but
    ''' each Send then does nothing.
    ''' </summary>
    Public Sub GroupPlayerEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.GroupPlayer)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim tmp As tGroupPlayer
            Dim t As Threading.Thread

            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp = New tGroupPlayer
                tmp.Parent = srv
                tmp.conninfo = ci
                tmp.GroupPlayer = value
                tmp.Action = action

                ' Active connections get a thread each; the rest are queued under the list lock.
                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock
                End If
            End While


            Dim tmp2 As tGroupPlayer
            enumerator = CType(ModServer._playerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp2 = New tGroupPlayer
                tmp2.Parent = srv
                tmp2.conninfo = ci
                tmp2.GroupPlayer = value
                tmp2.Action = action

                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp2.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp2)
                    End SyncLock
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Playlist"

    ''' <summary>
    ''' Carries an added, changed or deleted playlist to one connection. Its Send has the usual
    ''' two-block shape, with silent scheduler errors and logged player errors.
    ''' </summary>
    <System.SerializableAttribute()> _
 Public Class tPlaylist
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public Playlist As Server.Playlist
        Public Action As Notifications.EventAction

        ''' <summary>
        ''' The interfaces are read from conninfo when Send runs, not when the message is built. A
        ''' queued playlist change therefore follows the connection's current clients.
        ''' </summary>
        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.PlaylistAdded(Playlist)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.PlaylistChanged(Playlist)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.PlaylistDeleted(Playlist)
                    End Select
                End If
            Catch ex As Exception
            End Try

            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.PlaylistAdded(Playlist)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.PlaylistChanged(Playlist)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.PlaylistDeleted(Playlist)
                    End Select
                End If
            Catch ex As Exception
                ' Player failures are written with the connection name so the log shows which
                ' client rejected the playlist.
                If Not Parent Is Nothing Then
                    LogEvent("Error " + ex.Message + " at tPlaylist " + conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' Broadcasts a playlist change to every scheduler connection, then every player connection.
    ''' Each connection gets its own tPlaylist holding the same playlist value and action.
    ''' </summary>
    Public Sub PlaylistEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.Playlist)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim tmp As tPlaylist
            Dim t As Threading.Thread

            ' The snapshot is kept in a local before enumerating; the effect is the same as the
            ' inline Clone used by the other broadcasts.
            Dim ht As Hashtable = CType(ModServer._schedulerapplications.Clone, Hashtable)

            enumerator = ht.GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp = New tPlaylist
                tmp.Parent = srv
                tmp.conninfo = ci
                tmp.Playlist = value
                tmp.Action = action

                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock
                End If
            End While


            Dim tmp2 As tPlaylist
            ' ht is reassigned to a new snapshot of the player registry, taken only after the
            ' scheduler pass has finished dispatching.
            ht = CType(ModServer._playerapplications.Clone, Hashtable)
            enumerator = ht.GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp2 = New tPlaylist
                tmp2.Parent = srv
                tmp2.conninfo = ci
                tmp2.Playlist = value
                tmp2.Action = action

                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp2.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp2)
                    End SyncLock
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "PlaylistItem"
    ''' <summary>
    ''' Carries an added, changed or deleted playlist entry to one connection. It calls the matching
    ''' item callback on each interface the connection holds.
    ''' </summary>
    <System.SerializableAttribute()> _
Public Class tPlaylistItem
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public PlaylistItem As Server.PlaylistItem
        Public Action As Notifications.EventAction

        ''' <summary>
        ''' The scheduler is tried first, then the player. Only the player block logs and reports
        ''' failures.
        ''' </summary>
        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.PlaylistItemAdded(PlaylistItem)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.PlaylistItemChanged(PlaylistItem)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.PlaylistItemDeleted(PlaylistItem)
                    End Select
                End If
            Catch ex As Exception
            End Try

            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.PlaylistItemAdded(PlaylistItem)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.PlaylistItemChanged(PlaylistItem)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.PlaylistItemDeleted(PlaylistItem)
                    End Select
                End If
            Catch ex As Exception
                ' Without Parent the player failure is swallowed; with it, the failure is logged
                ' as FailureAudit and the connection name goes to SendErrorOnPlayer.
                If Not Parent Is Nothing Then
                    LogEvent("Error " + ex.Message + " at tPlaylistItem " + conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' Broadcasts a playlist entry change to all scheduler connections, then all player
    ''' connections. An exception from the registry loops ends the broadcast, and the connections
    ''' after it are skipped.
    ''' </summary>
    Public Sub PlaylistItemEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.PlaylistItem)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim tmp As tPlaylistItem
            Dim t As Threading.Thread

            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp = New tPlaylistItem
                tmp.Parent = srv
                tmp.conninfo = ci
                tmp.PlaylistItem = value
                tmp.Action = action

                ' Per-connection threads let a slow player take its time without delaying the item
                ' update for the others.
                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock
                End If
            End While


            Dim tmp2 As tPlaylistItem
            enumerator = CType(ModServer._playerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp2 = New tPlaylistItem
                tmp2.Parent = srv
                tmp2.conninfo = ci
                tmp2.PlaylistItem = value
                tmp2.Action = action

                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp2.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp2)
                    End SyncLock
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "PlayerPlaylistInfo"

    ''' <summary>
    ''' Reports to one scheduler client what a player is showing now and what it shows next. Only
    ''' the scheduler interface is called.
    ''' </summary>
    <System.SerializableAttribute()> _
 Public Class tPlayerPlaylistInfo
        Public SchedulerApp As IPoint.ISchedulerApplication
        Public PlayerApp As IPoint.IPlayerApplication
        Public Player As Server.Player
        Public CurrentPlaylistName As String
        Public CurrentPlaylistFilename As String
        Public CurrentPlaylistSequence As String
        Public NextPlaylistName As String
        ''' <summary>
        ''' Date is a value type, so this field always holds a date; it is filled from the broadcast
        ''' argument for every message.
        ''' </summary>
        Public NextPlaylistAt As Date

        ''' <summary>
        ''' All six values go to the scheduler in one call. If that call fails, the whole report is
        ''' dropped for that client.
        ''' </summary>
        Public Sub Send()
            Try
                If Not SchedulerApp Is Nothing Then
                    SchedulerApp.PlayerPlaylistInfo(Player, _
                    CurrentPlaylistName, CurrentPlaylistFilename, _
                    CurrentPlaylistSequence, NextPlaylistName, NextPlaylistAt)
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Sends playlist status for one player to every scheduler connection; player connections are
    ''' not told. All five status values are copied into each message, so each scheduler receives
    ''' the same report.
    ''' </summary>
    Public Sub PlayerPlaylistInfoEvent(ByVal value As Server.Player, ByVal CurrentPlaylistName As String, ByVal CurrentPlaylistFilename As String, ByVal CurrentPlaylistSequence As String, ByVal NextPlaylistName As String, ByVal NextPlaylistAt As Date)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim schedulerApp As ISchedulerApplication
            Dim tmp As tPlayerPlaylistInfo
            Dim t As Threading.Thread

            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                schedulerApp = ci.SchedulerApplication
                tmp = New tPlayerPlaylistInfo
                tmp.SchedulerApp = schedulerApp
                tmp.Player = value
                tmp.CurrentPlaylistName = CurrentPlaylistName
                tmp.CurrentPlaylistFilename = CurrentPlaylistFilename
                tmp.CurrentPlaylistSequence = CurrentPlaylistSequence
                tmp.NextPlaylistName = NextPlaylistName
                tmp.NextPlaylistAt = NextPlaylistAt

                ' An inactive scheduler keeps the report in its queue. It may arrive after a newer
                ' report sent directly to an active scheduler.
                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "Ticker"

    ''' <summary>
    ''' Carries an added, changed or deleted ticker to one connection, calling the matching ticker
    ''' callback on each interface the connection holds.
    ''' </summary>
    <System.SerializableAttribute()> _
Public Class tTicker
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public Ticker As Server.Ticker
        Public Action As Notifications.EventAction

        ''' <summary>
        ''' The usual two-block Send: scheduler errors are dropped, and player errors are logged
        ''' with the connection name and reported through Parent.
        ''' </summary>
        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.TickerAdded(Ticker)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.TickerChanged(Ticker)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.TickerDeleted(Ticker)
                    End Select
                End If
            Catch ex As Exception
            End Try

            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.TickerAdded(Ticker)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.TickerChanged(Ticker)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.TickerDeleted(Ticker)
                    End Select
                End If
            Catch ex As Exception
                ' Reporting is skipped entirely when Parent is Nothing.
                If Not Parent Is Nothing Then
                    LogEvent("Error " + ex.Message + " at tTicker " + conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' Broadcasts a ticker change to all scheduler connections, then all player connections. Each
    ''' connection gets its own tTicker, started at once or queued.
    ''' </summary>
    Public Sub TickerEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.Ticker)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim tmp As tTicker
            Dim t As Threading.Thread

            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp = New tTicker
                tmp.Parent = srv
                tmp.conninfo = ci
                tmp.Ticker = value
                tmp.Action = action
                ' The check uses the connection's flag at this moment; later changes to the flag
                ' do not move an already queued message.
                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock
                End If
            End While


            ' The player pass uses a fresh snapshot of the player registry, taken after the
            ' scheduler loop ends.
            Dim tmp2 As tTicker
            enumerator = CType(ModServer._playerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp2 = New tTicker
                tmp2.Parent = srv
                tmp2.conninfo = ci
                tmp2.Ticker = value
                tmp2.Action = action

                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp2.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp2)
                    End SyncLock
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "TickerTextChanged"

    ''' <summary>
    ''' Carries a ticker ID and its new text to one player client. No scheduler callback exists, so
    ''' a connection without a player interface receives nothing.
    ''' </summary>
    <System.SerializableAttribute()> _
Public Class tTickerTextChanged
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public ID As Double
        Public text As String


        ''' <summary>
        ''' Does nothing when conninfo.PlayerApplication is Nothing. Otherwise it logs the attempt
        ''' and makes the remote call.
        ''' </summary>
        Public Sub Send()
            Try
                If Not conninfo.PlayerApplication Is Nothing Then

                    ' Written before the remote call, so the debug log shows each attempt, e.g.
                    ' "TickerTextChangedEvent send 7 Hello", even when the call then fails.
                    LogDebug("TickerTextChangedEvent send " + ID.ToString + " " + text)

                    conninfo.PlayerApplication.TickerTextChanged(ID, text)
                End If
            Catch ex As Exception
                ' A failed text update is logged and reported only when Parent is set. The
                ' broadcast always sets it from srv.
                If Not Parent Is Nothing Then
                    LogEvent("Error " + ex.Message + " at tTickerTextChanged " + conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class


    'Send a Text change to the player
    Public Sub TickerTextChangedEvent(ByVal srv As Server, ByVal id As Double, ByVal text As String)
        ' Only player connections are notified of ticker text; the scheduler registry is not read.
        ' Unlike the other broadcasts, a failure is logged rather than swallowed.
        Try
            Dim ht As Hashtable
            Dim enumerator As IDictionaryEnumerator

            ' The numbered LogDebug checkpoints, 1 to 4, show in the debug log how far each call
            ' got.
            LogDebug("TickerTextChangedEvent 1")

            ' Cloning has its own guard. If it throws, the shared player registry is replaced by a
            ' new empty Hashtable. This call then notifies nobody, and connections registered
            ' earlier are no longer in the registry.
            Try
                ht = CType(ModServer._playerapplications.Clone, Hashtable)
            Catch ex As Exception
                LogDebug("TickerTextChangedEvent clone error. Rebuilding required. ")

                ModServer._playerapplications = New Hashtable
                ' Cloning the new empty table yields an empty snapshot, so the loop below runs
                ' zero times.
                ht = CType(ModServer._playerapplications.Clone, Hashtable)
            End Try
            enumerator = ht.GetEnumerator

            LogDebug("TickerTextChangedEvent 2")

            Dim ci As Server.ConnectionInfo
            Dim tmp2 As tTickerTextChanged
            Dim t As Threading.Thread
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp2 = New tTickerTextChanged
                tmp2.Parent = srv
                tmp2.conninfo = ci
                tmp2.ID = id
                tmp2.text = text

                ' Checkpoint 3 marks a direct send on a new thread; checkpoint 4 below marks a
                ' queued one.
                If ci.ActiveConnection = True Then
                    LogDebug("TickerTextChangedEvent 3")

                    t = New Threading.Thread(AddressOf tmp2.Send)
                    t.Start()
                Else
                    ' The debug line is written inside the lock, so its position in the log
                    ' matches the moment the message joins the queue.
                    SyncLock ci.Notifications
                        LogDebug("TickerTextChangedEvent 4")

                        ci.Notifications.Add(tmp2)
                    End SyncLock
                End If
            End While

        Catch ex As Exception
            ' Any other failure in the broadcast is written as Error with the exception text, and
            ' the connections not yet reached are skipped.
            LogEvent("TickerTextChangedEvent Error: " + ex.Message, EventLogEntryType.Error, False)
        End Try
    End Sub

#End Region

#Region "TextMessage"

    ''' <summary>
    ''' Carries an added, changed or deleted text message to one connection, calling the matching
    ''' callback on each interface the connection holds.
    ''' </summary>
    <System.SerializableAttribute()> _
Public Class tTextMessage
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public TextMessage As Server.TextMessage
        Public Action As Notifications.EventAction

        ''' <summary>
        ''' A scheduler error is dropped and does not block the player callback. A player error is
        ''' logged and reported.
        ''' </summary>
        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.TextMessageAdded(TextMessage)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.TextMessageChanged(TextMessage)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.TextMessageDeleted(TextMessage)
                    End Select
                End If
            Catch ex As Exception
            End Try

            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.TextMessageAdded(TextMessage)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.TextMessageChanged(TextMessage)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.TextMessageDeleted(TextMessage)
                    End Select
                End If
            Catch ex As Exception
                ' The log line names this type and the connection, for example "Error <exception
                ' message> at tTextMessage Player1".
                If Not Parent Is Nothing Then
                    LogEvent("Error " + ex.Message + " at tTextMessage " + conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' Broadcasts a text message change to all scheduler connections, then all player connections.
    ''' Every connection gets its own tTextMessage with the same value and action.
    ''' </summary>
    Public Sub TextMessageEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.TextMessage)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim tmp As tTextMessage
            Dim t As Threading.Thread

            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp = New tTextMessage
                tmp.Parent = srv
                tmp.conninfo = ci
                tmp.TextMessage = value
                tmp.Action = action
                ' Active connections receive the change on a new thread right away; inactive ones
                ' hold it in their Notifications list.
                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock
                End If
            End While


            ' The player pass starts once every scheduler connection has a thread or a queued
            ' message.
            Dim tmp2 As tTextMessage
            enumerator = CType(ModServer._playerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp2 = New tTextMessage
                tmp2.Parent = srv
                tmp2.conninfo = ci
                tmp2.TextMessage = value
                tmp2.Action = action

                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp2.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp2)
                    End SyncLock
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "TextMessageAssignment"

    ''' <summary>
    ''' Carries an added, changed or deleted text message assignment to one connection. It has the
    ''' same two-block Send as the other entity messages.
    ''' </summary>
    <System.SerializableAttribute()> _
Public Class tTextMessageAssignment
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public TextMessageAssignment As Server.TextMessageAssignment
        Public Action As Notifications.EventAction

        ''' <summary>
        ''' Only the three EventAction names are handled. Any other value reaches both Select Case
        ''' blocks and calls nothing.
        ''' </summary>
        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.TextMessageAssignmentAdded(TextMessageAssignment)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.TextMessageAssignmentChanged(TextMessageAssignment)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.TextMessageAssignmentDeleted(TextMessageAssignment)
                    End Select
                End If
            Catch ex As Exception
            End Try

            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.TextMessageAssignmentAdded(TextMessageAssignment)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.TextMessageAssignmentChanged(TextMessageAssignment)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.TextMessageAssignmentDeleted(TextMessageAssignment)
                    End Select
                End If
            Catch ex As Exception
                ' Player-side failures are the only ones recorded; the connection name identifies
                ' which client failed.
                If Not Parent Is Nothing Then
                    LogEvent("Error " + ex.Message + " at tTextMessageAssignment " + conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Broadcasts an assignment of a text message to all scheduler connections, then all player
    ''' connections. An exception while walking either registry ends the broadcast silently for the
    ''' rest.
    ''' </summary>
    Public Sub TextMessageAssignmentEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.TextMessageAssignment)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim tmp As tTextMessageAssignment
            Dim t As Threading.Thread

            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp = New tTextMessageAssignment
                tmp.Parent = srv
                tmp.conninfo = ci
                tmp.TextMessageAssignment = value
                tmp.Action = action

                ' Each active connection gets a dedicated thread, so the loop returns without
                ' waiting for any client.
                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock

                End If
            End While


            Dim tmp2 As tTextMessageAssignment
            enumerator = CType(ModServer._playerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp2 = New tTextMessageAssignment
                tmp2.Parent = srv
                tmp2.conninfo = ci
                tmp2.TextMessageAssignment = value
                tmp2.Action = action

                ' Inactive player connections queue the assignment under the list lock for later
                ' delivery.
                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp2.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp2)
                    End SyncLock

                End If
            End While
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "PlayerTumbnail"
    ''' <summary>
    ''' Sends a player's thumbnail image bytes to one scheduler client. Failures are dropped without
    ''' logging.
    ''' </summary>
    <System.SerializableAttribute()> _
   Public Class tPlayerThumbnail
        Public SchedulerApp As IPoint.ISchedulerApplication
        Public PlayerApp As IPoint.IPlayerApplication
        Public Player As Server.Player
        ''' <summary>
        ''' Passed to the client as is; this code checks neither its size nor its format.
        ''' </summary>
        Public Thumbnail() As Byte


        ''' <summary>
        ''' Does nothing when SchedulerApp is Nothing. Otherwise it makes one attempt per message.
        ''' </summary>
        Public Sub Send()
            Try
                If Not SchedulerApp Is Nothing Then
                    SchedulerApp.PlayerThumbnail(Player, Thumbnail)
                End If
            Catch ex As Exception
            End Try
        End Sub

    End Class


    ''' <summary>
    ''' Sends a thumbnail to every scheduler connection; player connections are not told. Arrays are
    ''' reference types, so every message refers to the same Thumbnail array. Changing the array
    ''' after this call changes what queued messages later send.
    ''' </summary>
    Public Sub PlayerThumbnailEvent(ByVal value As Server.Player, ByVal Thumbnail() As Byte)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim tmp As tPlayerThumbnail
            Dim t As Threading.Thread

            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp = New tPlayerThumbnail
                ' The scheduler interface is captured straight from the connection into the
                ' message.
                tmp.SchedulerApp = ci.SchedulerApplication
                tmp.Player = value
                tmp.Thumbnail = Thumbnail

                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock

                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Assignment"

    ''' <summary>
    ''' Carries an added, changed or deleted assignment to one connection. It calls the matching
    ''' assignment callback on each interface the connection holds at send time.
    ''' </summary>
    <System.SerializableAttribute()> _
Public Class tAssignment
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public Assignment As Server.Assignment
        Public Action As Notifications.EventAction


        ''' <summary>
        ''' Scheduler errors are swallowed in the first block. Player errors in the second block are
        ''' logged and reported through Parent.
        ''' </summary>
        Public Sub Send()
            Try
                If Not conninfo.SchedulerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.SchedulerApplication.AssignmentAdded(Assignment)
                        Case EventAction.Changed
                            conninfo.SchedulerApplication.AssignmentChanged(Assignment)
                        Case EventAction.Deleted
                            conninfo.SchedulerApplication.AssignmentDeleted(Assignment)
                    End Select
                End If
            Catch ex As Exception
            End Try

            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    Select Case Action
                        Case EventAction.Added
                            conninfo.PlayerApplication.AssignmentAdded(Assignment)
                        Case EventAction.Changed
                            conninfo.PlayerApplication.AssignmentChanged(Assignment)
                        Case EventAction.Deleted
                            conninfo.PlayerApplication.AssignmentDeleted(Assignment)
                    End Select
                End If
            Catch ex As Exception
                ' If Parent is Nothing the player-side exception is dropped and the server hears
                ' nothing of it.
                If Not Parent Is Nothing Then
                    LogEvent("Error " + ex.Message + " at tAssignment " + conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' Broadcasts an assignment change to all scheduler connections, then all player connections,
    ''' with one tAssignment per connection.
    ''' </summary>
    Public Sub AssignmentEvent(ByVal srv As Server, ByVal action As EventAction, ByVal value As Server.Assignment)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo
            Dim tmp As tAssignment
            Dim t As Threading.Thread

            enumerator = CType(ModServer._schedulerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp = New tAssignment
                tmp.Parent = srv
                tmp.conninfo = ci
                tmp.Assignment = value
                tmp.Action = action

                ' Started immediately for active connections; the thread reference in t is
                ' overwritten on the next pass and is never joined.
                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp)
                    End SyncLock
                End If
            End While


            Dim tmp2 As tAssignment
            ' The player registry is snapshotted after the scheduler loop, so a player registering
            ' in between still receives this change.
            enumerator = CType(ModServer._playerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                tmp2 = New tAssignment
                tmp2.Parent = srv
                tmp2.conninfo = ci
                tmp2.Assignment = value
                tmp2.Action = action

                If ci.ActiveConnection = True Then
                    t = New Threading.Thread(AddressOf tmp2.Send)
                    t.Start()
                Else
                    SyncLock ci.Notifications
                        ci.Notifications.Add(tmp2)
                    End SyncLock

                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "PlayerSystemTime"

    ''' <summary>
    ''' Asks one player client to set its system clock to Time. Only the player interface is called.
    ''' </summary>
    <System.SerializableAttribute()> _
Public Class tSetSystemTime
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        ''' <summary>
        ''' An absolute date and time rather than an offset; the client receives exactly this value.
        ''' </summary>
        Public Time As Date

        Public Sub Send()
            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    conninfo.PlayerApplication.SetSystemTime(Time)
                End If
            Catch ex As Exception
                If Not Parent Is Nothing Then
                    LogEvent("Error " + ex.Message + " at tSetSystemTime " + conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Targets only player connections whose Name matches name, compared via ToLower: "Lobby"
    ''' matches a connection named "LOBBY". Each match gets its own message, and with no match
    ''' nothing is sent or queued. A Nothing name, or a connection whose Name is Nothing, throws,
    ''' and the outer Catch ends the call silently.
    ''' </summary>
    Public Sub SetSystemTime(ByVal srv As Server, ByVal name As String, ByVal d As Date)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo

            Dim tmp2 As tSetSystemTime
            Dim t As Threading.Thread

            enumerator = CType(ModServer._playerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                ' The case-insensitive comparison lets callers pass the name in any casing.
                If ci.Name.ToLower = name.ToLower Then
                    tmp2 = New tSetSystemTime
                    tmp2.Parent = srv
                    tmp2.conninfo = ci
                    tmp2.Time = d

                    ' A queued time is applied only when the list is drained, so the clock may be
                    ' set to a moment already past by then.
                    If ci.ActiveConnection = True Then
                        t = New Threading.Thread(AddressOf tmp2.Send)
                        t.Start()
                    Else
                        SyncLock ci.Notifications
                            ci.Notifications.Add(tmp2)
                        End SyncLock
                    End If
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "PlayerPutfile"

    ''' <summary>
    ''' Sends one file's name and bytes to one player client; schedulers never receive files this
    ''' way.
    ''' </summary>
    <System.SerializableAttribute()> _
Public Class tPutFile
        Public Parent As Server
        Public conninfo As Server.ConnectionInfo
        Public FileName As String
        ''' <summary>
        ''' The whole file travels in one call. A client failure drops it, and the failure is logged
        ''' and reported through Parent.
        ''' </summary>
        Public File() As Byte

        ''' <summary>
        ''' Does nothing when the connection has no player interface, so a matched connection
        ''' without one receives no file.
        ''' </summary>
        Public Sub Send()
            Try
                If Not conninfo.PlayerApplication Is Nothing Then
                    conninfo.PlayerApplication.PutFile(FileName, File)
                End If
            Catch ex As Exception
                If Not Parent Is Nothing Then
                    LogEvent("Error " + ex.Message + " at tPutFile " + conninfo.Name, EventLogEntryType.FailureAudit, False, Parent)
                    Parent.SendErrorOnPlayer(conninfo.Name)
                End If
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' Delivers a file only to player connections whose Name equals name ignoring case. Every
    ''' matching connection gets its own tPutFile referring to the same file array. A failure while
    ''' walking the registry ends the call without any log.
    ''' </summary>
    Public Sub Putfile(ByVal srv As Server, ByVal name As String, ByVal filename As String, ByVal file() As Byte)
        Try
            Dim enumerator As IDictionaryEnumerator
            Dim ci As Server.ConnectionInfo

            Dim tmp2 As tPutFile
            Dim t As Threading.Thread

            enumerator = CType(ModServer._playerapplications.Clone, Hashtable).GetEnumerator
            While enumerator.MoveNext
                ci = CType(enumerator.Value, Server.ConnectionInfo)
                ' The same ToLower match as SetSystemTime, so both methods pick out the same
                ' connections for a given name.
                If ci.Name.ToLower = name.ToLower Then
                    tmp2 = New tPutFile
                    tmp2.Parent = srv
                    tmp2.conninfo = ci
                    tmp2.FileName = filename
                    tmp2.File = file

                    ' An active target starts receiving the file on its own thread, and the caller
                    ' returns at once.
                    If ci.ActiveConnection = True Then
                        t = New Threading.Thread(AddressOf tmp2.Send)
                        t.Start()
                    Else
                        SyncLock ci.Notifications
                            ci.Notifications.Add(tmp2)
                        End SyncLock
                    End If
                End If
            End While
        Catch ex As Exception
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Stored in each message's Action. Values 0, 1 and 2 are the only ones the Send methods
    ''' handle; any other value makes them call nothing.
    ''' </summary>
    Public Enum EventAction As Integer
        Added = 0
        Changed = 1
        Deleted = 2
    End Enum

End Class
