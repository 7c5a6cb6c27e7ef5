' Hosts the server object that scheduler, player and SDK clients reach through .NET remoting,
' since it derives from MarshalByRefObject. The constructor works out where the log folder and the
' two Access databases live, moves an older database copy into the shared location, builds the
' shared connection strings, starts licensing and starts five one-shot timers. The three Connect
' overloads check license expiry, capacity where it applies, and the stored authentication string.
' Each then records a ConnectionInfo under a new Guid in the table for its client kind and stamps
' the same Guid in the shared alive-timestamp table. GetNotifications later finds the caller by
' that Guid and hands over, then empties, its queued notifications.
Imports System.IO
Imports System.Xml
Imports System.Data.OleDb
Imports System.Timers
Imports System.Runtime.Serialization.Formatters.Binary

<Serializable()>
Partial Public Class Server
    Inherits System.MarshalByRefObject
    Implements IServer

    ''' <summary>
    ''' Shared, so every instance and any shared code reads the same connection strings. Both stay
    ''' empty until the constructor gets far enough to assign them.
    ''' </summary>
    Public Shared _DatabaseConnstr As String = ""
    Public Shared _UsageConnstr As String = ""
    Public Shared _UsageConn As OleDbConnection
    Public _UsageConnWritten As Double

    Private _licenseinfo As clsLicense

    ''' <summary>
    ''' Each timer is created with AutoReset set to False, so it raises Elapsed once after its
    ''' interval. Any further tick depends on Start being called again.
    ''' </summary>
    Private WithEvents _tmrConnections As Timers.Timer
    Private WithEvents _tmrCurrentTime As Timers.Timer
    Private WithEvents _tmrArchive As Timers.Timer
    ''' <summary>
    ''' Set when the instance is created, so it begins one hour after construction.
    ''' </summary>
    Private NextArchive As Date = Now.AddMinutes(60)
    Private WithEvents _tmrTickers As Timers.Timer
    Private WithEvents _tmrMail As Timers.Timer
    Private _MailMessages As New SortedList

    Private _ReloadTblPlayers As Boolean = True
    Private _CachedTblPlayers As DataTable = Nothing
    Private _htSettings As SortedList
    Private _thumbnailNeeded As Boolean
    Private Const ccThumbnailExtension As String = ".jpg"


    ''' <summary>
    ''' The whole body sits in one Try, so any failure is only logged with the "Error (new)" prefix
    ''' and construction still completes. Everything after the failing step is skipped, including
    ''' connection strings, license start and timers.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        Try
            _EnvironmentVariable_ExecutingAssemblyLocation = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
            _EnvironmentVariable_LogFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & modProductInfo.ccProgramCompany & "\" & modProductInfo.ccProgramName & "\"
            _EnvironmentVariable_SystemDatabase = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & modProductInfo.ccProgramCompany
            If modProductInfo.ccProgramFullGroupName <> "" Then _EnvironmentVariable_SystemDatabase &= "\" & modProductInfo.ccProgramFullGroupName
            _EnvironmentVariable_SystemDatabase &= "\database.mdb"
            _EnvironmentVariable_UsageDatabase = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & modProductInfo.ccProgramCompany
            If modProductInfo.ccProgramFullGroupName <> "" Then _EnvironmentVariable_UsageDatabase &= "\" & modProductInfo.ccProgramFullGroupName
            _EnvironmentVariable_UsageDatabase &= "\usage.mdb"

            ' A site.xml file beside the assembly switches to a self-contained layout. Logs and
            ' both databases then live in the assembly folder, and both .mdb files must already
            ' exist there, or the constructor stops with an exception.
            Dim sitenodeLocation As String = _EnvironmentVariable_ExecutingAssemblyLocation & "\site.xml"
            If File.Exists(sitenodeLocation) Then
                LogEvent("Site node found at " & sitenodeLocation, EventLogEntryType.Information, , Me)
                _EnvironmentVariable_LogFolder = _EnvironmentVariable_ExecutingAssemblyLocation & "\"
                _EnvironmentVariable_SystemDatabase = _EnvironmentVariable_ExecutingAssemblyLocation & "\database.mdb"
                _EnvironmentVariable_UsageDatabase = _EnvironmentVariable_ExecutingAssemblyLocation & "\usage.mdb"

                If Not File.Exists(_EnvironmentVariable_SystemDatabase) Then
                    Throw New Exception("Cannot locate database " & _EnvironmentVariable_SystemDatabase)
                End If
                If Not File.Exists(_EnvironmentVariable_UsageDatabase) Then
                    Throw New Exception("Cannot locate database " & _EnvironmentVariable_UsageDatabase)
                End If
            End If

            LogEvent("Starting server", EventLogEntryType.Information, , Me)
            LogEvent("Detailed log information is written to " & _EnvironmentVariable_LogFolder, EventLogEntryType.Information, , Me)

            ' Three candidate locations for the system database: the copy installed beside the
            ' assembly, an older per-user ApplicationData copy, and the shared
            ' CommonApplicationData target. The target path is built the same way as the default
            ' _EnvironmentVariable_SystemDatabase.
            Dim sDataSourceInstalled As String = System.Reflection.Assembly.GetExecutingAssembly.Location
            sDataSourceInstalled = System.IO.Path.GetDirectoryName(sDataSourceInstalled) & "\database.mdb"
            Dim sDataSourceData As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & modProductInfo.ccProgramCompany
            If modProductInfo.ccProgramFullGroupName <> "" Then sDataSourceData &= "\" & modProductInfo.ccProgramFullGroupName
            sDataSourceData &= "\database.mdb"
            Dim sDataSource As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & modProductInfo.ccProgramCompany
            If modProductInfo.ccProgramFullGroupName <> "" Then sDataSource &= "\" & modProductInfo.ccProgramFullGroupName
            sDataSource &= "\database.mdb"

            ' Migration runs only without site.xml. The per-user copy takes priority over the
            ' installed copy, and only one of them is moved per start.
            If Not File.Exists(sitenodeLocation) Then
                If File.Exists(sDataSourceData) Then
                    Try
                        Dim sPath As String = IO.Path.GetDirectoryName(sDataSource)
                        LogDebug("olddatabasename: " & sDataSourceData)
                        LogDebug("databasename: " & sDataSource)
                        LogDebug("folderpath: " & sPath)
                        ' The target folder is created if needed, and any existing target file is
                        ' deleted first because File.Move will not overwrite. Since the source is
                        ' moved rather than copied, that source is gone afterwards; a source file
                        ' that appears again is moved again on a later start and replaces the
                        ' shared database. A failed move is logged, and startup continues with
                        ' whatever is at the target.
                        If Not Directory.Exists(sPath) Then Directory.CreateDirectory(sPath)
                        If File.Exists(sDataSource) Then File.Delete(sDataSource)
                        File.Move(sDataSourceData, sDataSource)
                    Catch ex As Exception
                        LogEvent("Failed to move database " & sDataSourceData & " to " & sDataSource & ": " & ex.Message, EventLogEntryType.Error, , Me)
                    End Try
                ElseIf File.Exists(sDataSourceInstalled) Then
                    Try
                        Dim sPath As String = IO.Path.GetDirectoryName(sDataSource)
                        LogDebug("olddatabasename: " & sDataSourceInstalled)
                        LogDebug("databasename: " & sDataSource)
                        LogDebug("folderpath: " & sPath)
                        If Not Directory.Exists(sPath) Then Directory.CreateDirectory(sPath)
                        If File.Exists(sDataSource) Then File.Delete(sDataSource)
                        File.Move(sDataSourceInstalled, sDataSource)
                    Catch ex As Exception
                        LogEvent("Failed to move database " & sDataSourceInstalled & " to " & sDataSource & ": " & ex.Message, EventLogEntryType.Error, , Me)
                    End Try
                End If
            End If

            ' Built from _EnvironmentVariable_SystemDatabase, which is either the site folder path
            ' or the shared path, and assigned before the existence check below.
            _DatabaseConnstr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _EnvironmentVariable_SystemDatabase & ";"
            LogEvent("Using database " & _EnvironmentVariable_SystemDatabase, EventLogEntryType.Information, , Me)

            ' A missing file throws here, so the usage connection string, DBCheckForUpdates,
            ' licensing and all timers are skipped.
            If Not File.Exists(_EnvironmentVariable_SystemDatabase) Then
                Throw New Exception("Database " & _EnvironmentVariable_SystemDatabase & " does not exist.")
            End If
            If Not File.Exists(_EnvironmentVariable_UsageDatabase) Then
                Throw New Exception("Database " & _EnvironmentVariable_UsageDatabase & " does not exist.")
            End If
            _UsageConnstr = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & _EnvironmentVariable_UsageDatabase & ";"
            ' Runs only after both connection strings have been assigned.
            DBCheckForUpdates()

            ' Joins the drive names with ", ", for example two drives give "C:\, D:\". The result
            ' is only logged.
            Dim sDrivesList As String = ""
            Dim DriveList() As IO.DriveInfo = System.IO.DriveInfo.GetDrives
            For Each driv As IO.DriveInfo In DriveList
                If sDrivesList = "" Then
                    sDrivesList = driv.Name
                Else
                    sDrivesList &= ", " & driv.Name
                End If
            Next
            LogEvent("This service can access the following drives: " & sDrivesList, EventLogEntryType.Information, , Me)

            ' Started before any timer and before any Connect can run. Every Connect overload
            ' reads LicenseValidUntil, and the scheduler and player overloads also read Capacity.
            _licenseinfo = New clsLicense
            _licenseinfo.Start()

            LoadMappedDrives()
            LoadTickerInfo()

            ' First intervals: connections after 10 s, current time after 60 s, archive after
            ' 900000 ms (15 minutes), tickers after 1 s, and mail after 20 s.
            _tmrConnections = New Timers.Timer
            With _tmrConnections
                .AutoReset = False
                .Interval = 10000
                .Start()
            End With

            _tmrCurrentTime = New Timers.Timer
            With _tmrCurrentTime
                .AutoReset = False
                .Interval = 60000
                .Start()
            End With

            _tmrArchive = New Timers.Timer
            With _tmrArchive
                .AutoReset = False
                .Interval = 900000
                .Start()
            End With

            _tmrTickers = New Timers.Timer
            With _tmrTickers
                .AutoReset = False
                .Interval = 1000
                .Start()
            End With

            _tmrMail = New Timers.Timer
            With _tmrMail
                .AutoReset = False
                .Interval = 20000
                .Start()
            End With
            ' Queues a "Server started" mail under the system Guid. It is the last step before the
            ' final debug line, so it is reached only when every earlier step succeeded.
            AddMail(_SystemGuid, "Server started")

            LogDebug("Server started")

        Catch ex As Exception
            LogEvent("Error (new): " & ex.Message, EventLogEntryType.Error, , Me)
        End Try

    End Sub

    '20090721
    Public Function TestConnectScheduler(ByVal Site As String, ByVal AuthenticationString As String) As Boolean
        ' Returns True only when the supplied string equals the stored "Authentication string
        ' scheduler" setting. A mismatch or any exception, including one from GetSetting, gives
        ' False instead of an error.
        Try
            LogDebug("TestConnectScheduler")
            If GetSetting(_SystemGuid, "Authentication string scheduler") <> AuthenticationString Then
                Throw New Exception("Invalid authentication string.")
            End If
            Return True
        Catch ex As Exception
            Return False
        Finally
            LogDebug("TestConnectScheduler ended")
        End Try
    End Function

    ''' <summary>
    ''' Same check as TestConnectScheduler, against the "Authentication string player" setting.
    ''' </summary>
    Public Function TestConnectPlayer(ByVal Site As String, ByVal AuthenticationString As String) As Boolean
        Try

            If GetSetting(_SystemGuid, "Authentication string player") <> AuthenticationString Then
                Throw New Exception("Invalid authentication string.")
            End If

            Return True
        Catch ex As Exception
            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Same check again, against the "Authentication string sdk" setting.
    ''' </summary>
    Public Function TestConnectSDK(ByVal Site As String, ByVal AuthenticationString As String) As Boolean
        Try
            If GetSetting(_SystemGuid, "Authentication string sdk") <> AuthenticationString Then
                Throw New Exception("Invalid authentication string.")
            End If

            Return True
        Catch ex As Exception
            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Checks run in this order: license expiry, scheduler capacity, authentication string, and
    ''' only then registration. A rejected attempt therefore leaves no entry in either table.
    ''' </summary>
    Public Function Connect(ByVal Site As String, ByVal Name As String, ByVal ActiveConnection As Boolean, ByVal client As ISchedulerApplication, ByVal AuthenticationString As String, ByVal Properties As Hashtable) As System.Guid Implements IServer.Connect
        Try
            If _licenseinfo.LicenseValidUntil < Now Then
                Throw New Exception("License problem. License has expired.")
            End If
            Dim schedulerapplicationsclone As Hashtable
            ' If cloning the scheduler table fails, the table is replaced by an empty one, which
            ' drops every registered scheduler before the capacity count below.
            Try
                schedulerapplicationsclone = CType(_schedulerapplications.Clone, Hashtable)
            Catch ex As Exception
                Dim message As String = "Connect Scheduler clone error. Rebuilding required. "
                LogDebug(message)
                'rebuild
                _schedulerapplications = New Hashtable
            End Try
            ' Counts every scheduler entry. With a capacity of 5 and 5 schedulers connected, Count
            ' is 5, 5 >= 5, and the sixth attempt is refused. The message names the client's
            ' SchedulerName for active connections and the Name argument for passive ones.
            If _schedulerapplications.Count >= _licenseinfo.Capacity Then
                Dim message As String = "License problem. There are already " & _schedulerapplications.Count & " schedulers logged on on this server. Please try again later. "
                If ActiveConnection = True Then
                    message &= "Attempt from computer " & client.SchedulerName & ". "
                Else
                    message &= "Attempt from computer " & Name & ". "
                End If
                Throw New Exception(message)
            End If
            If GetSetting(_SystemGuid, "Authentication string scheduler") <> AuthenticationString Then
                Throw New Exception("Invalid authentication string.")
            End If
            Dim ConGuid As Guid = Guid.NewGuid
            Dim ci As New ConnectionInfo
            ci.Site = Site
            ' Only active connections keep a callback reference. Passive ones are identified by
            ' the Name argument alone.
            If ActiveConnection = True Then
                ci.Name = client.SchedulerName
                ci.SchedulerApplication = client
            Else
                ci.Name = Name
            End If
            ci.ActiveConnection = ActiveConnection
            ci.Notifications = New ArrayList
            ci.Properties = Properties
            ' The same Guid goes into the scheduler table and the shared alive-timestamp table, in
            ' UTC. It is also the ID that GetNotifications and LoggedOn look up later.
            _schedulerapplications.Add(ConGuid, ci)
            _alivetimestamps.Add(ConGuid, DateTime.UtcNow)
            LogEvent("Scheduler connected from " & ci.Name, EventLogEntryType.Information, , Me)
            Return ConGuid
        Catch ex As Exception
            ' The error is logged and rethrown as a new Exception carrying only the message, so
            ' callers see neither the original exception type nor its stack.
            LogEvent("Connect: " & ex.Message, EventLogEntryType.Error, , Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Player variant. Its capacity counts only players whose names contain no "/", and it attempts
    ''' a player notification and property update after registering.
    ''' </summary>
    Public Function Connect(ByVal Site As String, ByVal Name As String, ByVal ActiveConnection As Boolean, ByVal client As IPlayerApplication, ByVal AuthenticationString As String, ByVal Properties As Hashtable) As System.Guid Implements IServer.Connect
        Try
            ' Called before any check, so it also runs for attempts that are rejected.
            ListAllPlayerConnections()
            If _licenseinfo.LicenseValidUntil < Now Then
                Throw New Exception("License problem. License has expired.")
            End If
            ' A name containing "/" skips the whole capacity check. Such players neither count
            ' toward capacity nor are limited by it.
            If Name.Contains("/") = False Then
                'players (without slash in name) can be disabled. Players with no slash in their names. This enables anyone to make sense of the number of connections. 
                Dim playerscounter As Double = 0
                Dim playerapplicationsclone As Hashtable
                Try
                    playerapplicationsclone = CType(_playerapplications.Clone, Hashtable)
                Catch ex As Exception
                    Dim message As String = "Connect Player clone error. Rebuilding required. "
                    LogDebug(message)
                    'rebuild
                    _playerapplications = New Hashtable
                    playerapplicationsclone = CType(_playerapplications.Clone, Hashtable)
                End Try
                ' Counts the non-slash names in the cloned table. With capacity 3 and entries "a",
                ' "b", "x/1" and "c", the count is 3, 3 >= 3, and a new "d" is refused.
                For Each condenom As Object In playerapplicationsclone
                    Dim coninfo As ConnectionInfo = CType(condenom.value, ConnectionInfo)
                    Dim playerapp As IPlayerApplication = coninfo.PlayerApplication
                    If coninfo.Name.Contains("/") = False Then
                        playerscounter += 1
                    End If
                Next
                If playerscounter >= _licenseinfo.Capacity Then
                    Try
                        ' At capacity, each connected player's last alive time is written to the
                        ' debug log, converted from UTC to local time, before the refusal. Errors
                        ' while logging are ignored so they cannot replace the license message.
                        Dim alivetimestampsclone As Hashtable = CType(_alivetimestamps.Clone, Hashtable)
                        If alivetimestampsclone.Count > 0 Then
                            For Each tsitem As Object In alivetimestampsclone
                                Try
                                    If _playerapplications.Contains(tsitem.key) Then
                                        Dim lastlivetimestamp As Date = CType(tsitem.value, Date)
                                        Dim coninfo As ConnectionInfo = CType(_playerapplications.Item(tsitem.key), ConnectionInfo)
                                        Dim msg As String = "Player " & coninfo.Name & " is connected. Last alive signal: " & lastlivetimestamp.ToLocalTime.ToString & ". "
                                        LogDebug(msg)
                                    End If
                                Catch eei As Exception

                                End Try
                            Next
                        End If
                    Catch ex As Exception

                    End Try
                    Dim message As String = "License problem. There are already " & playerscounter & " players logged on on this server. Please try again later. "
                    If ActiveConnection = True Then
                        message &= "Attempt from computer " & client.PlayerName & ". "
                    Else
                        message &= "Attempt from computer " & Name & ". "
                    End If
                    Throw New Exception(message)
                End If
            End If
            If GetSetting(_SystemGuid, "Authentication string player") <> AuthenticationString Then
                Throw New Exception("Invalid authentication string.")
            End If
            Dim ConGuid As Guid = Guid.NewGuid
            Dim ci As New ConnectionInfo
            ci.Site = Site

            If ActiveConnection = True Then
                ci.PlayerApplication = client
            End If
            ' Unlike the scheduler and SDK overloads, the name always comes from the Name
            ' argument, even for active connections.
            ci.Name = Name

            ci.ActiveConnection = ActiveConnection
            ci.Notifications = New ArrayList
            ci.Properties = Properties
            _playerapplications.Add(ConGuid, ci)
            _alivetimestamps.Add(ConGuid, DateTime.UtcNow)
            If ActiveConnection = True Then
                LogEvent("Player connected (active) from " & ci.Name & ". ", EventLogEntryType.Information, True, Me)
            Else
                LogEvent("Player connected (passive) from " & ci.Name & ". ", EventLogEntryType.Information, True, Me)
            End If
            ' -1 marks "no player found". A failed lookup or notification is ignored, and the
            ' connection stays registered and its Guid is still returned.
            Dim playerid As Double = -1
            Try
                playerid = GetPlayerID(ci.Name)
                _notify.PlayerConnected(playerid)
            Catch inex As Exception

            End Try
            Try
                ' Properties are written only when a player ID was found, and failures here are
                ' also ignored.
                If playerid <> -1 Then
                    EditPlayerProperties(playerid, Properties)
                End If
            Catch inex As Exception

            End Try
            Return ConGuid
        Catch ex As Exception
            LogEvent("Connect: " & ex.Message, EventLogEntryType.Error, True, Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' SDK variant. It has no capacity check, only license expiry and the "Authentication string
    ''' sdk" setting, then registers in the SDK table and the alive-timestamp table.
    ''' </summary>
    Public Function Connect(ByVal Site As String, ByVal Name As String, ByVal ActiveConnection As Boolean, ByVal client As ISDKApplication, ByVal AuthenticationString As String, ByVal Properties As Hashtable) As System.Guid Implements IServer.Connect
        Try
            If _licenseinfo.LicenseValidUntil < Now Then
                Throw New Exception("License problem. License has expired.")
            End If
            If GetSetting(_SystemGuid, "Authentication string sdk") <> AuthenticationString Then
                Throw New Exception("Invalid authentication string.")
            End If
            Dim ConGuid As Guid = Guid.NewGuid
            Dim ci As New ConnectionInfo
            ci.Site = Site
            ' Active connections take their name from the client's SDKName and keep the callback
            ' reference. Passive ones use the Name argument.
            If ActiveConnection = True Then
                ci.Name = client.SDKName
                ci.SDKApplication = client
            Else
                ci.Name = Name
            End If
            ci.ActiveConnection = ActiveConnection
            ci.Notifications = New ArrayList
            ci.Properties = Properties
            _sdkapplications.Add(ConGuid, ci)
            _alivetimestamps.Add(ConGuid, DateTime.UtcNow)
            LogEvent("SDK connected from " & ci.Name, EventLogEntryType.Information, , Me)
            Return ConGuid
        Catch ex As Exception
            LogEvent("Connect: " & ex.Message, EventLogEntryType.Error, , Me)
            Throw New Exception(ex.Message)
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Rejects callers that LoggedOn does not recognise. It then searches the scheduler, player and
    ''' SDK tables in that order, and only the first table holding the ID is used.
    ''' </summary>
    Public Function GetNotifications(ByVal ConnectionID As Guid) As ArrayList Implements IServer.GetNotifications
        Try
            If LoggedOn(ConnectionID) = False Then
                Throw New Exception("You are not logged on.")
            End If
            Dim notificationclone As ArrayList
            If _schedulerapplications.Contains(ConnectionID) Then
                Dim ci As ConnectionInfo = CType(_schedulerapplications(ConnectionID), ConnectionInfo)

                ' The queue is cloned and replaced by a fresh empty list, so each notification is
                ' handed out only once. The caller receives Nothing rather than an empty list when
                ' nothing was queued.
                notificationclone = CType(ci.Notifications.Clone, ArrayList)
                ci.Notifications = New ArrayList
                If notificationclone.Count > 0 Then
                    Return notificationclone
                Else
                    Return Nothing

                End If
            End If


            ' Same hand-over for players: clone the queue, reset it, and return the clone or
            ' Nothing.
            If _playerapplications.Contains(ConnectionID) Then
                Dim ci As ConnectionInfo = CType(_playerapplications(ConnectionID), ConnectionInfo)
                notificationclone = CType(ci.Notifications.Clone, ArrayList)
                ci.Notifications = New ArrayList
                If notificationclone.Count > 0 Then
                    Return notificationclone
                Else
                    Return Nothing
                End If
            End If
            ' Same hand-over for SDK clients.
            If _sdkapplications.Contains(ConnectionID) Then
                Dim ci As ConnectionInfo = CType(_sdkapplications(ConnectionID), ConnectionInfo)
                notificationclone = CType(ci.Notifications.Clone, ArrayList)
                ci.Notifications = New ArrayList
                If notificationclone.Count > 0 Then
                    Return notificationclone
                Else
                    Return Nothing
                End If
            End If


        Catch ex As Exception
            ' Errors, including the not-logged-on case, are only logged, and the caller gets
            ' Nothing. An ID found in none of the three tables also ends with Nothing.
            LogDebug("GetNotifications: " & ex.Message)
        End Try
    End Function

End Class
