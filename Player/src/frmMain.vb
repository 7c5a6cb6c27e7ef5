' Runs the program as a hidden tray form that reads its connection settings, starts myServer, and
' starts or stops a viewer on request. Load must run first: it sets the shared _configfile path
' and stores the form in _mainform and myNotify. It also ends other copies of the same program,
' clears numbered temp folders, reads the settings and installs a global keyboard hook. After
' that, every write in the config file's folder reaches fswSettings_Changed and then
' CheckStartScreenSaver. There, the ScreenSaverActive key starts the viewer on a new STA thread
' and the ServerSettings key opens the settings dialog. The Escape key or the Stop menu item stops
' the viewer, and closing the form undoes the hook, the taskbar state and the tray icon.
Imports System.Drawing
Imports Hook
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Threading

Public Class frmMain
    ''' <summary>
    ''' Declared WithEvents so that the Changed handler attaches to whatever watcher Load assigns
    ''' here. The same object is also the lock that makes Changed events run one at a time.
    ''' </summary>
    Private WithEvents fswSettings As IO.FileSystemWatcher
    ''' <summary>
    ''' Holds the most recently started viewer thread. Each Start call replaces it, and
    ''' CheckStartScreenSaver joins the one that the call just before it created.
    ''' </summary>
    Dim _viewerThread As Threading.Thread
    ''' <summary>
    ''' Stays Nothing until Load reaches InstallHooks, so the close handler tests it before removing
    ''' the hooks.
    ''' </summary>
    Private WithEvents globalHooks As Hook.Hook

    '--------------------------------------------------------------------------------
    Private Sub frmMain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
    '--------------------------------------------------------------------------------
        On Error Resume Next

        ' With On Error Resume Next above, each cleanup step still runs when an earlier one
        ' throws, for example after a Load that stopped part way.
        myServer.Stop()

        ' Is Nothing when Load failed before the hook was created.
        If Not globalHooks Is Nothing Then
            globalHooks.RemoveHooks()
        End If

        ' The taskbar is shown again only when myPlayer records that it was hidden.
        If myPlayer.TaskbarWasHidden Then
            myUI.ShowTaskBar()
        End If

        ' DisableNormalScreenSaver(False) is called only when the program is not in screen saver
        ' mode.
        If Not myPlayer.ScreenSaverMode Then
            myUI.DisableNormalScreenSaver(False)
        End If

        ' The icon is hidden before the NotifyIcon is disposed, so it leaves the notification
        ' area. DoEvents then lets the pending window messages run before the form goes away.
        NotifyIcon1.Icon.Dispose()
        NotifyIcon1.Icon = Nothing
        NotifyIcon1.Visible = False
        NotifyIcon1.Dispose()
        NotifyIcon1 = Nothing
        Application.DoEvents()
    End Sub

    '--------------------------------------------------------------------------------
    Private Sub frmMain_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
    '--------------------------------------------------------------------------------
        Try

            ' Exceptions on the UI thread are routed to a new ThreadExceptionHandler instance
            ' instead of the default dialog.
            AddHandler Application.ThreadException,
                New ThreadExceptionEventHandler(AddressOf (New ThreadExceptionHandler).Application_ThreadException)

            ' fswSettings has no SynchronizingObject, so its Changed handler and the settings
            ' dialog it opens run on a thread-pool thread and touch controls from there. With this
            ' check on, those accesses would throw InvalidOperationException.
            CheckForIllegalCrossThreadCalls = False

            ' Reading Handle forces the window handle to be created. Me.Invoke in
            ' CheckStartScreenSaver, called from watcher threads, needs that handle to marshal the
            ' call.
            _mainform = Me
            _mainformhandle = Me.Handle

            ' The data folder has the form Root\Company\Product\Version, so the two
            ' GetDirectoryName calls leave Root\Company. The file is then
            ' Root\Company\<ccProgramName>.xml.
            _configfile = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData)), ccProgramName & ".xml")
            Me.Text = ccProgramName
            NotifyIcon1.Text = ccProgramName

            ' Looks for icon.ico next to the executable. When it is missing, the form and tray
            ' keep their default icons and no error is raised.
            Dim iconPath As String = Reflection.Assembly.GetExecutingAssembly.Location
            iconPath = IO.Path.GetDirectoryName(iconPath)
            iconPath = iconPath & "\icon.ico"
            If IO.File.Exists(iconPath) Then
                Icon = New Icon(iconPath)
                NotifyIcon1.Icon = Icon
            End If

            ' Shares the tray icon through myNotify.
            myNotify = NotifyIcon1

            SetNotifyIconText()

            Application.EnableVisualStyles()

            Try
                ' A failure while ending other copies is ignored, so startup continues.
                KillPreviousInstances()
            Catch ex As Exception

            End Try

            myUI.DeleteDPICode()

            ' start screen output layer
            myPlayer.ScreenSaverMode = False
            ' Watches the whole folder of the config file, raising events only on last-write
            ' changes. The Changed handler keeps only events for the config file itself.
            fswSettings = New IO.FileSystemWatcher(IO.Path.GetDirectoryName(_configfile))
            fswSettings.EnableRaisingEvents = True
            fswSettings.IncludeSubdirectories = False
            fswSettings.NotifyFilter = IO.NotifyFilters.LastWrite
            ' ScreenSaverMode was just set to False, so the only dialog ConnectionSettings can
            ' open here is the one for a missing server name.
            Call ConnectionSettings()
            ' Started after ConnectionSettings, so the server already has the name, port and
            ' credentials read from the file.
            myServer.Start()
            Me.Refresh()
            Me.BringToFront()
            Try
                ' Deletes only subfolders with numeric names: a folder "12" goes to
                ' DeletePlaylistFolder as 12.0, and "abc" is skipped. Any failure skips the rest
                ' of the cleanup.
                Dim targetdir As String = myIO.TempFolder & "\" & ccProgramCompany & "\"
                myLogging.LogDebug("Temp folder = " + targetdir)
                If IO.Directory.Exists(targetdir) Then
                    Dim tmpFolder As New IO.DirectoryInfo(targetdir)
                    For Each playlistFolder In tmpFolder.GetDirectories()
                        If IsNumeric(playlistFolder.Name) Then
                            myLogging.LogDebug("Deleting folder (c1): " + playlistFolder.Name)
                            myIO.DeletePlaylistFolder(CDbl(playlistFolder.Name))
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try

            ' Appending "" turns a missing value into "". The balloon therefore shows on the first
            ' start, and the flag is saved as "1" before it is shown.
            Dim startWarningGiven As String = myLogging.GetConfigFileSetting(_configfile, "StartWarningGiven") & ""
            If startWarningGiven = "" Or startWarningGiven = "0" Then
                myLogging.SaveConfigFileSetting(_configfile, "StartWarningGiven", "1")
                Dim balloonText As String = ccProgramName & " started."
                Beep()
                NotifyIcon1.ShowBalloonTip(30000, ccProgramName, balloonText, ToolTipIcon.Info)
                ' Pauses the UI thread for 5 seconds while the balloon is up.
                Thread.Sleep(5000)
            End If

            ' The hook is installed last. Its KeyDown event drives the Escape handling, and the
            ' close handler removes it.
            globalHooks = New Hook.Hook
            globalHooks.InstallHooks()

            Try
                ' A failure while showing the taskbar is ignored.
                myUI.ShowTaskBar()
            Catch ex As Exception

            End Try

        Catch ex As Exception
            ' Any other startup error lands here, and the rest of Load is skipped. The server or
            ' hook may then never start.
            MsgBox("Start up error: " & ex.Message, vbOKOnly + vbExclamation, ccProgramName)
        End Try
    End Sub

    '--------------------------------------------------------------------------------
    Public Function IsComponentInstalled(ByVal ProgId As Object) As Boolean
    '--------------------------------------------------------------------------------
        On Error Resume Next
        ' Success is judged only by Err.Number after trying to create the COM object for ProgId.
        ' The object created is dropped at once.
        CreateObject(ProgId)
        If Err.Number = 0 Then
            IsComponentInstalled = True
        Else
            IsComponentInstalled = False
        End If
    End Function

    '--------------------------------------------------------------------------------
    <DebuggerNonUserCode()>
    Private Sub KillPreviousInstances()
    '--------------------------------------------------------------------------------
        Try
            ' Another process counts as a copy when ProgramFileName gives the same path as for
            ' this one. Each copy is first asked to close through CloseMainWindow and given up to
            ' 10 seconds, then killed if it is still running. Every MainModule read in the log
            ' lines can throw, and the nested Catch blocks let the loop go on to the next process.
            Dim thisProcess As Process = Process.GetCurrentProcess()
            For Each otherProcess As Process In Process.GetProcesses()
                If thisProcess.Id <> otherProcess.Id Then
                    Try
                        ' Only copies started from the same full program path count, so copies
                        ' in other folders keep running. Processes that cannot be inspected, such
                        ' as other users' processes, throw here, and the Catch below skips them.
                        If ProgramFileName(thisProcess) = ProgramFileName(otherProcess) Then
                            myLogging.LogDebug("Process " & otherProcess.MainModule.FileName & " " & otherProcess.Id & " found")
                            If Not otherProcess.HasExited Then
                                myLogging.LogDebug("Killing process " & otherProcess.MainModule.FileName)
                                Try
                                    ' Only posts a close request to the copy's main window.
                                    ' WaitForExit(10000) then waits up to 10 seconds for it to
                                    ' end.
                                    otherProcess.CloseMainWindow()
                                    myLogging.LogDebug("Killing process A " & otherProcess.MainModule.FileName)
                                    otherProcess.WaitForExit(10000)
                                    myLogging.LogDebug("Killing process B " & otherProcess.MainModule.FileName)
                                Catch ex As Exception
                                    myLogging.LogDebug("Killing process C " & otherProcess.MainModule.FileName)
                                End Try
                                Try
                                    myLogging.LogDebug("Killing process D " & otherProcess.MainModule.FileName)
                                    If Not otherProcess.HasExited Then
                                        myLogging.LogDebug("Killing process E " & otherProcess.MainModule.FileName)
                                        ' Runs only when the polite close did not end the copy
                                        ' within the wait.
                                        otherProcess.Kill()
                                    End If
                                    myLogging.LogDebug("Killing process F " & otherProcess.MainModule.FileName)
                                Catch ex As Exception
                                    myLogging.LogDebug("Killing process G " & otherProcess.MainModule.FileName)
                                End Try
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    '--------------------------------------------------------------------------------
    ''' <summary>
    ''' The full path of the program a process runs. Under Mono, MainModule is the Mono runtime for
    ''' every program: there the program is the .exe named on the process's command line, with the
    ''' full path of the mapped file of that name.
    ''' </summary>
    Private Function ProgramFileName(ByVal p As Process) As String
    '--------------------------------------------------------------------------------
        If Type.GetType("Mono.Runtime") Is Nothing Then Return p.MainModule.FileName
        ' /proc/<pid>/cmdline holds the arguments separated by NUL characters. For
        ' "mono\0/opt/app/Player.exe\0", the first argument ending in .exe (any case) is
        ' "/opt/app/Player.exe".
        Dim exe As String = Array.Find(IO.File.ReadAllText("/proc/" & p.Id & "/cmdline").Split(Chr(0)), Function(a) a.EndsWith(".exe", StringComparison.OrdinalIgnoreCase))
        ' When no argument ends in .exe, the process's MainModule path is used instead.
        If exe Is Nothing Then Return p.MainModule.FileName
        ' A maps line ends with the path of the mapped file, as in "<range> r--p <offset> <dev>
        ' <inode> /opt/app/Player.exe". The text from the first "/" is that full path. When no
        ' line matches, mapped is Nothing, Substring throws, and KillPreviousInstances skips the
        ' process.
        Dim mapped As String = Array.Find(IO.File.ReadAllLines("/proc/" & p.Id & "/maps"), Function(l) l.EndsWith("/" & IO.Path.GetFileName(exe)))
        Return mapped.Substring(mapped.IndexOf("/"c))
    End Function

    '--------------------------------------------------------------------------------
    Private Sub ConnectionSettings()
    '--------------------------------------------------------------------------------
        Const ActiveConnectionYes As Boolean = True
        ' One dialog instance is shared by both blocks below, so it may be shown twice in one
        ' call.
        Dim dlgNew As New frmSettings
        myServer.ServerComputerName = myLogging.GetConfigFileSetting(_configfile, "ServerComputerName")
        myServer.ServerPortNumber = CInt(myLogging.GetConfigFileSetting(_configfile, "ServerPortNumber"))
        myServer.ServerPublicMachineName = myLogging.GetConfigFileSetting(_configfile, "PublicMachineName") & ""
        myServer.ServerAuthenticationString = myLogging.GetConfigFileSetting(_configfile, "ServerAuthenticationString") & ""
        ' A port read as 0 becomes 8000.
        If myServer.ServerPortNumber = 0 Then
            myServer.ServerPortNumber = 8000
        End If
        ' "1" or a missing value means an active connection and "0" means none. Any other value
        ' leaves ServerActiveConnection as it was.
        Dim activeSetting As String = myLogging.GetConfigFileSetting(_configfile, "ServerActiveConnection") & ""
        If activeSetting = "1" Or activeSetting = "" Then
            myServer.ServerActiveConnection = True
        ElseIf activeSetting = "0" Then
            myServer.ServerActiveConnection = False
        End If
        ' Because a port of 0 was already replaced by 8000, it is in practice an empty
        ' ServerComputerName that opens the dialog here.
        If myServer.ServerComputerName = "" Or myServer.ServerPortNumber = 0 Then
            dlgNew.ServerComputerName = myServer.ServerComputerName
            dlgNew.ServerPortNumber = myServer.ServerPortNumber
            dlgNew.ServerAuthenticationString = myServer.ServerAuthenticationString
            dlgNew.ActiveConnection = myServer.ServerActiveConnection
            If myServer.ServerComputerName = "" Or myServer.ServerPortNumber = 0 Then
                ' On Cancel nothing is saved, and the server starts with the values as read.
                If dlgNew.ShowDialog() = DialogResult.OK Then
                    myServer.ServerComputerName = dlgNew.ServerComputerName
                    myServer.ServerPortNumber = dlgNew.ServerPortNumber
                    myServer.ServerAuthenticationString = dlgNew.ServerAuthenticationString
                    myServer.ServerActiveConnection = dlgNew.ActiveConnection
                    myLogging.SaveConfigFileSetting(_configfile, "ServerComputerName", myServer.ServerComputerName)
                    myLogging.SaveConfigFileSetting(_configfile, "ServerPortNumber", CStr(myServer.ServerPortNumber))
                    myLogging.SaveConfigFileSetting(_configfile, "ServerAuthenticationString", myServer.ServerAuthenticationString)
                    ' Saves "1" or "0", the same encoding that the read above expects.
                    Select Case myServer.ServerActiveConnection
                        Case ActiveConnectionYes
                            myLogging.SaveConfigFileSetting(_configfile, "ServerActiveConnection", "1")
                        Case Else
                            myLogging.SaveConfigFileSetting(_configfile, "ServerActiveConnection", "0")
                    End Select
                End If
            End If
        End If

        ' Opens the dialog whatever the values are, but only in screen saver mode. From Load this
        ' block is skipped because the mode was set to False.
        If myPlayer.ScreenSaverMode Then
            dlgNew.ServerComputerName = myServer.ServerComputerName
            dlgNew.ServerPortNumber = myServer.ServerPortNumber
            dlgNew.ServerAuthenticationString = myServer.ServerAuthenticationString
            dlgNew.ActiveConnection = myServer.ServerActiveConnection

            If dlgNew.ShowDialog() = DialogResult.OK Then

                myServer.ServerComputerName = dlgNew.ServerComputerName
                myServer.ServerPortNumber = dlgNew.ServerPortNumber
                myServer.ServerAuthenticationString = dlgNew.ServerAuthenticationString
                myServer.ServerActiveConnection = dlgNew.ActiveConnection
                myLogging.SaveConfigFileSetting(_configfile, "ServerComputerName", myServer.ServerComputerName)
                myLogging.SaveConfigFileSetting(_configfile, "ServerPortNumber", CStr(myServer.ServerPortNumber))
                myLogging.SaveConfigFileSetting(_configfile, "ServerAuthenticationString", myServer.ServerAuthenticationString)
                Select Case myServer.ServerActiveConnection
                    Case ActiveConnectionYes
                        myLogging.SaveConfigFileSetting(_configfile, "ServerActiveConnection", "1")
                    Case Else
                        myLogging.SaveConfigFileSetting(_configfile, "ServerActiveConnection", "0")
                End Select
            End If

        End If

        ' Updates the tray text after the settings may have changed.
        SetNotifyIconText()
    End Sub

    '--------------------------------------------------------------------------------
    Private Sub SettingsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SettingsToolStripMenuItem.Click
    '--------------------------------------------------------------------------------
        Const ActiveConnectionYes As Boolean = True
        ' Errors are ignored so that a failing save cannot escape the menu click. The same handler
        ' is also called through Invoke from CheckStartScreenSaver.
        On Error Resume Next
        Dim dlgNew As New frmSettings
        dlgNew.ServerComputerName = myServer.ServerComputerName
        dlgNew.ServerPortNumber = myServer.ServerPortNumber
        dlgNew.ServerAuthenticationString = myServer.ServerAuthenticationString
        dlgNew.ActiveConnection = myServer.ServerActiveConnection

        If dlgNew.ShowDialog() = DialogResult.OK Then

            myServer.ServerComputerName = dlgNew.ServerComputerName
            myServer.ServerPortNumber = dlgNew.ServerPortNumber
            myServer.ServerAuthenticationString = dlgNew.ServerAuthenticationString
            myServer.ServerActiveConnection = dlgNew.ActiveConnection
            myLogging.SaveConfigFileSetting(_configfile, "ServerComputerName", myServer.ServerComputerName)
            myLogging.SaveConfigFileSetting(_configfile, "ServerPortNumber", CStr(myServer.ServerPortNumber))
            myLogging.SaveConfigFileSetting(_configfile, "ServerAuthenticationString", myServer.ServerAuthenticationString)
            Select Case myServer.ServerActiveConnection
                Case ActiveConnectionYes
                    myLogging.SaveConfigFileSetting(_configfile, "ServerActiveConnection", "1")
                Case Else
                    myLogging.SaveConfigFileSetting(_configfile, "ServerActiveConnection", "0")
            End Select
            myLogging.LogDebug("Stopping due to SettingsToolStripMenuItem_Click")
            ' Runs only after OK, so that the connection can pick up the new values. Cancel leaves
            ' the connection untouched.
            myServer.StopServerConnection()
        End If

        SetNotifyIconText()
    End Sub

    '--------------------------------------------------------------------------------
    ' used to exit.
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
    '--------------------------------------------------------------------------------
        On Error Resume Next
        ' Sets the viewer's DialogResult before closing this form. The close then runs the
        ' FormClosing cleanup.
        If Not myViewer Is Nothing Then
            myLogging.LogDebug("Stopping viewer ExitToolStripMenuItem_Click ")
            myViewer.DialogResult = DialogResult.OK
        End If
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    '--------------------------------------------------------------------------------
    Private Sub ContextMenuStrip1_Opening(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening
    '--------------------------------------------------------------------------------
        If myServer.Connected = True Then
            ' While connected, Start and Stop are always opposite: with no viewer yet Start is on,
            ' otherwise Start follows whether the viewer is running. Without a connection both are
            ' off.
            If myViewer Is Nothing Then
                StartToolStripMenuItem.Enabled = True
                StopToolStripMenuItem.Enabled = Not StartToolStripMenuItem.Enabled
            Else
                StartToolStripMenuItem.Enabled = Not myViewer.Running
                StopToolStripMenuItem.Enabled = Not StartToolStripMenuItem.Enabled
            End If
        Else
            StartToolStripMenuItem.Enabled = False
            StopToolStripMenuItem.Enabled = False
        End If
    End Sub

    '--------------------------------------------------------------------------------
    Public Sub UpdateNotifyMenu()
    '--------------------------------------------------------------------------------
        SetNotifyIconText()
    End Sub

    '--------------------------------------------------------------------------------
    Private Sub fswSettings_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles fswSettings.Changed
    '--------------------------------------------------------------------------------
        ' Under Mono the watcher raises the changes of one save at once, on several threads: they
        ' are taken one after another, as CheckStartScreenSaver's FlagBusy expects.
        SyncLock fswSettings
            ' Compares paths without regard to case, so writes to other files in the folder are
            ' ignored.
            If e.FullPath.ToLower = _configfile.ToLower Then
                CheckStartScreenSaver(True)
            End If
        End SyncLock
    End Sub

    '--------------------------------------------------------------------------------
    Private Sub globalHooks_KeyDown(sender As Object, e As KeyEventArgs) Handles globalHooks.KeyDown
    '--------------------------------------------------------------------------------
        If e.KeyCode = Keys.Escape Then
            ' Acts only on a viewer that is running and not already stopping. StopFromRemote is
            ' called before Stop(False), unlike the Stop menu path.
            If Not myViewer Is Nothing Then
                If myViewer.Running = True And myViewer.Stopping = False Then
                    myLogging.LogDebug("Stopping viewer ESC pressed ")
                    myViewer.StopFromRemote()
                    myViewer.Stop(False)
                End If
            End If
        End If
    End Sub

    '--------------------------------------------------------------------------------
    Private Sub frmMain_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
    '--------------------------------------------------------------------------------
    End Sub

    '--------------------------------------------------------------------------------
    Private Sub frmMain_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
    '--------------------------------------------------------------------------------
        On Error Resume Next
        ' Logs the new size. The On Error line keeps a logging failure out of the resize.
        If Not myLogging Is Nothing Then
            myLogging.LogDebug("frmMain_SizeChanged " & CStr(Me.Width) & " " & CStr(Me.Height))
        End If
    End Sub

    ' always hidden Form
    Public Sub StartToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartToolStripMenuItem.Click
        ' Each call starts a new thread in a single-threaded apartment, which Windows Forms UI
        ' needs, and keeps it in _viewerThread. The caller is then held for one second.
        _viewerThread = New Threading.Thread(AddressOf StartViewer)
        _viewerThread.ApartmentState = ApartmentState.STA
        _viewerThread.Start()
        Thread.Sleep(1000)
    End Sub

    '--------------------------------------------------------------------------------
    Private Sub StopToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StopToolStripMenuItem.Click
    '--------------------------------------------------------------------------------
        If Not myPlayer Is Nothing Then
            ' Stops only a viewer that is running and not already stopping, calling Stop(False)
            ' without StopFromRemote.
            myLogging.LogDebug("Stopping viewer StopToolStripMenuItem_Click ")
            If Not myViewer Is Nothing Then
                If myViewer.Running = True And myViewer.Stopping = False Then
                    myViewer.Stop(False)
                End If
            End If
        End If
    End Sub

    '--------------------------------------------------------------------------------
    ''' <summary>
    ''' Starts the screen saver.
    ''' </summary>
    ''' <param name="ByFileChanged">If true. called through a file changed event.</param>
    Public Sub CheckStartScreenSaver(ByVal ByFileChanged As Boolean)
    '--------------------------------------------------------------------------------
        Static FlagBusy As Boolean = False
        ' FlagBusy is a Static local, so it keeps its value between calls. Suppose call 1 reads
        ' "1": it sets the flag, starts the viewer and joins its thread. Call 2, from a second
        ' Changed event of the same save, waits on the SyncLock until then, finds the flag set,
        ' clears it and returns without reading anything. Call 3 runs normally.
        If FlagBusy = True Then
            FlagBusy = False
            Exit Sub
        End If

        ' A missing value or "0" skips the viewer start, and any other value starts it.
        Dim ScreenSaverActive As String = myLogging.GetConfigFileSetting(_configfile, "ScreenSaverActive") & ""
        If AdvancedLogging() Then
            myLogging.LogDebug("CheckStartScreenSaver " & ScreenSaverActive)
        End If

        myLogging.LogDebug("CheckStartScreenSaver " & _configfile)

        myLogging.LogDebug("CheckStartScreenSaver " & ScreenSaverActive)

        If ScreenSaverActive <> "" Then
            ' A viewer is started when none exists or when the existing one is not Running. A
            ' running viewer is left alone, but FlagBusy is still set.
            Dim viewerExists As Boolean = myViewer IsNot Nothing
            If ScreenSaverActive <> "0" Then

                FlagBusy = True

                myPlayer.ScreenSaverMode = True

                If viewerExists = False Then
                    ' As the Start menu command does, StartViewer runs on an STA thread of its own,
                    ' with the viewer's message loop; the calling thread, the watcher's when called
                    ' from fswSettings_Changed, waits for it to end.
                    StartToolStripMenuItem_Click(Nothing, Nothing)
                    ' Waits until the viewer thread ends, so the ServerSettings check below runs
                    ' only after the viewer has closed.
                    _viewerThread.Join()

                ElseIf Not myViewer Is Nothing Then
                    If myViewer.Running = False Then
                        StartToolStripMenuItem_Click(Nothing, Nothing)
                        _viewerThread.Join()
                    End If
                End If

            End If
        End If

        ' A value of "1" opens the settings dialog on the UI thread, and the key is then reset to
        ' "0". A later pass over the same file does not open the dialog again for the same
        ' request.
        Dim ServerSettings As String = myLogging.GetConfigFileSetting(_configfile, "ServerSettings") & ""
        If ServerSettings <> "" Then
            If ServerSettings = "1" Then
                ' The handler ignores its arguments, so Nothing is accepted. It runs on the tray
                ' form's thread, as from its menu, and returns when the dialog has closed.
                Me.Invoke(New EventHandler(AddressOf SettingsToolStripMenuItem_Click), Nothing, Nothing)
                myLogging.SaveConfigFileSetting(_configfile, "ServerSettings", "0")
            End If
        End If
    End Sub

End Class
