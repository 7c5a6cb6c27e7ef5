''' <summary>
''' The player's callback object as the server sees it (IPlayerApplication): on an active
''' connection the server calls it over remoting, hence MarshalByRefObject. Every member is
''' Overridable and does nothing here; Hoster overrides them and does the work.
''' </summary>
Public Class PlayerApplication
    Inherits MarshalByRefObject
    Implements IPlayerApplication

    ''' <summary>
    ''' The server keeps calling an active player's object however long it stays idle: its lease
    ''' never runs out.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Dim lease As System.Runtime.Remoting.Lifetime.ILease = CType(MyBase.InitializeLifetimeService(), System.Runtime.Remoting.Lifetime.ILease)
        ' The base call builds the lease from the process's default lifetime settings, and a
        ' MarshalByRefObject's lease can be cast to ILease.
        If lease.CurrentState = System.Runtime.Remoting.Lifetime.LeaseState.Initial Then lease.InitialLeaseTime = TimeSpan.Zero
        Return lease
    End Function

    ''' <summary>
    ''' Nothing is the base answer, so a caller gets a name from this object only through an
    ''' override.
    ''' </summary>
    Public Overridable ReadOnly Property PlayerName As String Implements IPlayerApplication.PlayerName
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable Sub LogServerMessage(ByVal s As String) Implements IPlayerApplication.LogServerMessage
    End Sub

    ''' <summary>
    ''' The value is typed Object, so an override must check or convert its type for each setting
    ''' name it handles.
    ''' </summary>
    Public Overridable Sub ServerSetting(ByVal name As String, ByVal value As Object) Implements IPlayerApplication.ServerSetting
    End Sub

    Public Overridable Sub SetSystemTime(ByVal value As Date) Implements IPlayerApplication.SetSystemTime
    End Sub

    ''' <summary>
    ''' The whole file arrives as one byte array, name and contents together in a single call.
    ''' </summary>
    Public Overridable Sub PutFile(ByVal name As String, ByVal file() As Byte) Implements IPlayerApplication.PutFile
    End Sub

    ''' <summary>
    ''' Reboot, Shutdown, Logoff and Restart take no arguments and return nothing, so the server
    ''' learns no result from them beyond an exception the remoting call may carry back.
    ''' </summary>
    Public Overridable Sub Reboot() Implements IPlayerApplication.Reboot
    End Sub

    Public Overridable Sub Shutdown() Implements IPlayerApplication.Shutdown
    End Sub

    Public Overridable Sub Logoff() Implements IPlayerApplication.Logoff
    End Sub

    Public Overridable Sub Restart() Implements IPlayerApplication.Restart
    End Sub

    ''' <summary>
    ''' Start and Stop implement nothing on IPlayerApplication, so the server cannot reach them
    ''' through that interface; only code holding this class or a subclass can call them.
    ''' </summary>
    Public Overridable Sub Start()
    End Sub

    Public Overridable Sub [Stop]()
    End Sub

    Public Overridable Sub StartViewer() Implements IPlayerApplication.StartViewer
    End Sub

    Public Overridable Sub StopViewer() Implements IPlayerApplication.StopViewer
    End Sub

    ''' <summary>
    ''' The brackets let the keywords Exit and Stop serve as member names.
    ''' </summary>
    Public Overridable Sub [Exit]() Implements IPlayerApplication.Exit
    End Sub

    Public Overridable Sub SynchronizeNow() Implements IPlayerApplication.SynchronizeNow
    End Sub

    ''' <summary>
    ''' The ticker is named here by a Double, not by a Server.Ticker as in the TickerAdded,
    ''' TickerChanged and TickerDeleted calls below.
    ''' </summary>
    Public Overridable Sub TickerTextChanged(ByVal tickerid As Double, ByVal text As String) Implements IPlayerApplication.TickerTextChanged
    End Sub

    ''' <summary>
    ''' From here on, each kind of server data that clsServer.ConnectToServer loads into myPlayer
    ''' and myLocalDatabase has its own Added, Changed and Deleted calls, each carrying a single
    ''' record; an override is where the local copy can follow the server between full loads.
    ''' </summary>
    Public Overridable Sub PlayerAdded(ByVal value As IServer.Player) Implements IPlayerApplication.PlayerAdded
    End Sub

    Public Overridable Sub PlayerChanged(ByVal value As IServer.Player) Implements IPlayerApplication.PlayerChanged
    End Sub

    Public Overridable Sub PlayerDeleted(ByVal value As IServer.Player) Implements IPlayerApplication.PlayerDeleted
    End Sub

    Public Overridable Sub GroupAdded(ByVal value As IServer.Group) Implements IPlayerApplication.GroupAdded
    End Sub

    Public Overridable Sub GroupChanged(ByVal value As IServer.Group) Implements IPlayerApplication.GroupChanged
    End Sub

    Public Overridable Sub GroupDeleted(ByVal value As IServer.Group) Implements IPlayerApplication.GroupDeleted
    End Sub

    ''' <summary>
    ''' Group membership has no Changed call, only Added and Deleted.
    ''' </summary>
    Public Overridable Sub GroupPlayerAdded(ByVal value As IServer.GroupPlayer) Implements IPlayerApplication.GroupPlayerAdded
    End Sub

    Public Overridable Sub GroupPlayerDeleted(ByVal value As IServer.GroupPlayer) Implements IPlayerApplication.GroupPlayerDeleted
    End Sub

    Public Overridable Sub PlaylistAdded(ByVal value As IServer.Playlist) Implements IPlayerApplication.PlaylistAdded
    End Sub

    Public Overridable Sub PlaylistChanged(ByVal value As IServer.Playlist) Implements IPlayerApplication.PlaylistChanged
    End Sub

    Public Overridable Sub PlaylistDeleted(ByVal value As IServer.Playlist) Implements IPlayerApplication.PlaylistDeleted
    End Sub

    ''' <summary>
    ''' ConnectToServer loads all playlist items at once with PlaylistItems(id, False); these calls
    ''' carry one item each.
    ''' </summary>
    Public Overridable Sub PlaylistItemAdded(ByVal value As IServer.PlayListItem) Implements IPlayerApplication.PlaylistItemAdded
    End Sub

    Public Overridable Sub PlaylistItemChanged(ByVal value As IServer.PlayListItem) Implements IPlayerApplication.PlaylistItemChanged
    End Sub

    Public Overridable Sub PlaylistItemDeleted(ByVal value As IServer.PlayListItem) Implements IPlayerApplication.PlaylistItemDeleted
    End Sub

    Public Overridable Sub TickerAdded(ByVal value As IServer.Ticker) Implements IPlayerApplication.TickerAdded
    End Sub

    Public Overridable Sub TickerChanged(ByVal value As IServer.Ticker) Implements IPlayerApplication.TickerChanged
    End Sub

    Public Overridable Sub TickerDeleted(ByVal value As IServer.Ticker) Implements IPlayerApplication.TickerDeleted
    End Sub

    Public Overridable Sub TextMessageAdded(ByVal value As IServer.TextMessage) Implements IPlayerApplication.TextMessageAdded
    End Sub

    Public Overridable Sub TextMessageChanged(ByVal value As IServer.TextMessage) Implements IPlayerApplication.TextMessageChanged
    End Sub

    Public Overridable Sub TextMessageDeleted(ByVal value As IServer.TextMessage) Implements IPlayerApplication.TextMessageDeleted
    End Sub

    Public Overridable Sub TextMessageAssignmentAdded(ByVal value As IServer.TextMessageAssignment) Implements IPlayerApplication.TextMessageAssignmentAdded
    End Sub

    Public Overridable Sub TextMessageAssignmentChanged(ByVal value As IServer.TextMessageAssignment) Implements IPlayerApplication.TextMessageAssignmentChanged
    End Sub

    Public Overridable Sub TextMessageAssignmentDeleted(ByVal value As IServer.TextMessageAssignment) Implements IPlayerApplication.TextMessageAssignmentDeleted
    End Sub

    ''' <summary>
    ''' Assignments are the last kind ConnectToServer loads, after which it saves the local database
    ''' and recalculates the next synchronization; these three calls carry single changes after that
    ''' load.
    ''' </summary>
    Public Overridable Sub AssignmentAdded(ByVal value As IServer.Assignment) Implements IPlayerApplication.AssignmentAdded
    End Sub

    Public Overridable Sub AssignmentChanged(ByVal value As IServer.Assignment) Implements IPlayerApplication.AssignmentChanged
    End Sub

    Public Overridable Sub AssignmentDeleted(ByVal value As IServer.Assignment) Implements IPlayerApplication.AssignmentDeleted
    End Sub
End Class
