''' <summary>
''' One Server for the whole test run, started as server.exe's Main starts it (a new system Guid,
''' published at tcp://localhost:PORT/Connect) on fresh copies of database.mdb and usage.mdb beside
''' server.exe, with the licence state set behind the check by the test itself.
''' </summary>
Public Class ServerFixture
    Implements IDisposable

    Public ReadOnly Port As Integer
    Public ReadOnly Server As Server
    Public ReadOnly Folder As String = Path.GetDirectoryName(GetType(Server).Assembly.Location)

    Public Sub New()
        For Each db As String In {"database.mdb", "usage.mdb"}
            File.Copy(Path.Combine(Folder, "pristine", db), Path.Combine(Folder, db), True)
        Next
        ModServer._SystemGuid = Guid.NewGuid
        Port = FreePort()
        Dim provider As New BinaryServerFormatterSinkProvider With {.TypeFilterLevel = TypeFilterLevel.Full}
        Dim props As New Hashtable From {{"port", Port}}
        ChannelServices.RegisterChannel(New TcpChannel(props, New BinaryClientFormatterSinkProvider, provider), False)
        Server = New Server
        RemotingServices.Marshal(Server, "Connect")
        SetLicence(Server, 100, Date.MaxValue)
    End Sub

    ''' <summary>The remote server as a client sees it.</summary>
    Public Function Client() As IServer
        Return CType(Activator.GetObject(GetType(Server), "tcp://localhost:" & Port & "/Connect"), IServer)
    End Function

    ''' <summary>A passive scheduler connected with the stored (empty) authentication string.</summary>
    Public Function ConnectScheduler(name As String) As Guid
        Return Client().Connect("*", name, False, CType(Nothing, ISchedulerApplication), "", New Hashtable)
    End Function

    ''' <summary>What a passive client finds queued for it (GetNotifications), never Nothing.</summary>
    Public Function Drain(id As Guid) As List(Of Object)
        Dim queued As ArrayList = Client().GetNotifications(id)
        Return If(queued Is Nothing, New List(Of Object), queued.Cast(Of Object).ToList)
    End Function

    ''' <summary>
    ''' Starts this process's player as Player.exe does: the settings file names the player
    ''' (PlayerComputerName), frmMain's ConnectionSettings sets myServer's fields, and myServer.Start
    ''' connects to this Server.
    ''' </summary>
    Public Sub StartPlayer(name As String, active As Boolean, Optional auth As String = "")
        File.WriteAllText(modVars._configfile, "<?xml version=""1.0"" encoding=""utf-8""?><configuration><appSettings><add key=""PlayerComputerName"" value=""" & name & """ /></appSettings></configuration>")
        modVars.myServer.ServerComputerName = "127.0.0.1"
        modVars.myServer.ServerPortNumber = Port
        modVars.myServer.ServerAuthenticationString = auth
        modVars.myServer.ServerActiveConnection = active
        modVars.myServer.Start()
    End Sub

    ''' <summary>Runs one pass of a server timer (its Elapsed handler) at once.</summary>
    Public Sub RunTimer(name As String)
        GetType(Server).GetMethod("_" & name & "_Elapsed", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Server, {Nothing, Nothing})
    End Sub

    ''' <summary>A query on the server's database, through the server's own data access.</summary>
    Public Function Query(sql As String) As DataTable
        Return CType(GetType(Server).Assembly.GetType("ValneRio.IPoint.Database").GetMethod("GetDataText").Invoke(Nothing, {Server._DatabaseConnstr, "query", sql}), DataTable)
    End Function

    ''' <summary>Sets the server's licence state, as only a test may.</summary>
    Public Shared Sub SetLicence(srv As Server, capacity As Double, validUntil As Date)
        Dim lic As Object = GetType(Server).GetField("_licenseinfo", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(srv)
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        lic.GetType.GetField("_Capacity", flags).SetValue(lic, capacity)
        lic.GetType.GetField("_LicenseValidUntil", flags).SetValue(lic, validUntil)
    End Sub

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim p As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RemotingServices.Disconnect(Server)
    End Sub
End Class

''' <summary>
''' The tests of the fixture's Server. They run alone: the viewer's tests take the screen and the
''' pointer, and Player.exe is driven with xdotool.
''' </summary>
<CollectionDefinition("server", DisableParallelization:=True)>
Public Class ServerCollection
    Implements ICollectionFixture(Of ServerFixture)
End Class
