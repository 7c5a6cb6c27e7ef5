' Defines records for players, groups, playlists and their items, tickers, text messages and
' schedule assignments, plus worker objects that upload or delete a thumbnail over FTP and write a
' usage row. Several records keep enum-typed fields but expose them through the IServer interfaces
' as Double, so setters narrow a Double into the enum and getters widen it back. Server derives
' from MarshalByRefObject while most records are Serializable, so under remoting the server is
' reached by reference and records travel as copies. Each worker is used by filling its public
' fields and then calling its one parameterless method; failures are logged, not thrown.
Imports System.Data.OleDb
Imports System.Net

Partial Public Class Server
    Inherits MarshalByRefObject
    Implements IServer

#Region "Server to Player entities"
    ''' <summary>
    ''' Assignment keeps its MMS mode in a field of this type that starts at Full, and reads and
    ''' writes it through a Double property. Because the members start at 1, a Double 0 written in
    ''' would leave the field on a value with no name.
    ''' </summary>
    Public Enum MMSMode
        Full = 1
        Manual = 2
    End Enum

    ''' <summary>
    ''' Numbered like MMSMode. Assignment starts its TV mode at Full and exposes it as a Double, so
    ''' callers pass 1 or 2 rather than the member itself.
    ''' </summary>
    Public Enum TVMode
        Full = 1
        Manual = 2
    End Enum

    ''' <summary>
    ''' Player.TVInput is a Double, so this enum only names the numbers 1 and 2 that a caller may
    ''' store there; the Player setter keeps whatever Double it is given.
    ''' </summary>
    Public Enum TVInput
        Antenna = 1
        Cable = 2
    End Enum

    ''' <summary>
    ''' Ticker keeps its mode in a field of this type with no initializer, so a new Ticker reports
    ''' Mode 0, which is neither FixedText nor DatabaseText until a caller sets it.
    ''' </summary>
    Public Enum TickerDisplayMode
        FixedText = 1
        DatabaseText = 2
    End Enum

    ''' <summary>
    ''' Like the ticker mode, a new Ticker's location field starts at 0, which matches neither Top
    ''' nor Bottom.
    ''' </summary>
    Public Enum TickerLocation
        Top = 1
        Bottom = 2
    End Enum

    ''' <summary>
    ''' Ticker.Direction converts a Double into this enum. The narrowing conversion rounds, so 1.6
    ''' lands on RightToLeft (2), and an out-of-range 3 is stored unchecked as a value with no name.
    ''' </summary>
    Public Enum TickerDirection
        LeftToRight = 1
        RightToLeft = 2
    End Enum

    ''' <summary>
    ''' Player.ProgramType carries one of these as a Double from 1 to 3; the property itself accepts
    ''' any number.
    ''' </summary>
    Public Enum PlayerProgramType
        DedicatedPlayer = 1
        ManualPlayer = 2
        ScreenSaver = 3
    End Enum

    ''' <summary>
    ''' Player.MonitorScreenCapture holds one of these as a Double. Here all monitors is 2 and the
    ''' active monitor is 1, whereas in PlayerDisplayMonitor the all-monitors choice is 0, so the
    ''' two numbers cannot be used in place of each other.
    ''' </summary>
    Public Enum PlayerScreenCapture
        ActiveMonitor = 1
        AllMonitors = 2
    End Enum

    ''' <summary>
    ''' Only this enum and PlaylistType give 0 a name. A new Player starts with DisplayMonitor
    ''' AllMonitors (0): the Player fields (Server.TickersUsageMail.vb) set that default, as they set
    ''' named defaults for ProgramType, MonitorScreenCapture, SynchronizeSchedule and TVInput.
    ''' </summary>
    Public Enum PlayerDisplayMonitor
        AllMonitors = 0
        FirstMonitor = 1
        SecondMonitor = 2
    End Enum

    ''' <summary>
    ''' Each value is a position in this list, not a length of time: EveryHour is 5 and EveryDay is
    ''' 10. Turning Player.SynchronizeSchedule into an interval therefore needs a mapping for each
    ''' member rather than arithmetic on the number. RunOnce (11) comes after all the intervals.
    ''' </summary>
    Public Enum PlayerSynchronizeSchedule
        Every1Minute = 1
        Every5Minutes = 2
        Every15Minutes = 3
        Every30Minutes = 4
        EveryHour = 5
        Every2Hours = 6
        Every3Hours = 7
        Every6Hours = 8
        Every12Hours = 9
        EveryDay = 10
        RunOnce = 11
    End Enum

#End Region
    Partial Public Class Player
        Implements IServer.Player

        ''' <summary>
        ''' This is the only property of Player here without an Implements clause. It exists on the
        ''' class but is not part of IServer.Player, so code that holds only the interface cannot
        ''' reach it.
        ''' </summary>
        Public Property NextPlaylistAt As DateTime
            Get
                Return Me._NextPlaylistAt
            End Get
            Set(ByVal value As DateTime)
                Me._NextPlaylistAt = value
            End Set
        End Property

        Public Property SoundEnabled As Boolean Implements IServer.Player.SoundEnabled
            Get
                Return Me._SoundEnabled
            End Get
            Set(ByVal value As Boolean)
                Me._SoundEnabled = value
            End Set
        End Property

        ''' <summary>
        ''' The setter stores the volume exactly as given and applies no range, so any bounds on the
        ''' value are left to the code that sets or reads it.
        ''' </summary>
        Public Property SoundVolume As Double Implements IServer.Player.SoundVolume
            Get
                Return Me._SoundVolume
            End Get
            Set(ByVal value As Double)
                Me._SoundVolume = value
            End Set
        End Property

        ''' <summary>
        ''' Holds a PlayerProgramType number as a Double; nothing here keeps it to 1, 2 or 3.
        ''' </summary>
        Public Property ProgramType As Double Implements IServer.Player.ProgramType
            Get
                Return Me._ProgramType
            End Get
            Set(ByVal value As Double)
                Me._ProgramType = value
            End Set
        End Property

        Public Property HideRecycleBin As Boolean Implements IServer.Player.HideRecycleBin
            Get
                Return Me._HideRecycleBin
            End Get
            Set(ByVal value As Boolean)
                Me._HideRecycleBin = value
            End Set
        End Property

        ''' <summary>
        ''' The flag is set independently of AutoLogonUsername and AutoLogonPassword. Turning it on
        ''' does not check that a name or password has been filled in.
        ''' </summary>
        Public Property AutoLogon As Boolean Implements IServer.Player.AutoLogon
            Get
                Return Me._AutoLogon
            End Get
            Set(ByVal value As Boolean)
                Me._AutoLogon = value
            End Set
        End Property

        Public Property AutoLogonUsername As String Implements IServer.Player.AutoLogonUsername
            Get
                Return Me._AutoLogonUsername
            End Get
            Set(ByVal value As String)
                Me._AutoLogonUsername = value
            End Set
        End Property

        Public Property AutoLogonPassword As String Implements IServer.Player.AutoLogonPassword
            Get
                Return Me._AutoLogonPassword
            End Get
            Set(ByVal value As String)
                Me._AutoLogonPassword = value
            End Set
        End Property

        Public Property MonitorScreenCapture As Double Implements IServer.Player.MonitorScreenCapture
            Get
                Return Me._MonitorScreenCapture
            End Get
            Set(ByVal value As Double)
                Me._MonitorScreenCapture = value
            End Set
        End Property
        ''' <summary>
        ''' Unlike the other Double selectors on Player, a 0 here names a member. A 0 therefore
        ''' cannot be read as a sign that the value was never set.
        ''' </summary>
        Public Property DisplayMonitor As Double Implements IServer.Player.DisplayMonitor
            Get
                Return Me._DisplayMonitor
            End Get
            Set(ByVal value As Double)
                Me._DisplayMonitor = value
            End Set
        End Property


        Public Property MonitorEnergySaveMode As Boolean Implements IServer.Player.MonitorEnergySaveMode
            Get
                Return Me._MonitorEnergySaveMode
            End Get
            Set(ByVal value As Boolean)
                Me._MonitorEnergySaveMode = value
            End Set
        End Property

        Public Property PowerPointObjectResize As Boolean Implements IServer.Player.PowerPointObjectResize
            Get
                Return Me._PowerPointObjectResize
            End Get
            Set(ByVal value As Boolean)
                Me._PowerPointObjectResize = value
            End Set
        End Property

        ''' <summary>
        ''' System.Drawing.Color is a structure, so the getter returns a copy. A Color that was
        ''' never assigned is Color.Empty, which is not the same value as Color.Black.
        ''' </summary>
        Public Property BackColor As System.Drawing.Color Implements IServer.Player.BackColor
            Get
                Return Me._BackColor
            End Get
            Set(ByVal value As System.Drawing.Color)
                Me._BackColor = value
            End Set
        End Property

        Public Property FolderSynchronization As Boolean Implements IServer.Player.FolderSynchronization
            Get
                Return Me._FolderSynchronization
            End Get
            Set(ByVal value As Boolean)
                Me._FolderSynchronization = value
            End Set
        End Property

        ''' <summary>
        ''' Holds a PlayerSynchronizeSchedule position as a Double. For example, 5 means hourly, not
        ''' five minutes.
        ''' </summary>
        Public Property SynchronizeSchedule As Double Implements IServer.Player.SynchronizeSchedule
            Get
                Return Me._SynchronizeSchedule
            End Get
            Set(ByVal value As Double)
                Me._SynchronizeSchedule = value
            End Set
        End Property

        Public Property SynchronizeAt As Double Implements IServer.Player.SynchronizeAt
            Get
                Return Me._SynchronizeAt
            End Get
            Set(ByVal value As Double)
                Me._SynchronizeAt = value
            End Set
        End Property

        Public Property RemoteFolder As String Implements IServer.Player.RemoteFolder
            Get
                Return Me._RemoteFolder
            End Get
            Set(ByVal value As String)
                Me._RemoteFolder = value
            End Set
        End Property

        Public Property LocalFolder As String Implements IServer.Player.LocalFolder
            Get
                Return Me._LocalFolder
            End Get
            Set(ByVal value As String)
                Me._LocalFolder = value
            End Set
        End Property

        Public Property TVInput As Double Implements IServer.Player.TVInput
            Get
                Return Me._TVInput
            End Get
            Set(ByVal value As Double)
                Me._TVInput = value
            End Set
        End Property

        Public Property HomeFolder As String Implements IServer.Player.HomeFolder
            Get
                Return Me._HomeFolder
            End Get
            Set(ByVal value As String)
                Me._HomeFolder = value
            End Set
        End Property

        Public Property TempFolder As String Implements IServer.Player.TempFolder
            Get
                Return Me._TempFolder
            End Get
            Set(ByVal value As String)
                Me._TempFolder = value
            End Set
        End Property

        Public Property Version As String Implements IServer.Player.Version
            Get
                Return Me._Version
            End Get
            Set(ByVal value As String)
                Me._Version = value
            End Set
        End Property

        ''' <summary>
        ''' Width and height are Integers, unlike the many Double numbers on Player. The setters
        ''' keep 0 or negative values unchanged.
        ''' </summary>
        Public Property ScreenWidth As Integer Implements IServer.Player.ScreenWidth
            Get
                Return Me._ScreenWidth
            End Get
            Set(ByVal value As Integer)
                Me._ScreenWidth = value
            End Set
        End Property

        Public Property ScreenHeight As Integer Implements IServer.Player.ScreenHeight
            Get
                Return Me._ScreenHeight
            End Get
            Set(ByVal value As Integer)
                Me._ScreenHeight = value
            End Set
        End Property

        Public Property LogFileFolder As String Implements IServer.Player.LogFileFolder
            Get
                Return Me._LogFileFolder
            End Get
            Set(ByVal value As String)
                Me._LogFileFolder = value
            End Set
        End Property
        Public Property StorageFolder As String Implements IServer.Player.StorageFolder
            Get
                Return Me._StorageFolder
            End Get
            Set(ByVal value As String)
                Me._StorageFolder = value
            End Set
        End Property

        Public Property OperatingSystem As String Implements IServer.Player.OperatingSystem
            Get
                Return Me._OperatingSystem
            End Get
            Set(ByVal value As String)
                Me._OperatingSystem = value
            End Set
        End Property
        Public Property ExcludeFromMaintenance As Boolean Implements IServer.Player.ExcludeFromMaintenance
            Get
                Return Me._ExcludeFromMaintenance
            End Get
            Set(ByVal value As Boolean)
                Me._ExcludeFromMaintenance = value
            End Set
        End Property

        ''' <summary>
        ''' Player and Playlist each carry the same six signal settings: send flag, COM port, begin,
        ''' end, source and wait. The two sets are stored separately, and nothing in these classes
        ''' copies one into the other.
        ''' </summary>
        Public Property PlaylistSendSignals As Boolean Implements IServer.Player.PlaylistSendSignals
            Get
                Return Me._PlaylistSendSignals
            End Get
            Set(ByVal value As Boolean)
                Me._PlaylistSendSignals = value
            End Set
        End Property

        Public Property PlaylistSignalCOMPort As String Implements IServer.Player.PlaylistSignalCOMPort
            Get
                Return Me._PlaylistSignalCOMPort
            End Get
            Set(ByVal value As String)
                Me._PlaylistSignalCOMPort = value
            End Set

        End Property

        Public Property PlaylistSignalBegin As String Implements IServer.Player.PlaylistSignalBegin
            Get
                Return Me._PlaylistSignalBegin
            End Get
            Set(ByVal value As String)
                Me._PlaylistSignalBegin = value
            End Set
        End Property

        Public Property PlaylistSignalEnd As String Implements IServer.Player.PlaylistSignalEnd
            Get
                Return Me._PlaylistSignalEnd
            End Get
            Set(ByVal value As String)
                Me._PlaylistSignalEnd = value
            End Set
        End Property

        Public Property PlaylistSignalSource As String Implements IServer.Player.PlaylistSignalSource
            Get
                Return Me._PlaylistSignalSource
            End Get
            Set(ByVal value As String)
                Me._PlaylistSignalSource = value
            End Set
        End Property

        Public Property PlaylistSignalWait As Double Implements IServer.Player.PlaylistSignalWait
            Get
                Return Me._PlaylistSignalWait
            End Get
            Set(ByVal value As Double)
                Me._PlaylistSignalWait = value
            End Set
        End Property

        ''' <summary>
        ''' The setter converts the flag to its String form ("True" or "False") before storing it,
        ''' and the getter converts the stored value back with CType. When the field is Nothing, the
        ''' getter returns Nothing, which a Boolean property turns into False, so an unset flag
        ''' reads as off.
        ''' </summary>
        Public Property FTPUpload As Boolean Implements IServer.Player.FTPUpload
            Get
                If Me._FTPUpload Is Nothing Then Return Nothing Else Return CType(Me._FTPUpload, Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me._FTPUpload = CType(value, String)
            End Set
        End Property

        Public Property FTPServer As String Implements IServer.Player.FTPServer
            Get
                Return Me._FTPServer
            End Get
            Set(ByVal value As String)
                Me._FTPServer = value
            End Set
        End Property
        Public Property FTPFolder As String Implements IServer.Player.FTPFolder
            Get
                Return Me._FTPFolder
            End Get
            Set(ByVal value As String)
                Me._FTPFolder = value
            End Set
        End Property

        Public Property FTPUsername As String Implements IServer.Player.FTPUsername
            Get
                Return Me._FTPUsername
            End Get
            Set(ByVal value As String)
                Me._FTPUsername = value
            End Set
        End Property

        Public Property FTPPassword As String Implements IServer.Player.FTPPassword
            Get
                Return Me._FTPPassword
            End Get
            Set(ByVal value As String)
                Me._FTPPassword = value
            End Set
        End Property

        Public Property FTPFilename As String Implements IServer.Player.FTPFilename
            Get
                Return Me._FTPFilename
            End Get
            Set(ByVal value As String)
                Me._FTPFilename = value
            End Set
        End Property

        Public Property LogUsage As Boolean Implements IServer.Player.LogUsage
            Get
                Return Me._LogUsage
            End Get
            Set(ByVal value As Boolean)
                Me._LogUsage = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' A group record with a numeric DBID plus a name and a description. Players are tied to groups
    ''' through GroupPlayer, which refers to both sides by String rather than by DBID.
    ''' </summary>
    <Serializable()> Public Class Group
        Implements IServer.Group

        Private _DBID As Double
        Private _Name As String
        Private _Description As String
        ''' <summary>
        ''' Identifiers throughout these records are Doubles. Whole numbers up to 2^53 are exact in
        ''' a Double, so equality comparisons on DBIDs are reliable within that range.
        ''' </summary>
        Public Property DBID() As Double Implements IServer.Group.DBID
            Get
                Return Me._DBID
            End Get
            Set(ByVal value As Double)
                Me._DBID = value
            End Set
        End Property

        Public Property Description() As String Implements IServer.Group.Description
            Get
                Return Me._Description
            End Get
            Set(ByVal value As String)
                Me._Description = value
            End Set
        End Property
        Public Property Name() As String Implements IServer.Group.Name
            Get
                Return Me._Name
            End Get
            Set(ByVal value As String)
                Me._Name = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One link between a group and a player. Because each instance holds a single group and a
    ''' single player, a player in three groups needs three of these. Both ends are strings, not the
    ''' Double DBIDs the Group record carries.
    ''' </summary>
    <Serializable()> Public Class GroupPlayer
        Implements IServer.GroupPlayer

        Private _DBID As Double
        Private _Group As String
        Private _Player As String

        Public Property DBID() As Double Implements IServer.GroupPlayer.DBID
            Get
                Return Me._DBID
            End Get
            Set(ByVal value As Double)
                Me._DBID = value
            End Set
        End Property

        Public Property Group() As String Implements IServer.GroupPlayer.Group
            Get
                Return Me._Group
            End Get
            Set(ByVal value As String)
                Me._Group = value
            End Set
        End Property

        Public Property Player() As String Implements IServer.GroupPlayer.Player
            Get
                Return Me._Player
            End Get
            Set(ByVal value As String)
                Me._Player = value
            End Set
        End Property

    End Class

#Region "Playlist"
    ''' <summary>
    ''' Numbers the media kinds 1 to 6; none of the record classes here holds a field of this type.
    ''' </summary>
    Public Enum MediaType
        Image = 1
        Video = 2
        Messenger = 3
        Database = 4
        Phone = 5
        DirectoryPath = 6
    End Enum

    ''' <summary>
    ''' Playlist starts its type at VideoPlaylist (1), even though TestDisplay is the member with
    ''' value 0. A Double 0 written through Playlist.Type therefore selects TestDisplay rather than
    ''' meaning "unset".
    ''' </summary>
    Public Enum PlaylistType
        TestDisplay = 0
        VideoPlaylist = 1
        AudioPlaylist = 2
        VideoInput = 3
    End Enum

    ''' <summary>
    ''' Lower numbers name higher priorities: Highest is 100 and Lowest is 104. VideoSignal and
    ''' Ticker sit apart at 200 and 300. Assignment.Priority is a plain Double, so none of these
    ''' values is enforced there.
    ''' </summary>
    Public Enum PlaylistPriority
        Highest = 100
        Higher = 101
        Medium = 102
        Lower = 103
        Lowest = 104
        VideoSignal = 200
        Ticker = 300
    End Enum

    ''' <summary>
    ''' Playlist starts with Selection set to Files and FolderFiles set to AllOfThisFolder. Both are
    ''' enum fields exposed as Double.
    ''' </summary>
    Public Enum PlaylistSelection
        Files = 1
        Folder = 2
    End Enum

    Public Enum PlaylistFolderFiles
        AllOfThisFolder = 1
        AllIncludingSubFolders = 2
        LastModified = 3
    End Enum

    ''' <summary>
    ''' The member names match WinForms PictureBoxSizeMode, but the numbers here are one higher:
    ''' Zoom is 5 here and 4 there, and Normal is 1 here and 0 there. Converting between the two
    ''' needs an offset or a mapping, not a direct cast.
    ''' </summary>
    Public Enum PlaylistImageSizeMode
        Normal = 1
        StretchImage = 2
        AutoSize = 3
        CenterImage = 4
        Zoom = 5
    End Enum

    ''' <summary>
    ''' Playlist.Animation is a plain Double with no initializer, so a new Playlist reports 0, which
    ''' is neither None (1) nor Fade (2).
    ''' </summary>
    Public Enum PlaylistImageAnimation
        None = 1
        Fade = 2
    End Enum

    ''' <summary>
    ''' Playlist begins at Normal (3), the middle of the five steps.
    ''' </summary>
    Public Enum PlaylistImageAnimationSpeed
        Slowest = 1
        Slow = 2
        Normal = 3
        Fast = 4
        Fastest = 5
    End Enum

    ''' <summary>
    ''' A playlist's settings. The field initializers make a fresh Playlist a VideoPlaylist built
    ''' from chosen Files, taking all files of a folder, at Normal animation speed. DBID,
    ''' AdvanceTime and Animation start at 0, and the strings start as Nothing.
    ''' </summary>
    <Serializable()> Public Class Playlist
        Implements IServer.Playlist
        Private _DBID As Double
        Private _Name As String
        Private _Description As String
        Private _Type As PlaylistType = PlaylistType.VideoPlaylist
        Private _selection As PlaylistSelection = PlaylistSelection.Files
        Private _folderfiles As PlaylistFolderFiles = PlaylistFolderFiles.AllOfThisFolder
        Private _copylocal As Boolean
        Private _randomize As Boolean
        Private _advancetime As Double
        Private _animation As Double
        Private _animationspeed As PlaylistImageAnimationSpeed = PlaylistImageAnimationSpeed.Normal

        Private _PlaylistSignalBegin As String
        Private _PlaylistSignalEnd As String
        Private _PlaylistSignalCOMPort As String
        Private _PlaylistSendSignals As Boolean
        Private _PlaylistSignalSource As String
        Private _PlaylistSignalWait As Double

        Public Property DBID() As Double Implements IServer.Playlist.DBID
            Get
                Return Me._DBID
            End Get
            Set(ByVal value As Double)
                Me._DBID = value
            End Set
        End Property

        Public Property Description() As String Implements IServer.Playlist.Description
            Get
                Return Me._Description
            End Get
            Set(ByVal value As String)
                Me._Description = value
            End Set
        End Property

        ''' <summary>
        ''' A VB property with no access keyword is Public, so Name is as visible as the other
        ''' properties.
        ''' </summary>
        Property Name() As String Implements IServer.Playlist.Name
            Get
                Return Me._Name
            End Get
            Set(ByVal value As String)
                Me._Name = value
            End Set
        End Property

        ''' <summary>
        ''' The getter widens the enum to Double, so VideoPlaylist gives 1.0. The setter narrows a
        ''' Double by rounding to the nearest whole number, with halves going to even: 2.5 becomes
        ''' AudioPlaylist (2), and 3.5 becomes 4, which is stored as a value with no name.
        ''' </summary>
        Public Property Type As Double Implements IServer.Playlist.Type
            Get
                Return Me._Type
            End Get
            Set(ByVal value As Double)
                Me._Type = value
            End Set
        End Property

        Public Property Selection As Double Implements IServer.Playlist.Selection
            Get
                Return Me._selection
            End Get
            Set(ByVal value As Double)
                Me._selection = value
            End Set
        End Property

        Public Property FolderFiles As Double Implements IServer.Playlist.FolderFiles
            Get
                Return Me._folderfiles
            End Get
            Set(ByVal value As Double)
                Me._folderfiles = value
            End Set
        End Property

        Public Property CopyLocal As Boolean Implements IServer.Playlist.CopyLocal
            Get
                Return Me._copylocal
            End Get
            Set(ByVal value As Boolean)
                Me._copylocal = value
            End Set
        End Property

        ''' <summary>
        ''' Inside Playlist, an unqualified Randomize refers to this property, not to the Visual
        ''' Basic Randomize statement; code here that wants the statement must qualify it.
        ''' </summary>
        Public Property Randomize As Boolean Implements IServer.Playlist.Randomize
            Get
                Return Me._randomize
            End Get
            Set(ByVal value As Boolean)
                Me._randomize = value
            End Set
        End Property

        Public Property AdvanceTime As Double Implements IServer.Playlist.AdvanceTime
            Get
                Return Me._advancetime
            End Get
            Set(ByVal value As Double)
                Me._advancetime = value
            End Set
        End Property

        Public Property Animation As Double Implements IServer.Playlist.Animation
            Get
                Return Me._animation
            End Get
            Set(ByVal value As Double)
                Me._animation = value
            End Set
        End Property

        Public Property AnimationSpeed As Double Implements IServer.Playlist.AnimationSpeed
            Get
                Return Me._animationspeed
            End Get
            Set(ByVal value As Double)
                Me._animationspeed = value
            End Set
        End Property

        Public Property PlaylistSignalBegin As String Implements IServer.Playlist.PlaylistSignalBegin
            Get
                Return Me._PlaylistSignalBegin
            End Get
            Set(ByVal value As String)
                Me._PlaylistSignalBegin = value
            End Set
        End Property

        Public Property PlaylistSignalEnd As String Implements IServer.Playlist.PlaylistSignalEnd
            Get
                Return Me._PlaylistSignalEnd
            End Get
            Set(ByVal value As String)
                Me._PlaylistSignalEnd = value
            End Set
        End Property

        Public Property PlaylistSendSignals As Boolean Implements IServer.Playlist.PlaylistSendSignals
            Get
                Return Me._PlaylistSendSignals
            End Get
            Set(ByVal value As Boolean)
                Me._PlaylistSendSignals = value
            End Set
        End Property

        Public Property PlaylistSignalCOMPort As String Implements IServer.Playlist.PlaylistSignalCOMPort
            Get
                Return Me._PlaylistSignalCOMPort
            End Get
            Set(ByVal value As String)
                Me._PlaylistSignalCOMPort = value
            End Set

        End Property

        Public Property PlaylistSignalSource As String Implements IServer.Playlist.PlaylistSignalSource
            Get
                Return Me._PlaylistSignalSource
            End Get
            Set(ByVal value As String)
                Me._PlaylistSignalSource = value
            End Set
        End Property

        Public Property PlaylistSignalWait As Double Implements IServer.Playlist.PlaylistSignalWait
            Get
                Return Me._PlaylistSignalWait
            End Get
            Set(ByVal value As Double)
                Me._PlaylistSignalWait = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' One file in a playlist. It points to its playlist by the number PlaylistID, whereas
    ''' Assignment names its playlist as a string.
    ''' </summary>
    <Serializable()> Public Class PlaylistItem
        Implements IServer.PlayListItem

        Private _DBID As Double
        Private _PlayListid As Double
        Private _Sequence As Double
        Private _Folder As String
        Private _Filename As String
        Private _description As String
        Private _expiration As DateTime


        Public Property DBID() As Double Implements IServer.PlayListItem.DBID
            Get
                Return Me._DBID
            End Get
            Set(ByVal value As Double)
                Me._DBID = value
            End Set
        End Property

        Public Property PlaylistID() As Double Implements IServer.PlayListItem.PlaylistID
            Get
                Return Me._PlayListid
            End Get
            Set(ByVal value As Double)
                Me._PlayListid = value
            End Set
        End Property

        Public Property Sequence() As Double Implements IServer.PlayListItem.Sequence
            Get
                Return Me._Sequence
            End Get
            Set(ByVal value As Double)
                Me._Sequence = value
            End Set
        End Property

        Public Property Folder() As String Implements IServer.PlayListItem.Folder
            Get
                Return Me._Folder
            End Get
            Set(ByVal value As String)
                Me._Folder = value
            End Set
        End Property

        Public Property Filename() As String Implements IServer.PlayListItem.Filename
            Get
                Return Me._Filename
            End Get
            Set(ByVal value As String)
                Me._Filename = value
            End Set
        End Property

        Public Property Description() As String Implements IServer.PlayListItem.Description
            Get
                Return Me._description
            End Get
            Set(ByVal value As String)
                Me._description = value
            End Set
        End Property

        ''' <summary>
        ''' DateTime cannot be Nothing, so an item that was never given an expiration reads
        ''' DateTime.MinValue.
        ''' </summary>
        Public Property Expiration() As DateTime Implements IServer.PlayListItem.Expiration
            Get
                Return _expiration
            End Get
            Set(ByVal value As DateTime)
                _expiration = value
            End Set
        End Property

    End Class

#End Region

#Region "Ticker"

    ''' <summary>
    ''' Ticker record. Unlike Playlist, none of its enum fields has an initializer, so Mode,
    ''' Location and Direction all read 0 on a new Ticker, as do Size, Speed and RefreshRate. Its
    ''' colors start as Color.Empty.
    ''' </summary>
    <Serializable()> Public Class Ticker
        Implements IServer.Ticker

        Private _DBID As Double
        Private _Name As String
        Private _Description As String
        Private _Mode As TickerDisplayMode
        Private _Text As String
        Private _BackColor As Drawing.Color
        Private _FontColor As Drawing.Color
        Private _Font As String
        Private _Location As TickerLocation
        Private _Size As Integer
        Private _Speed As Integer
        Private _Direction As TickerDirection
        Private _Database As String
        Private _DataObject As String
        Private _DataField As String
        Private _RecordSeparator As String
        Private _RefreshRate As Double

        Public Property DBID() As Double Implements IServer.Ticker.DBID
            Get
                Return Me._DBID
            End Get
            Set(ByVal value As Double)
                Me._DBID = value
            End Set
        End Property

        Public Property Description() As String Implements IServer.Ticker.Description
            Get
                Return Me._Description
            End Get
            Set(ByVal value As String)
                Me._Description = value
            End Set
        End Property

        Property Name() As String Implements IServer.Ticker.Name
            Get
                Return Me._Name
            End Get
            Set(ByVal value As String)
                Me._Name = value
            End Set
        End Property

        Public Property Mode() As Double Implements IServer.Ticker.Mode
            Get
                Return Me._Mode
            End Get
            Set(ByVal value As Double)
                Me._Mode = value
            End Set
        End Property

        Public Property Text() As String Implements IServer.Ticker.Text
            Get
                Return Me._Text
            End Get
            Set(ByVal value As String)
                Me._Text = value
            End Set
        End Property

        Public Property BackColor() As System.Drawing.Color Implements IServer.Ticker.BackColor
            Get
                Return Me._BackColor
            End Get
            Set(ByVal value As System.Drawing.Color)
                Me._BackColor = value
            End Set
        End Property
        Public Property FontColor() As System.Drawing.Color Implements IServer.Ticker.FontColor
            Get
                Return Me._FontColor
            End Get
            Set(ByVal value As System.Drawing.Color)
                Me._FontColor = value
            End Set
        End Property
        Public Property Font() As String Implements IServer.Ticker.Font
            Get
                Return Me._Font
            End Get
            Set(ByVal value As String)
                Me._Font = value
            End Set
        End Property

        Public Property Location() As Double Implements IServer.Ticker.Location
            Get
                Return Me._Location
            End Get
            Set(ByVal value As Double)
                Me._Location = value
            End Set
        End Property

        Public Property Size() As Integer Implements IServer.Ticker.Size
            Get
                Return Me._Size
            End Get
            Set(ByVal value As Integer)
                Me._Size = value
            End Set
        End Property

        Public Property Speed() As Integer Implements IServer.Ticker.Speed
            Get
                Return Me._Speed
            End Get
            Set(ByVal value As Integer)
                Me._Speed = value
            End Set
        End Property

        Public Property Direction() As Double Implements IServer.Ticker.Direction
            Get
                Return Me._Direction
            End Get
            Set(ByVal value As Double)
                Me._Direction = value
            End Set
        End Property

        Public Property Database() As String Implements IServer.Ticker.Database
            Get
                Return Me._Database
            End Get
            Set(ByVal value As String)
                Me._Database = value
            End Set
        End Property
        Public Property DataObject() As String Implements IServer.Ticker.DataObject
            Get
                Return Me._DataObject
            End Get
            Set(ByVal value As String)
                Me._DataObject = value
            End Set
        End Property

        Public Property DataField() As String Implements IServer.Ticker.DataField
            Get
                Return Me._DataField
            End Get
            Set(ByVal value As String)
                Me._DataField = value
            End Set
        End Property

        Public Property RecordSeparator() As String Implements IServer.Ticker.RecordSeparator
            Get
                Return Me._RecordSeparator
            End Get
            Set(ByVal value As String)
                Me._RecordSeparator = value
            End Set
        End Property
        Public Property RefreshRate() As Double Implements IServer.Ticker.RefreshRate
            Get
                Return Me._RefreshRate
            End Get
            Set(ByVal value As Double)
                Me._RefreshRate = value
            End Set
        End Property
    End Class

#End Region

    ''' <summary>
    ''' Holds a message's title, body and send time. Delivery to each player is tracked separately
    ''' in TextMessageAssignment, which refers back through TextMessageID. SendAt is a Date, so an
    ''' unscheduled message reads Date.MinValue.
    ''' </summary>
    <Serializable()> Public Class TextMessage
        Implements IServer.TextMessage

        Private _DBID As Double
        Private _Title As String
        Private _Message As String
        Private _SendAt As Date
        Private _AutoClose As Double
        Private _RequestAcknowledgement As Boolean
        Private _UserClose As Boolean


        Public Property DBID() As Double Implements IServer.TextMessage.DBID
            Get
                Return Me._DBID
            End Get
            Set(ByVal value As Double)
                Me._DBID = value
            End Set
        End Property

        Public Property Title() As String Implements IServer.TextMessage.Title
            Get
                Return Me._Title
            End Get
            Set(ByVal value As String)
                Me._Title = value
            End Set
        End Property

        Public Property Message() As String Implements IServer.TextMessage.Message
            Get
                Return Me._Message
            End Get
            Set(ByVal value As String)
                Me._Message = value
            End Set
        End Property

        Public Property SendAt() As Date Implements IServer.TextMessage.SendAt
            Get
                Return Me._SendAt
            End Get
            Set(ByVal value As Date)
                Me._SendAt = value
            End Set
        End Property

        Public Property AutoClose() As Double Implements IServer.TextMessage.AutoClose
            Get
                Return Me._AutoClose
            End Get
            Set(ByVal value As Double)
                Me._AutoClose = value
            End Set
        End Property

        Public Property RequestAcknowledgement() As Boolean Implements IServer.TextMessage.RequestAcknowledgement
            Get
                Return Me._RequestAcknowledgement
            End Get
            Set(ByVal value As Boolean)
                Me._RequestAcknowledgement = value
            End Set
        End Property

        Public Property UserClose() As Boolean Implements IServer.TextMessage.UserClose
            Get
                Return Me._UserClose
            End Get
            Set(ByVal value As Boolean)
                Me._UserClose = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Links one TextMessage, by its Double DBID, to one player, by string, and records four
    ''' moments: arrival, display, acknowledgement and close. DateTime cannot be Nothing, so a stage
    ''' not yet stamped reads DateTime.MinValue. The setters do not check that the stamps come in
    ''' order.
    ''' </summary>
    <Serializable()> Public Class TextMessageAssignment
        Implements IServer.TextMessageAssignment

        Private _DBID As Double
        Private _TextMessageID As Double
        Private _Player As String

        Private _Arrived As DateTime
        Private _Displayed As DateTime
        Private _Acknowledged As DateTime
        Private _Closed As DateTime

        Public Property DBID() As Double Implements IServer.TextMessageAssignment.DBID
            Get
                Return Me._DBID
            End Get
            Set(ByVal value As Double)
                Me._DBID = value
            End Set
        End Property

        Public Property TextMessageID() As Double Implements IServer.TextMessageAssignment.TextMessageID
            Get
                Return Me._TextMessageID
            End Get
            Set(ByVal value As Double)
                Me._TextMessageID = value
            End Set
        End Property

        Public Property Player() As String Implements IServer.TextMessageAssignment.Player
            Get
                Return Me._Player
            End Get
            Set(ByVal value As String)
                Me._Player = value
            End Set
        End Property

        Public Property Arrived() As DateTime Implements IServer.TextMessageAssignment.Arrived
            Get
                Return Me._Arrived
            End Get
            Set(ByVal value As DateTime)
                Me._Arrived = value
            End Set
        End Property

        Public Property Displayed() As DateTime Implements IServer.TextMessageAssignment.Displayed
            Get
                Return Me._Displayed
            End Get
            Set(ByVal value As DateTime)
                Me._Displayed = value
            End Set
        End Property

        Public Property Acknowledged() As DateTime Implements IServer.TextMessageAssignment.Acknowledged
            Get
                Return Me._Acknowledged
            End Get
            Set(ByVal value As DateTime)
                Me._Acknowledged = value
            End Set
        End Property

        Public Property Closed() As DateTime Implements IServer.TextMessageAssignment.Closed
            Get
                Return Me._Closed
            End Get
            Set(ByVal value As DateTime)
                Me._Closed = value
            End Set
        End Property
    End Class

#Region "Assignment"
    ''' <summary>
    ''' The numbers match PlaylistType only for VideoPlaylist (1) and AudioPlaylist (2). Here 3 is
    ''' VideoSignal and 4 is Ticker, while PlaylistType uses 3 for VideoInput, so the two enums
    ''' cannot be cast into each other.
    ''' </summary>
    Public Enum AssignmentType
        VideoPlaylist = 1
        AudioPlaylist = 2
        VideoSignal = 3
        Ticker = 4
        StreamingVideo = 5
    End Enum

    ''' <summary>
    ''' Schedules content onto a group or player. It names its group, player, playlist and ticker as
    ''' strings and carries a date range, a daily time window, seven weekday flags, and left, top,
    ''' width and height values for TV and MMS. A new Assignment has Type VideoPlaylist and both
    ''' modes Full; every other field is zero, Nothing or False.
    ''' </summary>
    <Serializable()> Public Class Assignment
        Implements IServer.Assignment
        Private _DBID As Double
        Private _Group As String
        Private _Player As String
        Private _Type As AssignmentType = AssignmentType.VideoPlaylist
        Private _Playlist As String
        Private _Priority As Double

        ''' <summary>
        ''' DateFrom and DateTo start at Date.MinValue, and TimeFrom and TimeTo start at
        ''' TimeSpan.Zero. On a new Assignment both ends of the range are equal, and so are both
        ''' ends of the window.
        ''' </summary>
        Private _DateFrom As Date
        Private _DateTo As Date
        Private _TimeFrom As TimeSpan
        Private _TimeTo As TimeSpan
        ''' <summary>
        ''' Seven separate flags rather than one mask; all are False on a new Assignment.
        ''' </summary>
        Private _Mondays As Boolean
        Private _Tuesdays As Boolean
        Private _Wednesdays As Boolean
        Private _Thursdays As Boolean
        Private _Fridays As Boolean
        Private _Saturdays As Boolean
        Private _Sundays As Boolean

        ''' <summary>
        ''' Qualified as Server.TVMode because, inside Assignment, the bare name TVMode means the
        ''' Double property declared below. Written bare, TVMode.Full would look for a member named
        ''' Full on a Double.
        ''' </summary>
        Private _TVMode As TVMode = Server.TVMode.Full
        Private _TVLeft As Double
        Private _TVTop As Double
        Private _TVWidth As Double
        Private _TVHeight As Double
        Private _TVChannel As Double

        ''' <summary>
        ''' Qualified for the same reason: the MMSMode property hides the enum of the same name
        ''' inside this class.
        ''' </summary>
        Private _MMSMode As MMSMode = Server.MMSMode.Full
        Private _MMSLeft As Double
        Private _MMSTop As Double
        Private _MMSWidth As Double
        Private _MMSHeight As Double
        ''' <summary>
        ''' The MMS channel is text, while TVChannel above is a number.
        ''' </summary>
        Private _MMSChannel As String

        Private _Ticker As String
        Public Property DBID() As Double Implements IServer.Assignment.DBID
            Get
                Return Me._DBID
            End Get
            Set(ByVal value As Double)
                Me._DBID = value
            End Set
        End Property

        Public Property Group() As String Implements IServer.Assignment.Group
            Get
                Return Me._Group
            End Get
            Set(ByVal value As String)
                Me._Group = value
            End Set
        End Property

        Public Property Player() As String Implements IServer.Assignment.Player
            Get
                Return Me._Player
            End Get
            Set(ByVal value As String)
                Me._Player = value
            End Set
        End Property

        ''' <summary>
        ''' Narrows its Double into AssignmentType: 4 stores Ticker, and 6 would be kept as a value
        ''' with no name.
        ''' </summary>
        Public Property Type() As Double Implements IServer.Assignment.Type
            Get
                Return Me._Type
            End Get
            Set(ByVal value As Double)
                Me._Type = value
            End Set
        End Property

        Public Property Playlist() As String Implements IServer.Assignment.Playlist
            Get
                Return Me._Playlist
            End Get
            Set(ByVal value As String)
                Me._Playlist = value
            End Set
        End Property

        ''' <summary>
        ''' A plain Double rather than a PlaylistPriority field, so any number is kept exactly,
        ''' including fractions that the enum properties would round. A new Assignment has priority
        ''' 0, which is not one of the PlaylistPriority values.
        ''' </summary>
        Public Property Priority() As Double Implements IServer.Assignment.Priority
            Get
                Return Me._Priority
            End Get
            Set(ByVal value As Double)
                Me._Priority = value
            End Set
        End Property

        Public Property DateFrom() As Date Implements IServer.Assignment.DateFrom
            Get
                Return Me._DateFrom
            End Get
            Set(ByVal value As Date)
                Me._DateFrom = value
            End Set
        End Property

        Public Property DateTo() As Date Implements IServer.Assignment.DateTo
            Get
                Return Me._DateTo
            End Get
            Set(ByVal value As Date)
                Me._DateTo = value
            End Set
        End Property

        Public Property TimeFrom() As TimeSpan Implements IServer.Assignment.TimeFrom
            Get
                Return Me._TimeFrom
            End Get
            Set(ByVal value As TimeSpan)
                Me._TimeFrom = value
            End Set
        End Property

        Public Property TimeTo() As TimeSpan Implements IServer.Assignment.TimeTo
            Get
                Return Me._TimeTo
            End Get
            Set(ByVal value As TimeSpan)
                Me._TimeTo = value
            End Set
        End Property

        Public Property Mondays() As Boolean Implements IServer.Assignment.Mondays
            Get
                Return Me._Mondays
            End Get
            Set(ByVal value As Boolean)
                Me._Mondays = value
            End Set
        End Property

        Public Property Tuesdays() As Boolean Implements IServer.Assignment.Tuesdays
            Get
                Return Me._Tuesdays
            End Get
            Set(ByVal value As Boolean)
                Me._Tuesdays = value
            End Set
        End Property

        Public Property Wednesdays() As Boolean Implements IServer.Assignment.Wednesdays
            Get
                Return Me._Wednesdays
            End Get
            Set(ByVal value As Boolean)
                Me._Wednesdays = value
            End Set
        End Property

        Public Property Thursdays() As Boolean Implements IServer.Assignment.Thursdays
            Get
                Return Me._Thursdays
            End Get
            Set(ByVal value As Boolean)
                Me._Thursdays = value
            End Set
        End Property

        Public Property Fridays() As Boolean Implements IServer.Assignment.Fridays
            Get
                Return Me._Fridays
            End Get
            Set(ByVal value As Boolean)
                Me._Fridays = value
            End Set
        End Property

        Public Property Saturdays() As Boolean Implements IServer.Assignment.Saturdays
            Get
                Return Me._Saturdays
            End Get
            Set(ByVal value As Boolean)
                Me._Saturdays = value
            End Set
        End Property

        Public Property Sundays() As Boolean Implements IServer.Assignment.Sundays
            Get
                Return Me._Sundays
            End Get
            Set(ByVal value As Boolean)
                Me._Sundays = value
            End Set
        End Property
        Public Property TVMode() As Double Implements IServer.Assignment.TVMode
            Get
                Return Me._TVMode
            End Get
            Set(ByVal value As Double)
                Me._TVMode = value
            End Set
        End Property
        Public Property TVLeft() As Double Implements IServer.Assignment.TVLeft
            Get
                Return Me._TVLeft
            End Get
            Set(ByVal value As Double)
                Me._TVLeft = value
            End Set
        End Property

        Public Property TVTop() As Double Implements IServer.Assignment.TVTop
            Get
                Return Me._TVTop
            End Get
            Set(ByVal value As Double)
                Me._TVTop = value
            End Set
        End Property

        Public Property TVWidth() As Double Implements IServer.Assignment.TVWidth
            Get
                Return Me._TVWidth
            End Get
            Set(ByVal value As Double)
                Me._TVWidth = value
            End Set
        End Property

        Public Property TVHeight() As Double Implements IServer.Assignment.TVHeight
            Get
                Return Me._TVHeight
            End Get
            Set(ByVal value As Double)
                Me._TVHeight = value
            End Set
        End Property

        Public Property TVChannel() As Double Implements IServer.Assignment.TVChannel
            Get
                Return Me._TVChannel
            End Get
            Set(ByVal value As Double)
                Me._TVChannel = value
            End Set
        End Property

        Public Property MMSMode() As Double Implements IServer.Assignment.MMSMode
            Get
                Return Me._MMSMode
            End Get
            Set(ByVal value As Double)
                Me._MMSMode = value
            End Set
        End Property
        Public Property MMSLeft() As Double Implements IServer.Assignment.MMSLeft
            Get
                Return Me._MMSLeft
            End Get
            Set(ByVal value As Double)
                Me._MMSLeft = value
            End Set
        End Property

        Public Property MMSTop() As Double Implements IServer.Assignment.MMSTop
            Get
                Return Me._MMSTop
            End Get
            Set(ByVal value As Double)
                Me._MMSTop = value
            End Set
        End Property

        Public Property MMSWidth() As Double Implements IServer.Assignment.MMSWidth
            Get
                Return Me._MMSWidth
            End Get
            Set(ByVal value As Double)
                Me._MMSWidth = value
            End Set
        End Property

        Public Property MMSHeight() As Double Implements IServer.Assignment.MMSHeight
            Get
                Return Me._MMSHeight
            End Get
            Set(ByVal value As Double)
                Me._MMSHeight = value
            End Set
        End Property

        Public Property MMSChannel() As String Implements IServer.Assignment.MMSChannel
            Get
                Return Me._MMSChannel
            End Get
            Set(ByVal value As String)
                Me._MMSChannel = value
            End Set
        End Property

        Public Property Ticker() As String Implements IServer.Assignment.Ticker
            Get
                Return Me._Ticker
            End Get
            Set(ByVal value As String)
                Me._Ticker = value
            End Set
        End Property

    End Class

#End Region

#Region "FTP"
    ''' <summary>
    ''' None is 1, not 0, so a 0 stored for this mode names none of the three members.
    ''' </summary>
    Public Enum FTPUploadPlayersMode
        None = 1
        All = 2
        UsePlayerSettings = 3
    End Enum

    ''' <summary>
    ''' Uploads the bytes in Thumbnail as Filename under Folder on Server, using the given login.
    ''' Set the fields before calling Create. Server, Folder and Thumbnail are dereferenced without
    ''' a Nothing check, and a Nothing raises an exception that the Catch logs, so Create returns
    ''' without uploading.
    ''' </summary>
    Public Class tCreateFTPThumbnail
        Public Server As String
        Public Folder As String
        Public Username As String
        Public Password As String
        Public Filename As String
        Public Thumbnail() As Byte
        Public Sub Create()
            Try
                If Me.Folder.EndsWith("/") = False Then Me.Folder &= "/"
                If Me.Server.ToUpper.StartsWith("FTP://") = False Then Me.Server = "ftp://" & Me.Server
                If Me.Server.EndsWith("/") = False Then Me.Server &= "/"
                If Me.Folder.EndsWith("/") = False Then Me.Folder &= "/"

                ' WebRequest.Create picks the request class from the URI scheme. The prefix added
                ' above ensures an ftp scheme, which yields an FtpWebRequest, so the assignment to
                ' that type succeeds.
                Dim r As FtpWebRequest = WebRequest.Create(Me.Server & Me.Folder & Me.Filename)
                r.Credentials = New NetworkCredential(Me.Username, Me.Password)
                r.Method = Net.WebRequestMethods.Ftp.UploadFile

                ' GetRequestStream connects and logs in before returning, so a wrong host or
                ' refused login surfaces here. It then goes to the outer Catch without the inner
                ' Finally running, because no stream exists yet.
                Dim s As IO.Stream = r.GetRequestStream
                Try
                    s.Write(Me.Thumbnail, 0, Me.Thumbnail.Length)
                Finally
                    ' Runs whether or not Write succeeded. Closing the stream ends the transfer
                    ' before any exception from Write reaches the outer Catch.
                    s.Close()
                    s.Dispose()
                End Try
            Catch ex As Exception
                ' Errors are logged at Error level and not rethrown, so the caller cannot tell
                ' from the call whether the upload happened.
                LogEvent("tCreateFTPThumbnail.Create: " & ex.Message, EventLogEntryType.Error, False, Nothing)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Removes Filename under Folder on Server and builds the URI the same way tCreateFTPThumbnail
    ''' does, so the same field values address the same remote file.
    ''' </summary>
    Public Class tDeleteFTPThumbnail
        Public Server As String
        Public Folder As String
        Public Username As String
        Public Password As String
        Public Filename As String

        Public Sub Delete()
            Try
                ' The same in-place adjustment as in Create. If the two drift apart, a delete will
                ' aim at a different path from the one the upload used.
                If Me.Folder.EndsWith("/") = False Then Me.Folder &= "/"
                If Me.Server.ToUpper.StartsWith("FTP://") = False Then Me.Server = "ftp://" & Me.Server
                If Me.Server.EndsWith("/") = False Then Me.Server &= "/"
                If Me.Folder.EndsWith("/") = False Then Me.Folder &= "/"

                Dim r As FtpWebRequest = WebRequest.Create(Me.Server & Me.Folder & Me.Filename)
                r.Credentials = New NetworkCredential(Me.Username, Me.Password)
                r.Method = Net.WebRequestMethods.Ftp.DeleteFile

                ' GetResponse is what sends the delete. A missing remote file or a refused login
                ' shows up here as a WebException, which the Catch logs. Closing the response
                ' releases its connection.
                r.GetResponse().Close()
            Catch ex As Exception
                ' Logged and swallowed as in Create; Delete returns normally in every case.
                LogEvent("tDeleteFTPThumbnail.Delete: " & ex.Message, EventLogEntryType.Error, False, Nothing)
            End Try
        End Sub
    End Class
#End Region

#Region "Ticker runtime"
    ''' <summary>
    ''' Pairs a Ticker record with working state: the text currently built for it and the moment it
    ''' is next refreshed. RuntimeText is Nothing until something fills it.
    ''' </summary>
    Public Class TickerRuntime
        Public DBID As Double
        Public Ticker As Ticker
        ''' <summary>
        ''' Starts at a fixed moment long in the past rather than at Date.MinValue, so it compares
        ''' as earlier than any current time.
        ''' </summary>
        Public NextRefresh As Date = #1/1/2000#
        Public RuntimeText As String
    End Class

#End Region

#Region "Report/Usage"

    ''' <summary>
    ''' Writes one usage row into tblusage: player, playlist, type, item, start and stop. Fill the
    ''' fields, then call Run, which wraps Work in retries. Work reaches _UsageConn without a Server
    ''' instance, so that connection is shared by every tUsageLog. Work does not open it, and a
    ''' closed connection makes ExecuteNonQuery throw, which counts as a failed attempt.
    ''' </summary>
    Private Class tUsageLog
        Public ConnectionID As Guid
        Public Player As String
        Public Playlist As String
        Public Type As Double
        Public Item As String
        Public Start As DateTime
        ''' <summary>
        ''' Bracketed because Stop is a Visual Basic keyword. After Me. the bare name works, as Work
        ''' shows.
        ''' </summary>
        Public [Stop] As DateTime
        Public Sub Run()
            ' Makes up to ten attempts. A success leaves the loop; a failure on attempts 1 to 9
            ' waits 3000 ms before the next try; the tenth failure is logged and dropped. If every
            ' attempt fails, Run blocks its caller for about 27 seconds of sleeping plus the
            ' attempts' own time.
            For i As Double = 1 To 10
                Try
                    Work()
                    Exit For
                Catch ex As Exception
                    If i = 10 Then
                        ' Only the last error's message is logged; earlier failures leave no
                        ' record.
                        LogDebug("Error in tUsageLog: " & ex.Message)
                    Else
                        Threading.Thread.Sleep(3000)
                    End If
                End Try
            Next
        End Sub
        Private Sub Work()
            Try
                ' The INSERT gives no column list, so the six values must match tblusage's columns
                ' in number and order.
                Dim mycmd As New OleDb.OleDbCommand("Insert into tblusage values (@xPlayer, @xPlaylist, @xType, @xItem, @xStart, @xStop)", _UsageConn)
                ' OleDb binds parameters by position, not by name. The Add calls must stay in the
                ' same order as the placeholders in the SQL text, whatever names they carry.
                mycmd.Parameters.Add("@xPlayer", OleDbType.VarChar, 255, "Player")
                mycmd.Parameters.Add("@xPlaylist", OleDbType.VarChar, 255, "Playlist")
                mycmd.Parameters.Add("@xType", OleDbType.Double, 8, "Type")
                mycmd.Parameters.Add("@xItem", OleDbType.VarChar, 255, "Item")
                mycmd.Parameters.Add("@xStart", OleDbType.Date, 255, "Start")
                mycmd.Parameters.Add("@xStop", OleDbType.Date, 255, "Stop")

                ' Left cuts each text to its first 255 characters to fit the declared VarChar
                ' size, so a 300-character item is stored as characters 1 to 255. Left also
                ' returns an empty string for Nothing, so a missing player, playlist or item is
                ' written as empty text rather than as a null.
                mycmd.Parameters("@xPlayer").Value = Microsoft.VisualBasic.Left(Me.Player, 255)
                mycmd.Parameters("@xPlaylist").Value = Microsoft.VisualBasic.Left(Me.Playlist, 255)
                mycmd.Parameters("@xType").Value = Me.Type
                mycmd.Parameters("@xItem").Value = Microsoft.VisualBasic.Left(Me.Item, 255)
                ' Start and Stop are not checked against each other; a Stop earlier than Start is
                ' written as given.
                mycmd.Parameters("@xStart").Value = Me.Start
                mycmd.Parameters("@xStop").Value = Me.Stop

                mycmd.ExecuteNonQuery()
            Catch ex As Exception
                ' Passes the failure up to Run, which decides whether to retry; Work itself never
                ' retries.
                Throw ex
            End Try
        End Sub

    End Class

    Private Class tUsageCloseFile
        Public ConnectionID As Guid
        Public Player As String
        Public Playlist As String
        Public Type As Double
        Public Item As String
        Public Sub Run()
            Return
        End Sub

    End Class

#End Region


    ''' <summary>
    ''' Private to Server. Only System.Net is imported here, not System.Net.Mail, so within Server
    ''' the bare name MailMessage refers to this class.
    ''' </summary>
    Private Class MailMessage
        Public ConnectionID As Guid
        Public Body As String
    End Class

End Class
