''' <summary>
''' A scheduler's callback object, called by the server on an active connection. Passive
''' schedulers get the same calls as queued notification objects (GetNotifications).
''' </summary>
Public Interface ISchedulerApplication
    ReadOnly Property SchedulerName As String
    ''' <summary>
    ''' EventType is an EventLogEntryType, the same kind the server passes to LogEvent, for example
    ''' Error in each catch block and Information after a delete.
    ''' </summary>
    Sub LogServerMessage(ByVal EventType As EventLogEntryType, ByVal s As String)
    Sub LogPlayerMessage(ByVal EventType As EventLogEntryType, ByVal name As String, ByVal s As String)
    Sub ServerSetting(ByVal name As String, ByVal value As Object)
    ''' <summary>
    ''' Player IDs are Doubles, the same type the server's own methods use for database IDs such as
    ''' playerid and GroupId.
    ''' </summary>
    Sub PlayerIsAlive(ByVal id As Double)
    Sub PlayerConnected(ByVal id As Double)
    Sub PlayerDisconnected(ByVal id As Double)
    Sub PlayerPlaylistInfo(ByVal value As IServer.Player, ByVal CurrentPlaylistName As String, ByVal CurrentPlaylistFilename As String, ByVal CurrentPlaylistSequence As String, ByVal NextPlaylistName As String, ByVal NextPlaylistAt As Date)
    Sub PlayerThumbnail(ByVal value As IServer.Player, ByVal Thumbnail() As Byte)
    Sub PlayerAdded(ByVal value As IServer.Player)
    Sub PlayerChanged(ByVal value As IServer.Player)
    Sub PlayerDeleted(ByVal value As IServer.Player)
    Sub GroupAdded(ByVal value As IServer.Group)
    Sub GroupChanged(ByVal value As IServer.Group)
    Sub GroupDeleted(ByVal value As IServer.Group)
    ''' <summary>
    ''' Every data kind has Added, Changed and Deleted calls, except group players, which have only
    ''' Added and Deleted.
    ''' </summary>
    Sub GroupPlayerAdded(ByVal value As IServer.GroupPlayer)
    Sub GroupPlayerDeleted(ByVal value As IServer.GroupPlayer)
    Sub PlaylistAdded(ByVal value As IServer.Playlist)
    Sub PlaylistChanged(ByVal value As IServer.Playlist)
    Sub PlaylistDeleted(ByVal value As IServer.Playlist)
    Sub PlaylistItemAdded(ByVal value As IServer.PlayListItem)
    Sub PlaylistItemChanged(ByVal value As IServer.PlayListItem)
    Sub PlaylistItemDeleted(ByVal value As IServer.PlayListItem)
    Sub TickerAdded(ByVal value As IServer.Ticker)
    Sub TickerChanged(ByVal value As IServer.Ticker)
    Sub TickerDeleted(ByVal value As IServer.Ticker)
    Sub TextMessageAdded(ByVal value As IServer.TextMessage)
    Sub TextMessageChanged(ByVal value As IServer.TextMessage)
    Sub TextMessageDeleted(ByVal value As IServer.TextMessage)
    Sub TextMessageAssignmentAdded(ByVal value As IServer.TextMessageAssignment)
    Sub TextMessageAssignmentChanged(ByVal value As IServer.TextMessageAssignment)
    Sub TextMessageAssignmentDeleted(ByVal value As IServer.TextMessageAssignment)
    Sub AssignmentAdded(ByVal value As IServer.Assignment)
    Sub AssignmentChanged(ByVal value As IServer.Assignment)
    Sub AssignmentDeleted(ByVal value As IServer.Assignment)
End Interface

''' <summary>
''' A player's callback object, called by the server on an active connection: the data changes
''' and the commands the server sends to the player.
''' </summary>
Public Interface IPlayerApplication
    ReadOnly Property PlayerName As String
    ''' <summary>
    ''' Unlike the scheduler's version, this takes only the text, with no event type and no player
    ''' name.
    ''' </summary>
    Sub LogServerMessage(ByVal s As String)
    Sub ServerSetting(ByVal name As String, ByVal value As Object)
    Sub SetSystemTime(ByVal value As Date)
    Sub PutFile(ByVal name As String, ByVal file() As Byte)
    Sub Reboot()
    Sub Shutdown()
    Sub Logoff()
    Sub Restart()
    Sub StartViewer()
    Sub StopViewer()
    ''' <summary>
    ''' Exit is in brackets because it is a reserved word in Visual Basic.
    ''' </summary>
    Sub [Exit]()
    Sub SynchronizeNow()
    ''' <summary>
    ''' Ticker text comes keyed by ticker ID, a Double like the other IDs, apart from the
    ''' TickerChanged call that carries a whole Ticker.
    ''' </summary>
    Sub TickerTextChanged(ByVal tickerid As Double, ByVal text As String)
    ''' <summary>
    ''' From here down, the members match ISchedulerApplication's data-change calls one for one, in
    ''' the same order and with the same parameter types.
    ''' </summary>
    Sub PlayerAdded(ByVal value As IServer.Player)
    Sub PlayerChanged(ByVal value As IServer.Player)
    Sub PlayerDeleted(ByVal value As IServer.Player)
    Sub GroupAdded(ByVal value As IServer.Group)
    Sub GroupChanged(ByVal value As IServer.Group)
    Sub GroupDeleted(ByVal value As IServer.Group)
    Sub GroupPlayerAdded(ByVal value As IServer.GroupPlayer)
    Sub GroupPlayerDeleted(ByVal value As IServer.GroupPlayer)
    Sub PlaylistAdded(ByVal value As IServer.Playlist)
    Sub PlaylistChanged(ByVal value As IServer.Playlist)
    Sub PlaylistDeleted(ByVal value As IServer.Playlist)
    Sub PlaylistItemAdded(ByVal value As IServer.PlayListItem)
    Sub PlaylistItemChanged(ByVal value As IServer.PlayListItem)
    Sub PlaylistItemDeleted(ByVal value As IServer.PlayListItem)
    Sub TickerAdded(ByVal value As IServer.Ticker)
    Sub TickerChanged(ByVal value As IServer.Ticker)
    Sub TickerDeleted(ByVal value As IServer.Ticker)
    Sub TextMessageAdded(ByVal value As IServer.TextMessage)
    Sub TextMessageChanged(ByVal value As IServer.TextMessage)
    Sub TextMessageDeleted(ByVal value As IServer.TextMessage)
    Sub TextMessageAssignmentAdded(ByVal value As IServer.TextMessageAssignment)
    Sub TextMessageAssignmentChanged(ByVal value As IServer.TextMessageAssignment)
    Sub TextMessageAssignmentDeleted(ByVal value As IServer.TextMessageAssignment)
    Sub AssignmentAdded(ByVal value As IServer.Assignment)
    Sub AssignmentChanged(ByVal value As IServer.Assignment)
    Sub AssignmentDeleted(ByVal value As IServer.Assignment)
End Interface

''' <summary>An SDK client's callback object.</summary>
Public Interface ISDKApplication
    ''' <summary>
    ''' SDKName is the only member, so an SDK callback object declares none of the data-change or
    ''' command calls of the other two interfaces.
    ''' </summary>
    ReadOnly Property SDKName As String
End Interface
