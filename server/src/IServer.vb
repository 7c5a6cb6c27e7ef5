''' <summary>
''' The contract that the server publishes over remoting and that the scheduler, the player and
''' SDK clients call. Server implements it; its nested interfaces are the entities it hands on.
''' </summary>
Public Interface IServer

    Function GetSetting(ConnectionID As System.Guid, Name As String) As String
    Sub SaveSetting(ConnectionID As System.Guid, Name As String, Value As String)
    Sub Disconnect(ByVal ConnectionID As Guid)
    Function SystemTime() As Date
    Sub IsAlive(ByVal ConnectionID As Guid)
    Sub LogPlayerMessage(ByVal ConnectionID As Guid, ByVal EventType As EventLogEntryType, ByVal name As String, ByVal s As String)
    Function GetFile(ByVal ConnectionID As Guid, ByVal FileName As String, offset As Integer, count As Integer) As Byte()
    Sub PutFile(ByVal ConnectionID As Guid, ByVal playername As String, ByVal filename As String, ByVal file As System.Byte())
    Function FileInfo(ByVal ConnectionID As Guid, ByVal filename As String) As IOFileInfo
    Function FolderInfo(ByVal ConnectionID As Guid, ByVal folder As String, ByVal IncludeSubFolders As Boolean) As IODirectoryInfo
    ReadOnly Property IsDemo(ByVal ConnectionID As Guid) As Boolean
    ReadOnly Property IsLicensed(ByVal ConnectionID As Guid) As Boolean
    ReadOnly Property EndDate(ByVal ConnectionID As Guid) As Date
    ReadOnly Property MaxSchedulers(ByVal ConnectionID As Guid) As Double
    ReadOnly Property MaxPlayers(ByVal ConnectionID As Guid) As Double
    Sub ActivateLicense(ByVal code As String)
    Function DeactivateLicense() As String
    Function TickerText(ConnectionID As System.Guid, tickerid As Double) As String
    Function Players(ByVal ConnectionID As Guid) As Collection
    Sub AddPlayer(ByVal ConnectionID As Guid, ByVal value As IServer.Player)
    Sub EditPlayer(ConnectionID As System.Guid, value As ValneRio.IPoint.IServer.Player)
    Sub DeletePlayer(ConnectionID As System.Guid, value As ValneRio.IPoint.IServer.Player)
    Sub RebootPlayer(ConnectionID As System.Guid, name As String)
    Sub ShutdownPlayer(ConnectionID As System.Guid, name As String)
    Sub LogoffPlayer(ConnectionID As System.Guid, name As String)
    Sub RestartPlayer(ConnectionID As System.Guid, name As String)
    Sub StartViewer(ConnectionID As System.Guid, name As String)
    Sub StopViewer(ConnectionID As System.Guid, name As String)
    Sub ExitPlayer(ConnectionID As System.Guid, name As String)
    Sub SynchronizeFolder(ByVal ConnectionID As System.Guid, ByVal name As String)
    Sub UpdatePlaylistInfo(ByVal ConnectionID As System.Guid, ByVal value As IServer.Player, ByVal CurrentPlaylistName As String, ByVal CurrentPlaylistFilename As String, ByVal CurrentPlaylistSequence As String, ByVal CurrentTelevisionChannel As Double, ByVal NextPlaylistName As String, ByVal NextPlaylistAt As Date)
    Sub UpdateThumbnail(ByVal ConnectionID As System.Guid, ByVal value As IServer.Player, ByVal Thumbnail() As Byte)
    Function ThumbnailNeeded(ByVal ConnectionID As System.Guid) As Boolean
    Sub HomeCreateFolder(ByVal ConnectionID As Guid, folder As String)
    Sub HomeRenameFolder(ByVal ConnectionID As Guid, OldFolder As String, NewFolder As String)
    Sub HomeDeleteFolder(ByVal ConnectionID As Guid, folder As String)
    Sub HomeAddFile(ByVal ConnectionID As Guid, folder As String, filename As String, ByVal file() As Byte)
    Sub HomeRenameFile(ByVal ConnectionID As Guid, folder As String, oldfilename As String, newfilename As String)
    Sub HomeDeleteFile(ByVal ConnectionID As Guid, folder As String, filename As String)
    Function Groups(ByVal ConnectionID As System.Guid) As Collection
    Sub AddGroup(ByVal ConnectionID As System.Guid, ByVal value As IServer.Group)
    Sub EditGroup(ByVal ConnectionID As Guid, ByVal value As IServer.Group)
    Sub DeleteGroup(ByVal ConnectionID As Guid, ByVal value As IServer.Group)
    Sub SaveGroupPlayers(ByVal ConnectionID As Guid, ByVal group As IServer.Group, ByVal value As Collection)
    Function GroupPlayers(ByVal ConnectionID As Guid) As Collection
    Function GroupPlayers(ByVal ConnectionID As Guid, ByVal groupid As Double) As Collection
    Sub AddGroupPlayer(ByVal ConnectionID As Guid, ByVal value As IServer.GroupPlayer)
    Sub DeleteGroupPlayer(ByVal ConnectionID As Guid, ByVal value As IServer.GroupPlayer)
    Function Playlists(ByVal ConnectionID As Guid) As Collection
    Sub AddPlaylist(ByVal ConnectionID As System.Guid, ByVal value As IServer.Playlist)
    Sub EditPlaylist(ByVal ConnectionID As System.Guid, ByVal value As IServer.Playlist)
    Sub DeletePlaylist(ByVal ConnectionID As System.Guid, ByVal value As IServer.Playlist)
    Sub SavePlaylistItems(ByVal ConnectionID As System.Guid, ByVal playlist As IServer.Playlist, ByVal value As Collection)
    Function PlaylistItems(ByVal ConnectionID As System.Guid, ByVal FoundFilesOnly As Boolean) As Collection
    Function PlaylistItems(ByVal ConnectionID As System.Guid, ByVal playlistid As Double, ByVal FoundFilesOnly As Boolean) As Collection
    Sub DeleteTextMessageAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.TextMessageAssignment)
    Function Assignments(ByVal ConnectionID As System.Guid) As Collection
    Function Assignments(ByVal ConnectionID As System.Guid, ByVal GroupId As Double) As Collection
    Function Assignments(ByVal ConnectionID As System.Guid, ByVal playerid As Double, ByVal IncludeGroupAssignments As Boolean) As Collection
    Sub AddAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.Assignment)
    Sub EditAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.Assignment)
    Sub DeleteAssignment(ByVal ConnectionID As System.Guid, ByVal value As IServer.Assignment)
    Sub SaveAssignments(ByVal ConnectionID As Guid, ByVal groupid As Double, ByVal playerid As Double, ByVal value As Collection)
    Function Connect(ByVal Site As String, ByVal Name As String, ByVal ActiveConnection As Boolean, ByVal client As ISchedulerApplication, ByVal AuthenticationString As String, ByVal Properties As Hashtable) As System.Guid
    Function Connect(ByVal Site As String, ByVal Name As String, ByVal ActiveConnection As Boolean, ByVal client As IPlayerApplication, ByVal AuthenticationString As String, ByVal Properties As Hashtable) As System.Guid
    Function Connect(ByVal Site As String, ByVal Name As String, ByVal ActiveConnection As Boolean, ByVal client As ISDKApplication, ByVal AuthenticationString As String, ByVal Properties As Hashtable) As System.Guid
    Function GetNotifications(ByVal ConnectionID As Guid) As ArrayList
    Sub DeleteTicker(ByVal ConnectionID As Guid, ByVal value As IServer.Ticker)
    Function TextMessages(ByVal ConnectionID As Guid) As Collection
    Sub AddTextMessage(ByVal ConnectionID As Guid, ByVal value As IServer.TextMessage)
    Sub EditTextMessage(ByVal ConnectionID As Guid, ByVal value As IServer.TextMessage)
    Sub DeleteTextMessage(ByVal ConnectionID As Guid, ByVal value As IServer.TextMessage)
    Sub StatusTextMessage(ByVal ConnectionID As Guid, ByVal TextMessageID As Double, ByVal Type As Double)
    Function TextMessageAssignments(ByVal ConnectionID As Guid) As Collection
    Sub AddTextMessageAssignment(ByVal ConnectionID As Guid, ByVal value As IServer.TextMessageAssignment)
    Sub EditTextMessageAssignment(ByVal ConnectionID As Guid, ByVal value As IServer.TextMessageAssignment)

    ''' <summary>The assignment types whose assignments name a playlist.</summary>
    Enum AssignType
        all = 1
        group = 2
    End Enum

    Interface Player
        Property DBID As Double
        Property Name As String
        Property Description As String
        Property SoundEnabled As Boolean
        Property SoundVolume As Double
        Property ProgramType As Double
        Property HideRecycleBin As Boolean
        Property AutoLogon As Boolean
        Property AutoLogonUsername As String
        Property AutoLogonPassword As String
        Property MonitorScreenCapture As Double
        Property DisplayMonitor As Double
        Property MonitorEnergySaveMode As Boolean
        Property PowerPointObjectResize As Boolean
        Property BackColor As System.Drawing.Color
        Property FolderSynchronization As Boolean
        Property SynchronizeSchedule As Double
        Property SynchronizeAt As Double
        Property RemoteFolder As String
        Property LocalFolder As String
        Property TVInput As Double
        Property HomeFolder As String
        Property TempFolder As String
        Property Version As String
        Property ScreenWidth As Integer
        Property ScreenHeight As Integer
        Property LogFileFolder As String
        Property StorageFolder As String
        Property OperatingSystem As String
        Property ExcludeFromMaintenance As Boolean
        Property PlaylistSendSignals As Boolean
        Property PlaylistSignalCOMPort As String
        Property PlaylistSignalBegin As String
        Property PlaylistSignalEnd As String
        Property PlaylistSignalSource As String
        Property PlaylistSignalWait As Double
        Property FTPUpload As Boolean
        Property FTPServer As String
        Property FTPFolder As String
        Property FTPUsername As String
        Property FTPPassword As String
        Property FTPFilename As String
        Property LogUsage As Boolean
    End Interface

    Interface Group
        Property DBID() As Double
        Property Description() As String
        Property Name() As String
    End Interface

    Interface GroupPlayer
        Property DBID() As Double
        Property Group() As String
        Property Player() As String
    End Interface

    Interface Playlist
        Property DBID() As Double
        Property Description() As String
        Property Name() As String
        Property Type As Double
        Property Selection As Double
        Property FolderFiles As Double
        Property CopyLocal As Boolean
        Property Randomize As Boolean
        Property AdvanceTime As Double
        Property Animation As Double
        Property AnimationSpeed As Double
        Property PlaylistSignalBegin As String
        Property PlaylistSignalEnd As String
        Property PlaylistSendSignals As Boolean
        Property PlaylistSignalCOMPort As String
        Property PlaylistSignalSource As String
        Property PlaylistSignalWait As Double
    End Interface

    Interface PlayListItem
        Property DBID() As Double
        Property PlaylistID() As Double
        Property Sequence() As Double
        Property Folder() As String
        Property Filename() As String
        Property Description() As String
        Property Expiration() As DateTime
    End Interface

    Interface Ticker
        Property DBID() As Double
        Property Description() As String
        Property Name() As String
        Property Mode() As Double
        Property Text() As String
        Property BackColor() As System.Drawing.Color
        Property FontColor() As System.Drawing.Color
        Property Font() As String
        Property Location() As Double
        Property Size() As Integer
        Property Speed() As Integer
        Property Direction() As Double
        Property Database() As String
        Property DataObject() As String
        Property DataField() As String
        Property RecordSeparator() As String
        Property RefreshRate() As Double
    End Interface

    Interface TextMessage
        Property DBID() As Double
        Property Title() As String
        Property Message() As String
        Property SendAt() As Date
        Property AutoClose() As Double
        Property RequestAcknowledgement() As Boolean
        Property UserClose() As Boolean
    End Interface

    Interface TextMessageAssignment
        Property DBID() As Double
        Property TextMessageID() As Double
        Property Player() As String
        Property Arrived() As DateTime
        Property Displayed() As DateTime
        Property Acknowledged() As DateTime
        Property Closed() As DateTime
    End Interface

    Interface Assignment
        Property DBID() As Double
        Property Group() As String
        Property Player() As String
        Property Type() As Double
        Property Playlist() As String
        Property Priority() As Double
        Property DateFrom() As Date
        Property DateTo() As Date
        Property TimeFrom() As TimeSpan
        Property TimeTo() As TimeSpan
        Property Mondays() As Boolean
        Property Tuesdays() As Boolean
        Property Wednesdays() As Boolean
        Property Thursdays() As Boolean
        Property Fridays() As Boolean
        Property Saturdays() As Boolean
        Property Sundays() As Boolean
        Property TVMode() As Double
        Property TVLeft() As Double
        Property TVTop() As Double
        Property TVWidth() As Double
        Property TVHeight() As Double
        Property TVChannel() As Double
        Property MMSMode() As Double
        Property MMSLeft() As Double
        Property MMSTop() As Double
        Property MMSWidth() As Double
        Property MMSHeight() As Double
        Property MMSChannel() As String
        Property Ticker() As String
    End Interface

End Interface
