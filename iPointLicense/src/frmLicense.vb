' Runs the license dialog as a one-shot form. On load it finds the server executable's version and
' the Access database, and reads the stored scheduler, player and data-point keys from tbllicenses
' into the licensing library. It then shows the subscriptions dialog, writes the keys the library
' holds afterwards back to the table, and restarts the server service. TouchServer runs after the
' database file is found and before the table is read. Any failure ends in a message box, and the
' form closes when loading finishes.
Imports System.Data.OleDb
Imports System.IO

Public Class frmLicense

    ''' <summary>
    ''' All work happens during Load, and the Finally block closes the form, so it never stays open
    ''' as a window of its own.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim PPLIB As New ValneRio.Library.Application
        Dim pc As String = "IP20"
        Dim LanguageCode As String = "EN"
        Dim ServiceKey As String
        Dim ConnectionString As String
        Dim assem As System.Reflection.Assembly
        Dim AsmPath As String
        Dim AsmVers As FileVersionInfo = Nothing

        Try

            ' The version comes from server.exe next to this executable, falling back to
            ' PowerSignServer.exe; if neither exists, AsmVers stays Nothing and ProductVersion is
            ' not set below.
            assem = System.Reflection.Assembly.GetExecutingAssembly
            AsmPath = Path.GetDirectoryName(assem.Location) & "\server.exe"
            If (File.Exists(AsmPath)) Then
                AsmVers = FileVersionInfo.GetVersionInfo(AsmPath)
            Else
                AsmPath = Path.GetDirectoryName(assem.Location) & "\PowerSignServer.exe"
                If (File.Exists(AsmPath)) Then
                    AsmVers = FileVersionInfo.GetVersionInfo(AsmPath)
                End If
            End If
            ' Resolve database location
            ServiceKey = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\ValneRio"
            ' With the shown ccProgramName the default path is
            ' CommonApplicationData\ValneRio\iPoint Enterprise Edition\database.mdb.
            If ccProgramName <> "" Then
                ServiceKey &= "\iPoint Enterprise Edition"
            End If
            ServiceKey &= "\database.mdb"


            ' Use the location of the application for the database if site.xml and database.mdb exist in that location
            ModServer._EnvironmentVariable_ExecutingAssemblyLocation = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

            ' Both files must exist beside the executable for the local database to be used; a
            ' database.mdb alone there is ignored.
            If File.Exists(ModServer._EnvironmentVariable_ExecutingAssemblyLocation & "\site.xml") AndAlso File.Exists(ModServer._EnvironmentVariable_ExecutingAssemblyLocation & "\database.mdb") Then
                ServiceKey = ModServer._EnvironmentVariable_ExecutingAssemblyLocation & "\database.mdb"
            End If

            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & ServiceKey & ";"
            ' A missing file goes to the outer Catch, which reports the path, and the table is
            ' never touched.
            If (Not File.Exists(ServiceKey)) Then
                Throw New Exception("Could not locate database " & ServiceKey)
            End If

            Dim Lics As New clsLicense
            Me.TouchServer()

            Dim Cnct As New OleDbConnection(ConnectionString)
            Dim Cmnd As New OleDbCommand
            Dim Adp As New OleDbDataAdapter
            Dim CB As New OleDbCommandBuilder
            Dim DTab As New DataTable

            ' Only the first row of tbllicenses is used. The command builder derives the INSERT
            ' and UPDATE commands from this SELECT, quoting names in brackets, and can only build
            ' the UPDATE if the table has a primary key.
            Cmnd.CommandText = "select * from tbllicenses"
            Cmnd.Connection = Cnct
            Adp = New OleDbDataAdapter(Cmnd)
            CB = New OleDbCommandBuilder(Adp)
            CB.QuotePrefix = "["
            CB.QuoteSuffix = "]"
            DTab = New DataTable
            Adp.Fill(DTab)
            Dim sSchKey As String = ""
            Dim sPlyKey As String = ""
            Dim sDtaPntKey As String = ""
            If DTab.Rows.Count > 0 Then
                ' Concatenating with an empty string turns DBNull columns into empty strings, so
                ' the length checks below also handle null keys.
                sSchKey = DTab.Rows(0).Item("SchedulerKey") & ""
                sPlyKey = DTab.Rows(0).Item("PlayerKey") & ""
                sDtaPntKey = DTab.Rows(0).Item("DataPointKey") & ""
            End If


            With PPLIB.Licensing
                .password = "YOUR_LICENSING_PASSWORD"
                .ProductCode = pc
                .ProductName = ccProgramGroupName
                If Not (AsmVers Is Nothing) Then
                    .ProductVersion = AsmVers.ProductVersion
                End If
                .Language = LanguageCode

                ' Empty stored keys are not passed on, so the library keeps its own values for
                ' them.
                If sSchKey.Length > 0 Then
                    .IPointSchedulersKey = sSchKey
                End If
                If sPlyKey.Length > 0 Then
                    .IPointPlayersKey = sPlyKey
                End If
                If sDtaPntKey.Length > 0 Then
                    .IPointDataPointKey = sDtaPntKey
                End If

                Dim sPath As String = System.Reflection.Assembly.GetExecutingAssembly.Location
                sPath = System.IO.Path.GetDirectoryName(sPath) & "\icon.ico"

                If System.IO.File.Exists(sPath) Then
                    .SplashIcon = sPath
                End If
            End With

            If ccProgramGroupName <> "iPoint" Then
                Dim sAbout As String = System.IO.Path.GetDirectoryName(assem.Location) & "\about.bmp"

                If File.Exists(sAbout) Then
                End If
            End If

            PPLIB.Licensing.ProductCode = pc
            If Not (AsmVers Is Nothing) Then
                PPLIB.Licensing.ProductVersion = AsmVers.ProductVersion
            End If

            ' The dialog is placed over the form's bounds. Keys are read back from PPLIB.Licensing
            ' only after it returns, so this call must stay before the write-back.
            PPLIB.Licensing.ShowAboutSubscriptions(Me.Left, Me.Top, Me.Width, Me.Height, LanguageCode, PPLIB.OEMProductName, PPLIB.OEMProductLongName, PPLIB.OEMAboutImage, False, False, False, False, My.Application.Info.Copyright)

            ' pc is the local "IP20" set at the top, so this branch runs on every load that gets
            ' this far.
            If pc = "IP20" Then
                ' The existing first row is updated, or a row is added when the table was empty,
                ' before Update sends the change.
                If DTab.Rows.Count > 0 Then
                    DTab.Rows(0).Item("SchedulerKey") = PPLIB.Licensing.IPointSchedulersKey & ""
                    DTab.Rows(0).Item("PlayerKey") = PPLIB.Licensing.IPointPlayersKey & ""
                    DTab.Rows(0).Item("DataPointKey") = PPLIB.Licensing.IPointDataPointKey & ""
                Else
                    Dim DRw As DataRow = DTab.NewRow
                    DRw.Item("SchedulerKey") = PPLIB.Licensing.IPointSchedulersKey & ""
                    DRw.Item("PlayerKey") = PPLIB.Licensing.IPointPlayersKey & ""
                    DRw.Item("DataPointKey") = PPLIB.Licensing.IPointDataPointKey & ""
                    DTab.Rows.Add(DRw)
                End If
                Adp.Update(DTab)
                Dim lcs As New clsLicense
                Dim CapacityScheduler As Double = PPLIB.Licensing.iPointCapacity
                ' Stops a running service and waits up to 30 seconds, then starts it and waits up
                ' to 30 seconds. A timeout or any other failure only shows an information message,
                ' because the keys are already saved.
                Dim sc As New System.ServiceProcess.ServiceController(ccServiceName)
                Try
                    If (sc.Status = ServiceProcess.ServiceControllerStatus.Running) Then

                        sc.Stop()
                        sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 30))

                    End If
                    sc.Start()
                    sc.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, New TimeSpan(0, 0, 30))

                Catch ex As Exception
                    MsgBox("Could not automatically restart service " & ccServiceName & ". A manual restart of this service is required if there were some changes on the license configuration! ", MsgBoxStyle.Information, ccProgramName)
                End Try
            End If

        Catch ex As Exception
            MsgBox("Error occured: " & ex.Message, MsgBoxStyle.Critical, ccProgramName)
        Finally
            Me.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Builds a remoting proxy to the iPoint server on localhost, using the port from the program's
    ''' XML settings file.
    ''' </summary>
    Private Sub TouchServer()
        Dim sIPointServerAddress As String = "localhost"
        Dim iIPointPort As Integer = "8000"
        ' The settings file is ccProgramName.xml, two directory levels above the all-users
        ' application data folder. GetConfigFileSetting creates the file if it is missing and
        ' returns Nothing when ServerPortNumber is absent.
        Dim sIPointPort As String = GetConfigFileSetting(Path.GetDirectoryName(Path.GetDirectoryName(My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData)) & "\" & ccProgramName & ".xml", "ServerPortNumber")

        ' A Nothing setting converts to 0 and falls back to 8000. A non-numeric value throws, and
        ' the exception reaches the Catch in Form1_Load.
        iIPointPort = sIPointPort
        If iIPointPort = 0 Then
            iIPointPort = 8000
        End If

        ' A TCP channel is registered only when the process has none, because registering a second
        ' channel with the same name throws.
        If System.Runtime.Remoting.Channels.ChannelServices.RegisteredChannels.Length = 0 Then
            System.Runtime.Remoting.Channels.ChannelServices.RegisterChannel(New System.Runtime.Remoting.Channels.Tcp.TcpChannel(0), False)
        End If

        Dim sURI As String = "tcp://" & sIPointServerAddress & ":" & iIPointPort & "/Connect"

        ' Activator.GetObject only creates a proxy for the URI; the server is not contacted until
        ' a member is called.
        Dim IPointServer As ValneRio.IPoint.IServer = CType(System.Activator.GetObject(GetType(ValneRio.IPoint.Server), sURI), ValneRio.IPoint.IServer)
    End Sub

End Class
