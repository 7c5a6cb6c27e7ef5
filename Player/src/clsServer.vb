''' <summary>
''' The player's side of the connection to the server. Start runs a background thread that connects
''' as a player with the connection settings that frmMain's ConnectionSettings has set (active: the
''' server calls a Hoster over remoting; passive: the thread polls GetNotifications and hands them
''' to the Hoster), loads the server's data into myPlayer and myLocalDatabase, sends IsAlive, and
''' connects again when the server goes away or refuses.
''' </summary>
Public Class clsServer
    Public ServerComputerName As String
    Public ServerPortNumber As Integer
    Public ServerPublicMachineName As String
    Public ServerAuthenticationString As String
    Public ServerActiveConnection As Boolean
    Public _clientid As Guid

    Private _hoster As Hoster
    ''' <summary>
    ''' The reason of the last failed connect, so that a server that keeps refusing is logged once.
    ''' </summary>
    Private _lastfailure As String = ""
    Private _thread As Threading.Thread
    Private _stopping As Boolean
    Private _lastalive As Date
    ''' <summary>
    ''' Milliseconds between connect attempts, and between polls while connected.
    ''' </summary>
    Private Const RetryInterval As Integer = 5000
    Private Const PollInterval As Integer = 1000

    Public Function Connected() As Boolean
        Return _clientid <> Guid.Empty AndAlso _server IsNot Nothing
    End Function

    ''' <summary>
    ''' Starts the connection thread, unless it still runs.
    ''' </summary>
    Public Sub Start()
        Try
            myPlayer.PlayerName = MyEnvironmentMachineName()

            _stopping = False
            mySynchronization.StartTimer()
            If _thread Is Nothing OrElse Not _thread.IsAlive Then
                _thread = New Threading.Thread(AddressOf Run)
                _thread.IsBackground = True
                _thread.Start()
            End If
        Catch ex As Exception
            myLogging.LogEvent("Failed to start the server connection: " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Ends the connection and its thread.
    ''' </summary>
    Public Sub [Stop]()
        _stopping = True
        mySynchronization.StopTimer()
        StopServerConnection()
    End Sub

    ''' <summary>
    ''' Disconnects from the server. Unless Stop was called, the thread connects again with the
    ''' current settings.
    ''' </summary>
    Public Sub StopServerConnection()
        Dim srv As Server = _server
        Dim id As Guid = _clientid
        _clientid = Guid.Empty
        _server = Nothing
        Try
            If srv IsNot Nothing AndAlso id <> Guid.Empty Then
                srv.Disconnect(id)
                myLogging.LogEvent("Disconnected from server " & ServerComputerName, EventLogEntryType.Information)
            End If
        Catch ex As Exception
            myLogging.LogEvent("Failed to disconnect from server: " & ex.Message, EventLogEntryType.Error)
        End Try
        SetNotifyIconText()
    End Sub

    Private Sub Run()
        Do Until _stopping
            Try
                If Not Connected() Then
                    ConnectToServer()
                    If _stopping Then StopServerConnection()
                Else
                    Dim srv As Server = _server
                    If ServerActiveConnection = False Then
                        Dim received As ArrayList = srv.GetNotifications(_clientid)
                        Try
                            _hoster.Notifications(received)
                        Catch ex As Exception
                            myLogging.LogEvent("Failed to handle notifications: " & ex.Message, EventLogEntryType.Error)
                        End Try
                    End If
                    ' The server drops a player whose last IsAlive is older than its "Player Dead"
                    ' seconds, so it is sent twice as often.
                    If Now >= _lastalive.AddSeconds(myPlayer.ConnectionDeadAfter / 2) Then
                        srv.IsAlive(_clientid)
                        _lastalive = Now
                    End If
                End If
            Catch ex As Exception
                ConnectionFailed(ex.Message)
            End Try
            Threading.Thread.Sleep(If(Connected(), PollInterval, RetryInterval))
        Loop
    End Sub

    ''' <summary>
    ''' Connects as this player, then loads the player and the server's data. A refusal (licence,
    ''' authentication) or an unreachable server throws to Run.
    ''' </summary>
    Private Sub ConnectToServer()
        If ServerComputerName = "" Then Exit Sub
        ' One channel per process: it also listens for the server's calls to an active player.
        If System.Runtime.Remoting.Channels.ChannelServices.RegisteredChannels.Length = 0 Then
            Dim provider As New System.Runtime.Remoting.Channels.BinaryServerFormatterSinkProvider
            provider.TypeFilterLevel = System.Runtime.Serialization.Formatters.TypeFilterLevel.Full
            Dim channelProperties As New Hashtable
            channelProperties("port") = 0
            If ServerPublicMachineName <> "" Then channelProperties("machineName") = ServerPublicMachineName
            System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(New System.Runtime.Remoting.Channels.Tcp.TcpChannel(channelProperties, New System.Runtime.Remoting.Channels.BinaryClientFormatterSinkProvider, provider), False)
        End If

        Dim srv As Server = CType(Activator.GetObject(GetType(Server), "tcp://" & ServerComputerName & ":" & ServerPortNumber & "/Connect"), Server)
        Dim properties As New Hashtable
        properties("VERSION") = My.Application.Info.Version.ToString
        properties("SCREENWIDTH") = Screen.PrimaryScreen.Bounds.Width
        properties("SCREENHEIGHT") = Screen.PrimaryScreen.Bounds.Height
        _hoster = New Hoster
        Dim id As Guid = srv.Connect("*", myPlayer.PlayerName, ServerActiveConnection, CType(If(ServerActiveConnection, _hoster, Nothing), IPlayerApplication), ServerAuthenticationString, properties)

        Dim player As Server.Player = Nothing
        For Each p As Server.Player In srv.Players(id)
            If p.Name.ToLower = myPlayer.PlayerName.ToLower Then player = p
        Next
        If player Is Nothing Then myLogging.LogEvent("Player " & myPlayer.PlayerName & " is not known on server " & ServerComputerName, EventLogEntryType.Warning)
        myPlayer.Player = player
        myLocalDatabase.Groups = srv.Groups(id)
        myLocalDatabase.GroupPlayers = srv.GroupPlayers(id)
        myLocalDatabase.Playlists = srv.Playlists(id)
        myLocalDatabase.PlaylistItems = srv.PlaylistItems(id, False)
        myLocalDatabase.Tickers = srv.Tickers(id)
        myLocalDatabase.TextMessages = srv.TextMessages(id)
        myLocalDatabase.TextMessageAssignments = srv.TextMessageAssignments(id)
        myLocalDatabase.Assignments = srv.Assignments(id)

        _server = srv
        _clientid = id
        _lastalive = Now
        _lastfailure = ""
        myLogging.LogEvent("Connected to server " & ServerComputerName & ":" & ServerPortNumber & IIf(ServerActiveConnection, " (active)", " (passive)"), EventLogEntryType.Information)
        SetNotifyIconText()
        GetServerSettings()
        myLocalDatabase.SaveLocalDb()
        mySynchronization.CalculateNextSynchronization()
    End Sub

    ''' <summary>
    ''' Drops the connection after a failed call or connect. Each new reason is logged once, so a
    ''' server that keeps refusing does not fill the log.
    ''' </summary>
    Private Sub ConnectionFailed(ByVal reason As String)
        If Connected() Then
            myLogging.LogEvent("Connection to server " & ServerComputerName & " lost: " & reason, EventLogEntryType.Warning)
        ElseIf reason <> _lastfailure Then
            myLogging.LogEvent("Could not connect to server " & ServerComputerName & ":" & ServerPortNumber & ": " & reason, EventLogEntryType.Error)
        End If
        _clientid = Guid.Empty
        _server = Nothing
        _lastfailure = reason
        SetNotifyIconText()
    End Sub

    ''' <summary>
    ''' Takes over the settings of the server the player uses: "Player Dead" (seconds) sets how
    ''' often IsAlive is sent.
    ''' </summary>
    Public Sub GetServerSettings()
        Try
            Dim srv As Server = _server
            If srv Is Nothing Then Exit Sub
            Dim dead As Double = Val(srv.GetSetting(_clientid, "Player Dead"))
            If dead > 0 Then myPlayer.ConnectionDeadAfter = dead
        Catch ex As Exception
            myLogging.LogEvent("Failed to read the server settings: " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    Public Sub LogPlayerMessage(ByVal EventType As EventLogEntryType, ByVal s As String)
        Dim srv As Server = _server
        If srv IsNot Nothing Then srv.LogPlayerMessage(_clientid, EventType, myPlayer.PlayerName, s)
    End Sub

    ''' <summary>
    ''' Sends a thumbnail of the viewer window (the screen area under it, as a serialized Bitmap)
    ''' when the server wants one, then lets the viewer restart its capture timer.
    ''' </summary>
    Public Sub ScreenCapture(ByVal id As Guid, ByVal handle As IntPtr)
        Try
            Dim srv As Server = _server
            If srv IsNot Nothing AndAlso srv.ThumbnailNeeded(id) Then
                Dim bounds As Rectangle = Control.FromHandle(handle).Bounds
                Dim capture As New Bitmap(bounds.Width, bounds.Height)
                Dim g As Graphics = Graphics.FromImage(capture)
                g.CopyFromScreen(bounds.Location, Point.Empty, bounds.Size)
                g.Dispose()
                Dim thumbnail As New Bitmap(capture, 320, CInt(320 * bounds.Height / bounds.Width))
                capture.Dispose()
                Dim ms As New IO.MemoryStream
                Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                bf.Serialize(ms, thumbnail)
                thumbnail.Dispose()
                srv.UpdateThumbnail(id, myPlayer.Player, ms.ToArray)
            End If
        Catch ex As Exception
            myLogging.LogEvent("Failed to send thumbnail: " & ex.Message, EventLogEntryType.Error)
        Finally
            myViewer.ScreenCaptureDone()
        End Try
    End Sub
End Class
