''' <summary>
''' The server's shared state: the connection tables, the alive timestamps and ticker texts, the
''' paths resolved at start, and the start itself (Sub Main of server.exe).
''' </summary>
Public Module ModServer

    ''' <summary>
    ''' The server's own connection ID. LoggedOn accepts it, so it must never stay Guid.Empty.
    ''' </summary>
    Public _SystemGuid As Guid
    Public _playerapplications As New Hashtable
    Public _schedulerapplications As New Hashtable
    Public _sdkapplications As New Hashtable
    Public _alivetimestamps As New Hashtable
    Public _tickertexts As New Hashtable
    Public _EnvironmentVariable_ExecutingAssemblyLocation As String
    Public _EnvironmentVariable_LogFolder As String
    Public _EnvironmentVariable_SystemDatabase As String
    Public _EnvironmentVariable_UsageDatabase As String

    ''' <summary>
    ''' Publishes one Server at tcp://host:port/Connect and runs until the process is stopped. The
    ''' port is ServerPortNumber from the same settings file the licence dialog reads, else 8000.
    ''' </summary>
    Public Sub Main()
        _SystemGuid = Guid.NewGuid

        Dim iPort As Integer = Val(GetConfigFileSetting(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData)) & "\" & ccProgramFullGroupName & ".xml", "ServerPortNumber"))
        If iPort = 0 Then
            iPort = 8000
        End If

        Dim provider As New Runtime.Remoting.Channels.BinaryServerFormatterSinkProvider
        provider.TypeFilterLevel = Runtime.Serialization.Formatters.TypeFilterLevel.Full
        Dim props As New Hashtable
        props("port") = iPort
        Runtime.Remoting.RemotingServices.Marshal(New Server, "Connect")
        Runtime.Remoting.Channels.ChannelServices.RegisterChannel(New Runtime.Remoting.Channels.Tcp.TcpChannel(props, New Runtime.Remoting.Channels.BinaryClientFormatterSinkProvider, provider), False)
        LogDebug("Server published at tcp://localhost:" & iPort & "/Connect")

        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
