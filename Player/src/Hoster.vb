''' <summary>
''' Receives batches of server notification objects and routes each one, by its runtime type and its
''' Action, to an override that updates the local cache, flags the viewer's layers, or starts a
''' system command. Cache handlers replace any entry stored under the same DBID key and then set the
''' layer schedulers' TimerInterval to 100. System commands (reboot, shutdown, logoff, restart,
''' start, stop, viewer start and stop, folder sync) each run on a new thread built from a small
''' nested class, so Notifications returns without waiting for their sleeps and process launches.
''' Nearly every handler depends on the module-level objects myLogging, myViewer, myLocalDatabase,
''' myServer and myPlayer, and when myLogging is Nothing none of the threaded commands run at all.
''' </summary>
<System.Serializable()> Public Class Hoster
  Inherits IPoint.PlayerApplication
  ''' <summary>
  ''' Read once from modFunctions.MyEnvironmentMachineName when the object is built; PlayerName
  ''' returns this stored value and never reads it again.
  ''' </summary>
  Private _Name As String = modFunctions.MyEnvironmentMachineName

  ''' <summary>
  ''' Items are handled strictly in list order on the caller's thread, so an Added followed by a
  ''' Deleted for the same DBID in one batch leaves the entry removed. Handlers that start threads
  ''' return at once, which means the order in which their threaded work finishes is not tied to the
  ''' list order.
  ''' </summary>
  Public Sub Notifications(ByVal items As ArrayList)
    Try
      ' A Nothing or empty list does no work and raises no error.
      If items IsNot Nothing AndAlso items.Count > 0 Then
        For i As Integer = 0 To items.Count - 1
          Dim a As Object = items(i)
          ' Select Case True runs only the first Case whose TypeOf test is True, so each item
          ' reaches exactly one branch even if it matches more than one type.
          Select Case True
            Case TypeOf a Is Notifications.tAssignment
              With CType(a, ValneRio.IPoint.Notifications.tAssignment)
                ' An Action value other than Added, Changed or Deleted matches no Case and the
                ' item is dropped silently, without reaching the unhandled-class log.
                Select Case .Action
                  Case ValneRio.IPoint.Notifications.EventAction.Added
                    AssignmentAdded(.Assignment)
                  Case ValneRio.IPoint.Notifications.EventAction.Changed
                    AssignmentChanged(.Assignment)
                  Case ValneRio.IPoint.Notifications.EventAction.Deleted
                    AssignmentDeleted(.Assignment)
                End Select
              End With
            Case TypeOf a Is Notifications.tLogServerMessage
              With CType(a, ValneRio.IPoint.Notifications.tLogServerMessage)
                LogServerMessage(.Message)
              End With
            ' These empty branches, together with the ones for tIsAlive, tPlayerPlaylistInfo and
            ' tPlayerThumbnail, accept those types without action and keep them out of Case Else,
            ' so they are never logged as unhandled.
            Case TypeOf a Is Notifications.tLogPlayerMessage
            Case TypeOf a Is Notifications.tServerSettingEvent
              With CType(a, Notifications.tServerSettingEvent)
                ServerSetting(.Name, .Value)
              End With
            Case TypeOf a Is Notifications.tIsAlive
            Case TypeOf a Is Notifications.tPlayer
              With CType(a, ValneRio.IPoint.Notifications.tPlayer)
                Select Case .Action
                  Case ValneRio.IPoint.Notifications.EventAction.Added
                    PlayerAdded(.Player)
                  Case ValneRio.IPoint.Notifications.EventAction.Changed
                    PlayerChanged(.Player)
                  Case ValneRio.IPoint.Notifications.EventAction.Deleted
                    PlayerDeleted(.Player)
                End Select
              End With
            Case TypeOf a Is Notifications.tGroup
              With CType(a, ValneRio.IPoint.Notifications.tGroup)
                Select Case .Action
                  Case ValneRio.IPoint.Notifications.EventAction.Added
                    GroupAdded(.Group)
                  Case ValneRio.IPoint.Notifications.EventAction.Changed
                    GroupChanged(.Group)
                  Case ValneRio.IPoint.Notifications.EventAction.Deleted
                    GroupDeleted(.Group)
                End Select
              End With
            Case TypeOf a Is Notifications.tGroupPlayer
              With CType(a, ValneRio.IPoint.Notifications.tGroupPlayer)
                ' Group-player notifications have only Added and Deleted cases; a Changed action
                ' for this type falls through and nothing happens.
                Select Case .Action
                  Case ValneRio.IPoint.Notifications.EventAction.Added
                    GroupPlayerAdded(.GroupPlayer)
                  Case ValneRio.IPoint.Notifications.EventAction.Deleted
                    GroupPlayerDeleted(.GroupPlayer)
                End Select
              End With
            Case TypeOf a Is Notifications.tPlaylist
              With CType(a, ValneRio.IPoint.Notifications.tPlaylist)
                Select Case .Action
                  Case ValneRio.IPoint.Notifications.EventAction.Added
                    PlaylistAdded(.Playlist)
                  Case ValneRio.IPoint.Notifications.EventAction.Changed
                    PlaylistChanged(.Playlist)
                  Case ValneRio.IPoint.Notifications.EventAction.Deleted
                    PlaylistDeleted(.Playlist)
                End Select
              End With
            Case TypeOf a Is Notifications.tPlaylistItem
              With CType(a, ValneRio.IPoint.Notifications.tPlaylistItem)
                Select Case .Action
                  Case ValneRio.IPoint.Notifications.EventAction.Added
                    PlaylistItemAdded(.PlaylistItem)
                  Case ValneRio.IPoint.Notifications.EventAction.Changed
                    PlaylistItemChanged(.PlaylistItem)
                  Case ValneRio.IPoint.Notifications.EventAction.Deleted
                    PlaylistItemDeleted(.PlaylistItem)
                End Select
              End With
            Case TypeOf a Is Notifications.tPlayerPlaylistInfo
            Case TypeOf a Is Notifications.tTicker
              With CType(a, ValneRio.IPoint.Notifications.tTicker)
                Select Case .Action
                  Case ValneRio.IPoint.Notifications.EventAction.Added
                    TickerAdded(.Ticker)
                  Case ValneRio.IPoint.Notifications.EventAction.Changed
                    TickerChanged(.Ticker)
                  Case ValneRio.IPoint.Notifications.EventAction.Deleted
                    TickerDeleted(.Ticker)
                End Select
              End With
            Case TypeOf a Is Notifications.tTickerTextChanged
              With CType(a, ValneRio.IPoint.Notifications.tTickerTextChanged)
                TickerTextChanged(.ID, .Text)
              End With
            Case TypeOf a Is Notifications.tTextMessage
              With CType(a, ValneRio.IPoint.Notifications.tTextMessage)
                Select Case .Action
                  Case ValneRio.IPoint.Notifications.EventAction.Added
                    TextMessageAdded(.TextMessage)
                  Case ValneRio.IPoint.Notifications.EventAction.Changed
                    TextMessageChanged(.TextMessage)
                  Case ValneRio.IPoint.Notifications.EventAction.Deleted
                    TextMessageDeleted(.TextMessage)
                End Select
              End With
            Case TypeOf a Is Notifications.tTextMessageAssignment
              With CType(a, ValneRio.IPoint.Notifications.tTextMessageAssignment)
                Select Case .Action
                  Case ValneRio.IPoint.Notifications.EventAction.Added
                    TextMessageAssignmentAdded(.TextMessageAssignment)
                  Case ValneRio.IPoint.Notifications.EventAction.Changed
                    TextMessageAssignmentChanged(.TextMessageAssignment)
                  Case ValneRio.IPoint.Notifications.EventAction.Deleted
                    TextMessageAssignmentDeleted(.TextMessageAssignment)
                End Select
              End With

            Case TypeOf a Is Notifications.tPlayerThumbnail
            ' The tLogoffPlayer through tSynchronizeFolder commands carry no data, so only their
            ' type is tested. Most of the methods they call start a thread and return, while Exit
            ' closes the program on this thread.
            Case TypeOf a Is ValneRio.IPoint.Server.tLogoffPlayer
              Logoff()
            Case TypeOf a Is ValneRio.IPoint.Server.tRebootPlayer
              Reboot()
            Case TypeOf a Is ValneRio.IPoint.Server.tRestartPlayer
              Restart()
            Case TypeOf a Is ValneRio.IPoint.Server.tShutdownPlayer
              Shutdown()
            Case TypeOf a Is ValneRio.IPoint.Server.tExitPlayer
              [Exit]()
            Case TypeOf a Is ValneRio.IPoint.Server.tStartViewer
              StartViewer()
            Case TypeOf a Is ValneRio.IPoint.Server.tStopViewer
              StopViewer()
            Case TypeOf a Is ValneRio.IPoint.Server.tSynchronizeFolder
              SynchronizeNow()
            Case TypeOf a Is ValneRio.IPoint.Notifications.tSetSystemTime
              With CType(a, ValneRio.IPoint.Notifications.tSetSystemTime)
                SetSystemTime(.Time)
              End With
            Case TypeOf a Is ValneRio.IPoint.Notifications.tPutFile
              With CType(a, ValneRio.IPoint.Notifications.tPutFile)
                PutFile(.FileName, .File)
              End With
            ' An unknown type is logged with its type name, and the loop then moves on to the next
            ' item. When myLogging is Nothing the item is skipped with no trace.
            Case Else
              If myLogging IsNot Nothing Then myLogging.LogEvent("Unhandled class received: " & TypeName(a), EventLogEntryType.Error)
          End Select
        Next
      End If
    Catch ex As Exception
      ' An exception from any handler ends the loop, so later items in the batch are not
      ' processed. Only the original message is carried into the new exception; its type and stack
      ' trace do not reach the caller.
      Throw New Exception(ex.Message)
    End Try
  End Sub
  ''' <summary>
  ''' Returns _Name as it was captured when the object was built.
  ''' </summary>
  Public Overrides ReadOnly Property PlayerName As String
    Get
      On Error Resume Next
      Return _Name
    End Get
  End Property
  ''' <summary>
  ''' Server log messages sent through Notifications end here and are discarded.
  ''' </summary>
  Public Overrides Sub LogServerMessage(ByVal s As String)


  End Sub
  ''' <summary>
  ''' The value is passed unchanged to ServerSystemTime. A failure is only logged and not rethrown,
  ''' so Notifications goes on with the next item.
  ''' </summary>
  Public Overrides Sub SetSystemTime(ByVal value As Date)
    Try
      ServerSystemTime(value)
      ' The log text labels the value as UTC; this method does no time-zone conversion of its own.
      If myLogging IsNot Nothing Then myLogging.LogDebug("System time updated to " & value & " (UTC time).")
    Catch ex As Exception
      If myLogging IsNot Nothing Then myLogging.LogEvent("Failed to update system time: " & ex.Message, EventLogEntryType.Error)
    End Try
  End Sub
  ''' <summary>
  ''' Player additions are accepted and ignored; only changes to and deletion of this player have an
  ''' effect.
  ''' </summary>
  Public Overrides Sub PlayerAdded(ByVal value As ValneRio.IPoint.IServer.Player)

  End Sub
  ''' <summary>
  ''' Acts only when the changed record's name matches this player's name. It then stores the
  ''' record, recomputes synchronization, applies sound settings, saves registry entries and applies
  ''' auto-logon, and it restarts the viewer when the program type moves into DedicatedPlayer.
  ''' Because of On Error Resume Next, a step that fails is skipped and the next step still runs.
  ''' </summary>
  Public Overrides Sub PlayerChanged(ByVal value As ValneRio.IPoint.IServer.Player)
    On Error Resume Next
    If myPlayer Is Nothing Then Exit Sub
    If myViewer Is Nothing Then Exit Sub
    ' The old record is taken before it is overwritten further down, so the program-type check can
    ' compare the previous type with the new one.
    Dim oldplayer As Server.Player = myPlayer.Player
    If myPlayer.Player IsNot Nothing Then
      ' The names are compared in lower case, so "Lobby" and "LOBBY" count as the same player. A
      ' record with another name leaves every setting as it was.
      If myPlayer.PlayerName.ToLower = value.Name.ToLower Then
        'different player data of same player
        myPlayer.Player = value

        ' The recalculation runs after myPlayer.Player holds the new record, so it works from the
        ' updated player data.
        If mySynchronization IsNot Nothing Then mySynchronization.CalculateNextSynchronization()
        myPlayer.SoundEnabled(value.SoundEnabled)
        ' The volume is sent only when sound is enabled. Disabling sound leaves the last volume
        ' setting untouched.
        If value.SoundEnabled Then
          myPlayer.SoundVolume(value.SoundVolume)
        End If

        If myViewer IsNot Nothing Then myViewer.AudioReset()
        myPlayer.SaveDataPointRegistryEntries()
        ' A Nothing username or password is replaced by an empty string before it is passed on.
        myUI.AutoLogon(value.AutoLogon, If(value.AutoLogonUsername, ""), If(value.AutoLogonPassword, ""))

        ' The viewer is restarted only on a change into DedicatedPlayer. For example, old type
        ' DedicatedPlayer and new type DedicatedPlayer give no restart, while any other old type
        ' followed by DedicatedPlayer does.
        If value.ProgramType = Server.PlayerProgramType.DedicatedPlayer Then
          If myPlayer IsNot Nothing AndAlso myPlayer.Player IsNot Nothing Then
            If oldplayer.ProgramType <> Server.PlayerProgramType.DedicatedPlayer Then
              If myViewer IsNot Nothing Then
                myLogging.LogDebug("Stopping viewer Playerchanged event")
                ' The running viewer is stopped first, and StartViewer then launches a new one on
                ' its own STA thread.
                myViewer.Stop(False)
              End If
              StartViewer()
            End If
          End If
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' When the deleted record's DBID equals this player's DBID, the whole player program is
  ''' restarted. Deletions of other players are only logged.
  ''' </summary>
  Public Overrides Sub PlayerDeleted(ByVal value As ValneRio.IPoint.IServer.Player)
    On Error Resume Next
    ' This logging happens before the guards below, so every deletion notice is logged whenever
    ' myLogging exists.
    If myLogging IsNot Nothing Then myLogging.LogDebug("PlayerDeleted event: " & value.DBID & " " & value.Name)
    If myPlayer Is Nothing Then Exit Sub
    If myPlayer.Player Is Nothing Then Exit Sub
    If myPlayer.Player.DBID = value.DBID Then
      If myLogging IsNot Nothing Then myLogging.LogEvent("Restarting player", EventLogEntryType.Information)
      Restart()
    End If
  End Sub

  ''' <summary>
  ''' Worker for Reboot. It closes the viewer, waits one second, schedules a restart of the
  ''' operating system, waits one more second and then calls CloseAll. Any exception is logged and
  ''' ends the sequence early.
  ''' </summary>
  Class RebootThread
    Sub StartThread()
      Try
        ' The viewer is closed through its DialogResult only when both myViewer and myLogging are
        ' set; otherwise the reboot goes ahead without that step.
        If myViewer IsNot Nothing AndAlso myLogging IsNot Nothing Then
          myLogging.LogDebug("Stopping viewer reboot thread")
          myViewer.DialogResult = DialogResult.OK
        End If
        Threading.Thread.Sleep(1000)
        ' With the Windows shutdown command, /r restarts the machine, /t 10 delays the restart by
        ' ten seconds and /c sets the message shown to the user. The delay leaves time for the
        ' sleep and the CloseAll call that follow.
        System.Diagnostics.Process.Start("Shutdown", "/r /t 10 /c """ & ccProgramName & " remote reboot""")
        Threading.Thread.Sleep(1000)
        CloseAll()
      Catch ex As Exception
        If myLogging IsNot Nothing Then myLogging.LogEvent("Problem while rebooting player: " & ex.Message, EventLogEntryType.Error)
      End Try
    End Sub
  End Class
  ''' <summary>
  ''' Does nothing unless myLogging is set. The work runs on a new foreground thread, so the call
  ''' returns at once, and the process stays alive until that thread has finished.
  ''' </summary>
  Public Overrides Sub Reboot()
    On Error Resume Next
    If myLogging IsNot Nothing Then
      myLogging.LogEvent("Rebooting computer", EventLogEntryType.Information)
      Dim rt As New RebootThread
      Dim t As New System.Threading.Thread(AddressOf rt.StartThread)
      t.Start()
    End If
  End Sub
  ''' <summary>
  ''' Worker for Shutdown. It follows the same steps as the reboot worker, but it also stops
  ''' myServer before launching the command.
  ''' </summary>
  Class ShutdownThread
    Sub StartThread()
      Try
        If myViewer IsNot Nothing AndAlso myLogging IsNot Nothing Then
          myLogging.LogDebug("Stopping viewer shutdown thread")
          myViewer.DialogResult = DialogResult.OK
        End If
        If myServer IsNot Nothing Then myServer.Stop()
        Threading.Thread.Sleep(1000)
        ' /s powers the machine off instead of restarting it, with the same ten-second delay and
        ' message.
        System.Diagnostics.Process.Start("Shutdown", "/s /t 10 /c """ & ccProgramName & " remote shutdown""")
        Threading.Thread.Sleep(1000)
        CloseAll()
      Catch ex As Exception
        If myLogging IsNot Nothing Then myLogging.LogEvent("Problem while shutting down player: " & ex.Message, EventLogEntryType.Error)
      End Try
    End Sub
  End Class
  Public Overrides Sub Shutdown()
    On Error Resume Next
    If myLogging IsNot Nothing Then
      myLogging.LogEvent("Shutting down computer", EventLogEntryType.Information)
      Dim st As New ShutdownThread
      Dim t As New System.Threading.Thread(AddressOf st.StartThread)
      t.Start()
    End If
  End Sub
  ''' <summary>
  ''' Worker for Logoff. It closes the viewer, stops the server, runs shutdown /l, which logs off
  ''' the current user without any delay, and then calls CloseAll.
  ''' </summary>
  Class LogoffThread
    Sub StartThread()
      Try
        If myViewer IsNot Nothing AndAlso myLogging IsNot Nothing Then
          myLogging.LogDebug("Stopping viewer logoff thread")
          myViewer.DialogResult = DialogResult.OK
        End If
        If myServer IsNot Nothing Then myServer.Stop()
        Threading.Thread.Sleep(1000)
        System.Diagnostics.Process.Start("Shutdown", "/l")
        Threading.Thread.Sleep(1000)
        CloseAll()
      Catch ex As Exception
        If myLogging IsNot Nothing Then myLogging.LogEvent("Problem while logging off: " & ex.Message, EventLogEntryType.Error)
      End Try
    End Sub
  End Class
  ''' <summary>
  ''' As with Reboot, nothing happens when myLogging is Nothing, and the logoff runs on its own
  ''' thread.
  ''' </summary>
  Public Overrides Sub Logoff()
    On Error Resume Next
    If myLogging IsNot Nothing Then
      myLogging.LogEvent("Logging off", EventLogEntryType.Information)
      Dim lt As New LogoffThread
      Dim t As New System.Threading.Thread(AddressOf lt.StartThread)
      t.Start()
    End If
  End Sub
  ''' <summary>
  ''' Worker for Restart. It needs both myLogging and myViewer. It moves the mouse pointer to the
  ''' top-left corner, closes the viewer, stops the server, locates an executable next to this
  ''' assembly, starts it and then calls CloseAll. The numbered debug lines mark how far the
  ''' sequence got if it stops part way.
  ''' </summary>
  Class RestartThread
    Sub StartThread()
      Try
        If myLogging Is Nothing Then Exit Sub
        If myViewer Is Nothing Then Exit Sub
        Dim filename As String
        myLogging.LogDebug("RestartThread 1")
        Cursor.Position = New Point(0, 0)
        myLogging.LogDebug("RestartThread 2")
        Threading.Thread.Sleep(1000)
        myLogging.LogDebug("RestartThread 3")
        If myViewer IsNot Nothing Then
          myLogging.LogDebug("Stopping viewer restart thread")
          myViewer.DialogResult = DialogResult.OK
        End If
        myLogging.LogDebug("RestartThread 4")
        If myServer IsNot Nothing Then myServer.Stop()
        myLogging.LogDebug("RestartThread 5")
        Threading.Thread.Sleep(1000)
        myLogging.LogDebug("RestartThread 6")
        ' The folder of the running assembly is the only place searched for the executable to
        ' start.
        filename = System.Reflection.Assembly.GetExecutingAssembly.Location
        ' The new process is looked for next to this assembly. Player.exe is preferred, and the
        ' kernel executable is used only when Player.exe is missing.
        filename = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(filename), "Player.exe")
        If Not System.IO.File.Exists(filename) Then
          Dim f As String = System.IO.Path.GetDirectoryName(filename) & "\PowerSignPlayerKernel.EXE"
          If System.IO.File.Exists(f) Then
            filename = f
          End If
        End If

        myLogging.LogDebug("RestartThread 7")
        ' When neither file exists, filename still holds the Player.exe path, so the error message
        ' names Player.exe.
        If System.IO.File.Exists(filename) Then
          myLogging.LogDebug("RestartThread 8")
          ' The new process is started before CloseAll, so for a short time the new instance and
          ' the closing one run side by side.
          System.Diagnostics.Process.Start(filename)
          myLogging.LogDebug("RestartThread 9")
          CloseAll()
          myLogging.LogDebug("RestartThread 10")
        Else
          ' This exception is caught just below and only logged. CloseAll is then never called, so
          ' the current instance keeps running with its viewer closed and its server stopped.
          Throw New Exception("Could not locate and start file " & filename & ".")
        End If
      Catch ex As Exception
        If myLogging IsNot Nothing Then myLogging.LogEvent("Problem while restarting player software: " & ex.Message, EventLogEntryType.Error)
      End Try
    End Sub
  End Class
  ''' <summary>
  ''' Needs myLogging. The restart runs on its own thread, so callers such as PlayerDeleted return
  ''' immediately.
  ''' </summary>
  Public Overrides Sub Restart()
    On Error Resume Next
    If myLogging IsNot Nothing Then
      myLogging.LogEvent("Restarting player software", EventLogEntryType.Information)
      Dim rt As New RestartThread
      Dim t As New System.Threading.Thread(AddressOf rt.StartThread)
      t.Start()
    End If
  End Sub
  ''' <summary>
  ''' The only work done by this thread is a one-second sleep, so Start has no effect beyond its log
  ''' entry.
  ''' </summary>
  Class StartThread
    Sub StartThread()
      Try
        Threading.Thread.Sleep(1000)
      Catch ex As Exception
        If myLogging IsNot Nothing Then myLogging.LogEvent("Problem while starting player software: " & ex.Message, EventLogEntryType.Error)
      End Try
    End Sub
  End Class
  Public Overrides Sub Start()
    On Error Resume Next
    If myLogging IsNot Nothing Then
      myLogging.LogEvent("Starting player software", EventLogEntryType.Information)
      Dim st As New StartThread
      Dim t As New System.Threading.Thread(AddressOf st.StartThread)
      t.Start()
    End If
  End Sub

  ''' <summary>
  ''' Worker for Stop. It waits, stops the viewer with Stop(False) if it is running and myLogging is
  ''' set, waits again and calls CloseAll. Unlike the reboot and shutdown workers, it neither sets
  ''' DialogResult nor stops myServer.
  ''' </summary>
  Class StopThread
    Sub StartThread()
      Try
        Threading.Thread.Sleep(1000)
        If myViewer IsNot Nothing Then
          If myViewer.Running AndAlso myLogging IsNot Nothing Then
            myLogging.LogDebug("Stopping viewer stop thread")
            myViewer.Stop(False)
          End If
        End If
        Threading.Thread.Sleep(1000)
        CloseAll()
      Catch ex As Exception
        If myLogging IsNot Nothing Then myLogging.LogEvent("Problem while stopping player software: " & ex.Message, EventLogEntryType.Error)
      End Try
    End Sub
  End Class
  ''' <summary>
  ''' The brackets are needed because Stop is a Visual Basic keyword. The call returns at once, and
  ''' the program closes about two seconds later on the worker thread.
  ''' </summary>
  Public Overrides Sub [Stop]()
    On Error Resume Next
    If myLogging IsNot Nothing Then
      myLogging.LogEvent("Stopping player software", EventLogEntryType.Information)
      Dim st As New StopThread
      Dim t As New System.Threading.Thread(AddressOf st.StartThread)
      t.Start()
    End If
  End Sub
  ''' <summary>
  ''' Starts StartViewerThread.StartThread on a new thread.
  ''' </summary>
  Public Overrides Sub StartViewer()
    On Error Resume Next
    If myLogging IsNot Nothing Then
      myLogging.LogDebug("Starting viewer by event")
      Dim vt As New StartViewerThread
      Dim t As New System.Threading.Thread(AddressOf vt.StartThread)
      ' The apartment state can only be set before Start is called. STA is the threading model
      ' that Windows Forms and many COM components require.
      t.ApartmentState = Threading.ApartmentState.STA
      t.Start()
    End If
  End Sub
  ''' <summary>
  ''' Worker for StopViewer. Stop requests that use this class are serialized by the lock on the
  ''' viewer object, and Running is read again inside the lock before Stop(False) is called.
  ''' </summary>
  Class StopViewerThread
    Sub StartThread()
      Try
        If myViewer IsNot Nothing AndAlso myLogging IsNot Nothing Then
          SyncLock myViewer
            ' Checking again inside the lock means a second request that waited on the lock looks
            ' at Running afresh rather than relying on what it saw before.
            If myViewer IsNot Nothing AndAlso myViewer.Running Then
              myLogging.LogDebug("Stopping viewer stopviewer thread")
              myViewer.Stop(False)
            End If
          End SyncLock
        End If
      Catch ex As Exception
        If myLogging IsNot Nothing Then myLogging.LogEvent("Problem while stopping viewer: " & ex.Message, EventLogEntryType.Error)
      End Try
    End Sub
  End Class
  Public Overrides Sub StopViewer()
    On Error Resume Next
    If myLogging IsNot Nothing Then
      myLogging.LogDebug("Stopping viewer by event")
      Dim st As New StopViewerThread
      Dim t As New System.Threading.Thread(AddressOf st.StartThread)
      t.Start()
    End If
  End Sub
  ''' <summary>
  ''' Runs SynchronizeFolder away from the notification thread. A failure is logged here and never
  ''' reaches Notifications.
  ''' </summary>
  Class SynchronizeNowThread
    Sub StartThread()
      Try
        If mySynchronization IsNot Nothing Then mySynchronization.SynchronizeFolder()
      Catch ex As Exception
        If myLogging IsNot Nothing Then myLogging.LogEvent("Problem while synchronizing folder: " & ex.Message, EventLogEntryType.Error)
      End Try
    End Sub
  End Class
  ''' <summary>
  ''' Needs myLogging. Several requests in a row each start their own thread, and nothing here stops
  ''' those threads from overlapping.
  ''' </summary>
  Public Overrides Sub SynchronizeNow()
    On Error Resume Next
    If myLogging IsNot Nothing Then
      myLogging.LogEvent("Synchronizing folder", EventLogEntryType.Information)
      Dim st As New SynchronizeNowThread
      Dim t As New System.Threading.Thread(AddressOf st.StartThread)
      t.Start()
    End If
  End Sub
  ''' <summary>
  ''' Unlike the other commands, this runs CloseAll straight away on the caller's thread and does
  ''' not depend on myLogging.
  ''' </summary>
  Public Overrides Sub [Exit]()
    On Error Resume Next
    If myLogging IsNot Nothing Then myLogging.LogEvent("Exiting player software", EventLogEntryType.Information)
    CloseAll()
  End Sub
  ''' <summary>
  ''' Writes a received file under the roaming application-data folder, in
  ''' company\group\program\Upgrade with the group part left out when it is empty. It creates any
  ''' folders it needs and overwrites a file that already exists. Every error, including a rejected
  ''' name, is logged and not rethrown.
  ''' </summary>
  Public Overrides Sub PutFile(ByVal name As String, ByVal file() As Byte)
    Try
      Dim upgradeFolder As String = ""
      upgradeFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\" & ccProgramCompany
      ' When the group name is empty, that folder level is left out of the path entirely.
      If ccProgramFullGroupName <> "" Then
        upgradeFolder = upgradeFolder & "\" & ccProgramFullGroupName
      End If
      upgradeFolder = upgradeFolder & "\" & ccProgramName
      upgradeFolder = upgradeFolder & "\Upgrade"
      If Not IO.Directory.Exists(upgradeFolder) Then
        IO.Directory.CreateDirectory(upgradeFolder)
      End If
      ' The trailing separator matters for the prefix check further down. Without it, a name such
      ' as "..\UpgradeX\a.dll" would resolve to ...\UpgradeX\a.dll, which still begins with
      ' ...\Upgrade.
      If Not upgradeFolder.EndsWith("\") Then upgradeFolder = upgradeFolder & "\"
      Dim basePath As String = IO.Path.GetFullPath(upgradeFolder)
      ' GetFullPath resolves any ".." parts in the name. For example, "sub\a.dll" resolves to
      ' ...\Upgrade\sub\a.dll and is accepted, while "..\a.dll" resolves to ...\program\a.dll and
      ' is refused.
      Dim target As String = IO.Path.GetFullPath(upgradeFolder & name)
      ' The comparison ignores case because Windows treats paths that differ only in case as the
      ' same path.
      If Not target.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
        Throw New IO.IOException("File name " & name & " does not lie within " & basePath & ".")
      End If
      ' Subfolders in the name, such as "sub\a.dll", are created before the file is written.
      If Not IO.Directory.Exists(IO.Path.GetDirectoryName(target)) Then
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
      End If
      ' FileMode.Create truncates an existing file, so the newly received bytes replace the old
      ' file completely. A Nothing byte array fails at file.Length and is logged.
      Using fs As New IO.FileStream(target, IO.FileMode.Create)
        fs.Write(file, 0, file.Length)
      End Using
      If myLogging IsNot Nothing Then myLogging.LogEvent("New file " & name & " written to " & target, EventLogEntryType.Information)
    Catch ex As Exception
      If myLogging IsNot Nothing Then myLogging.LogEvent("put file: " & ex.Message, EventLogEntryType.Error)
    End Try
  End Sub
  ''' <summary>
  ''' Removing any entry stored under the same DBID and then adding the new one makes Added act as a
  ''' replace. A group that arrives twice is therefore stored once, holding its latest data.
  ''' </summary>
  Public Overrides Sub GroupAdded(ByVal value As ValneRio.IPoint.IServer.Group)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.Groups.Contains(value.DBID) Then
        myLocalDatabase.Groups.Remove(CStr(value.DBID))
      End If
      myLocalDatabase.Groups.Add(value, value.DBID)
      ' Runs after the cache update, so each layer scheduler is set to the new interval only once
      ' the new group is in place.
      SpeedUpScheduleProcessing()
    End If
  End Sub
  ''' <summary>
  ''' Has the same body as GroupAdded, so Added and Changed for a group have exactly the same
  ''' effect.
  ''' </summary>
  Public Overrides Sub GroupChanged(ByVal value As ValneRio.IPoint.IServer.Group)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.Groups.Contains(value.DBID) Then
        myLocalDatabase.Groups.Remove(CStr(value.DBID))
      End If
      myLocalDatabase.Groups.Add(value, value.DBID)
      SpeedUpScheduleProcessing()
    End If
  End Sub
  ''' <summary>
  ''' Removes the group if it is present; an unknown DBID removes nothing, yet the schedulers are
  ''' still adjusted.
  ''' </summary>
  Public Overrides Sub GroupDeleted(ByVal value As ValneRio.IPoint.IServer.Group)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.Groups.Contains(value.DBID) Then
        myLocalDatabase.Groups.Remove(CStr(value.DBID))
      End If
      SpeedUpScheduleProcessing()
    End If
  End Sub
  ''' <summary>
  ''' Uses the same replace pattern on GroupPlayers, keyed by the link record's own DBID.
  ''' </summary>
  Public Overrides Sub GroupPlayerAdded(ByVal value As ValneRio.IPoint.IServer.GroupPlayer)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.GroupPlayers.Contains(value.DBID) Then
        myLocalDatabase.GroupPlayers.Remove(CStr(value.DBID))
      End If
      myLocalDatabase.GroupPlayers.Add(value, value.DBID)
      SpeedUpScheduleProcessing()
    End If
  End Sub
  ''' <summary>
  ''' A missing DBID is a no-op, and the schedulers are adjusted in either case.
  ''' </summary>
  Public Overrides Sub GroupPlayerDeleted(ByVal value As ValneRio.IPoint.IServer.GroupPlayer)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.GroupPlayers.Contains(value.DBID) Then
        myLocalDatabase.GroupPlayers.Remove(CStr(value.DBID))
      End If
      SpeedUpScheduleProcessing()
    End If
  End Sub
  ''' <summary>
  ''' Replaces the cached playlist, flags any layer that is playing it, logs the change and adjusts
  ''' the schedulers, in that order.
  ''' </summary>
  Public Overrides Sub PlaylistAdded(ByVal value As ValneRio.IPoint.IServer.Playlist)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.Playlists.Contains(value.DBID) Then
        myLocalDatabase.Playlists.Remove(CStr(value.DBID))
      End If
      myLocalDatabase.Playlists.Add(value, value.DBID)
      ' This flag is set whether the playlist is newly added or replaces an entry, because a layer
      ' may already be playing a playlist with this DBID.
      SendPlaylistUpdate(value)
      If myLogging IsNot Nothing Then myLogging.LogEvent("Playlist " & value.Name & " added", EventLogEntryType.Information)
      SpeedUpScheduleProcessing()
    End If
  End Sub
  ''' <summary>
  ''' Has the same body as PlaylistAdded; only the log wording differs.
  ''' </summary>
  Public Overrides Sub PlaylistChanged(ByVal value As ValneRio.IPoint.IServer.Playlist)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.Playlists.Contains(value.DBID) Then
        myLocalDatabase.Playlists.Remove(CStr(value.DBID))
      End If
      myLocalDatabase.Playlists.Add(value, value.DBID)
      SendPlaylistUpdate(value)
      If myLogging IsNot Nothing Then myLogging.LogEvent("Playlist " & value.Name & " updated", EventLogEntryType.Information)
      SpeedUpScheduleProcessing()
    End If
  End Sub
  ''' <summary>
  ''' A deletion also flags any layer that is playing this playlist. The playlist has already left
  ''' the cache by the time that flag is set.
  ''' </summary>
  Public Overrides Sub PlaylistDeleted(ByVal value As ValneRio.IPoint.IServer.Playlist)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.Playlists.Contains(value.DBID) Then
        myLocalDatabase.Playlists.Remove(CStr(value.DBID))
      End If
      SendPlaylistUpdate(value)
      If myLogging IsNot Nothing Then myLogging.LogEvent("Playlist " & value.Name & " deleted", EventLogEntryType.Information)
      SpeedUpScheduleProcessing()
    End If
  End Sub
  ''' <summary>
  ''' Same replace pattern as playlists. Unlike the playlist handlers, the item handlers do not call
  ''' SpeedUpScheduleProcessing.
  ''' </summary>
  Public Overrides Sub PlaylistItemAdded(ByVal value As ValneRio.IPoint.IServer.PlayListItem)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.PlaylistItems.Contains(value.DBID) Then
        myLocalDatabase.PlaylistItems.Remove(CStr(value.DBID))
      End If
      myLocalDatabase.PlaylistItems.Add(value, value.DBID)
      SendPlaylistItemsUpdate(value)
      If myLogging IsNot Nothing Then myLogging.LogEvent("Playlist item " & value.Sequence & " added", EventLogEntryType.Information)
    End If
  End Sub
  ''' <summary>
  ''' Has the same body as PlaylistItemAdded apart from the log wording.
  ''' </summary>
  Public Overrides Sub PlaylistItemChanged(ByVal value As ValneRio.IPoint.IServer.PlayListItem)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.PlaylistItems.Contains(value.DBID) Then
        myLocalDatabase.PlaylistItems.Remove(CStr(value.DBID))
      End If
      myLocalDatabase.PlaylistItems.Add(value, value.DBID)
      SendPlaylistItemsUpdate(value)
      If myLogging IsNot Nothing Then myLogging.LogEvent("Playlist item " & value.Sequence & " updated", EventLogEntryType.Information)
    End If
  End Sub
  ''' <summary>
  ''' Removes the item if it is cached and flags any layer whose active playlist owns that item.
  ''' </summary>
  Public Overrides Sub PlaylistItemDeleted(ByVal value As ValneRio.IPoint.IServer.PlayListItem)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.PlaylistItems.Contains(value.DBID) Then
        myLocalDatabase.PlaylistItems.Remove(CStr(value.DBID))
      End If
      SendPlaylistItemsUpdate(value)
      If myLogging IsNot Nothing Then myLogging.LogEvent("Playlist item " & value.Sequence & " deleted", EventLogEntryType.Information)
    End If
  End Sub
  ''' <summary>
  ''' Compares the active playlist of the video layer and of the audio layer with value.DBID and
  ''' sets UpdatedPlaylist on each one that matches. For example, if audio is playing playlist 12
  ''' and video is playing 7, an update for 12 flags only the audio layer. The ticker, television
  ''' and MMS layers are not checked.
  ''' </summary>
  Private Sub SendPlaylistUpdate(ByVal value As ValneRio.IPoint.IServer.Playlist)
    On Error Resume Next
    If myViewer IsNot Nothing Then
      If myViewer.VideoLayer IsNot Nothing Then
        If myViewer.VideoLayer.Playlist IsNot Nothing Then
          If myViewer.VideoLayer.Playlist.PlaylistID = value.DBID Then
            If myLogging IsNot Nothing Then myLogging.LogEvent("Active playlist was changed. Update will be applied at the end of the playlist.", EventLogEntryType.Information)
            myViewer.VideoLayer.UpdatedPlaylist = True
          End If
        End If
      End If
      ' The audio check runs whatever the video check found, so both layers are flagged when both
      ' play the same playlist.
      If myViewer.AudioLayer IsNot Nothing Then
        If myViewer.AudioLayer.Playlist IsNot Nothing Then
          If myViewer.AudioLayer.Playlist.PlaylistID = value.DBID Then
            If myLogging IsNot Nothing Then myLogging.LogEvent("Active playlist was changed. Update will be applied at the end of the playlist.", EventLogEntryType.Information)
            myViewer.AudioLayer.UpdatedPlaylist = True
          End If
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Items are matched through their PlaylistID, the playlist they belong to, and not through their
  ''' own DBID. That match sets UpdatedPlaylistItems rather than UpdatedPlaylist.
  ''' </summary>
  Private Sub SendPlaylistItemsUpdate(ByVal value As ValneRio.IPoint.IServer.PlayListItem)
    On Error Resume Next
    If myViewer IsNot Nothing Then
      If myViewer.VideoLayer IsNot Nothing Then
        If myViewer.VideoLayer.Playlist IsNot Nothing Then
          If myViewer.VideoLayer.Playlist.PlaylistID = value.PlaylistID Then
            If myLogging IsNot Nothing Then myLogging.LogEvent("Playlist item of active playlist was changed. Update will be applied at the end of the playlist.", EventLogEntryType.Information)
            myViewer.VideoLayer.UpdatedPlaylistItems = True
          End If
        End If
      End If
      If myViewer.AudioLayer IsNot Nothing Then
        If myViewer.AudioLayer.Playlist IsNot Nothing Then
          If myViewer.AudioLayer.Playlist.PlaylistID = value.PlaylistID Then
            If myLogging IsNot Nothing Then myLogging.LogEvent("Playlist item of active playlist was changed. Update will be applied at the end of the playlist.", EventLogEntryType.Information)
            myViewer.AudioLayer.UpdatedPlaylistItems = True
          End If
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Ticker records are only cached and logged. No viewer layer is flagged and no scheduler is
  ''' adjusted here.
  ''' </summary>
  Public Overrides Sub TickerAdded(ByVal value As ValneRio.IPoint.IServer.Ticker)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.Tickers.Contains(value.DBID) Then
        myLocalDatabase.Tickers.Remove(CStr(value.DBID))
      End If
      myLocalDatabase.Tickers.Add(value, value.DBID)
      If myLogging IsNot Nothing Then myLogging.LogEvent("Ticker " & value.Name & " added", EventLogEntryType.Information)
    End If
  End Sub
  ''' <summary>
  ''' Has the same body as TickerAdded apart from the log wording.
  ''' </summary>
  Public Overrides Sub TickerChanged(ByVal value As ValneRio.IPoint.IServer.Ticker)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.Tickers.Contains(value.DBID) Then
        myLocalDatabase.Tickers.Remove(CStr(value.DBID))
      End If
      myLocalDatabase.Tickers.Add(value, value.DBID)
      If myLogging IsNot Nothing Then myLogging.LogEvent("Ticker " & value.Name & " updated", EventLogEntryType.Information)
    End If
  End Sub
  ''' <summary>
  ''' Removes the ticker if it is present and logs the removal even when nothing was cached.
  ''' </summary>
  Public Overrides Sub TickerDeleted(ByVal value As ValneRio.IPoint.IServer.Ticker)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.Tickers.Contains(value.DBID) Then
        myLocalDatabase.Tickers.Remove(CStr(value.DBID))
      End If
      If myLogging IsNot Nothing Then myLogging.LogEvent("Ticker " & value.Name & " deleted", EventLogEntryType.Information)
    End If
  End Sub
  ''' <summary>
  ''' Changes the live ticker text only when the ticker layer's current playlist has this TickerID
  ''' and the new text differs. If the text is identical, nothing is logged or assigned.
  ''' </summary>
  Public Overrides Sub TickerTextChanged(ByVal tickerid As Double, ByVal text As String)
    On Error Resume Next
    ' Without myLogging or myViewer the text change is dropped, even though no log call would need
    ' myLogging when the text is unchanged.
    If myLogging Is Nothing Then Exit Sub
    If myViewer Is Nothing Then Exit Sub
    If myViewer IsNot Nothing Then
      If myViewer.TickerLayer IsNot Nothing AndAlso myViewer.TickerLayer.Playlist IsNot Nothing Then
        If myViewer.TickerLayer.Playlist.TickerID = tickerid Then
          If myViewer.TickerLayer.TickerText <> text Then
            myLogging.LogEvent("TickerTextChanged " & text, EventLogEntryType.Information)
            myViewer.TickerLayer.TickerText = text
          End If
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Text messages use the same replace pattern, keyed by DBID, and are logged with their Title.
  ''' </summary>
  Public Overrides Sub TextMessageAdded(ByVal value As ValneRio.IPoint.IServer.TextMessage)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.TextMessages.Contains(value.DBID) Then
        myLocalDatabase.TextMessages.Remove(CStr(value.DBID))
      End If
      myLocalDatabase.TextMessages.Add(value, value.DBID)
      If myLogging IsNot Nothing Then myLogging.LogEvent("TextMessage " & value.Title & " added", EventLogEntryType.Information)
    End If
  End Sub
  ''' <summary>
  ''' Has the same body as TextMessageAdded apart from the log wording.
  ''' </summary>
  Public Overrides Sub TextMessageChanged(ByVal value As ValneRio.IPoint.IServer.TextMessage)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.TextMessages.Contains(value.DBID) Then
        myLocalDatabase.TextMessages.Remove(CStr(value.DBID))
      End If
      myLocalDatabase.TextMessages.Add(value, value.DBID)
      If myLogging IsNot Nothing Then myLogging.LogEvent("TextMessage " & value.Title & " updated", EventLogEntryType.Information)
    End If
  End Sub
  ''' <summary>
  ''' A message that is not cached is still logged as deleted.
  ''' </summary>
  Public Overrides Sub TextMessageDeleted(ByVal value As ValneRio.IPoint.IServer.TextMessage)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.TextMessages.Contains(value.DBID) Then
        myLocalDatabase.TextMessages.Remove(CStr(value.DBID))
      End If
      If myLogging IsNot Nothing Then myLogging.LogEvent("TextMessage " & value.Title & " deleted", EventLogEntryType.Information)
    End If
  End Sub
  ''' <summary>
  ''' Same replace pattern. The log line shows the DBID because no name or title is used for
  ''' assignments.
  ''' </summary>
  Public Overrides Sub TextMessageAssignmentAdded(ByVal value As ValneRio.IPoint.IServer.TextMessageAssignment)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.TextMessageAssignments.Contains(value.DBID) Then
        myLocalDatabase.TextMessageAssignments.Remove(CStr(value.DBID))
      End If
      myLocalDatabase.TextMessageAssignments.Add(value, value.DBID)
      If myLogging IsNot Nothing Then myLogging.LogEvent("TextMessageAssignment " & value.DBID & " added", EventLogEntryType.Information)
    End If
  End Sub
  ''' <summary>
  ''' Has the same body as TextMessageAssignmentAdded apart from the log wording.
  ''' </summary>
  Public Overrides Sub TextMessageAssignmentChanged(ByVal value As ValneRio.IPoint.IServer.TextMessageAssignment)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.TextMessageAssignments.Contains(value.DBID) Then
        myLocalDatabase.TextMessageAssignments.Remove(CStr(value.DBID))
      End If
      myLocalDatabase.TextMessageAssignments.Add(value, value.DBID)
      If myLogging IsNot Nothing Then myLogging.LogEvent("TextMessageAssignment " & value.DBID & " updated", EventLogEntryType.Information)
    End If
  End Sub
  ''' <summary>
  ''' Removes the assignment if it is present and then logs the deletion.
  ''' </summary>
  Public Overrides Sub TextMessageAssignmentDeleted(ByVal value As ValneRio.IPoint.IServer.TextMessageAssignment)
    On Error Resume Next
    If myLocalDatabase IsNot Nothing Then
      If myLocalDatabase.TextMessageAssignments.Contains(value.DBID) Then
        myLocalDatabase.TextMessageAssignments.Remove(CStr(value.DBID))
      End If
      If myLogging IsNot Nothing Then myLogging.LogEvent("TextMessageAssignment " & value.DBID & " deleted", EventLogEntryType.Information)
    End If
  End Sub

  ''' <summary>
  ''' Sets TimerInterval to 100 on the scheduler of each of the five layers that exist. A missing
  ''' layer or scheduler is skipped, and nothing here restores the previous interval.
  ''' </summary>
  Private Sub SpeedUpScheduleProcessing()
    On Error Resume Next
    If myViewer IsNot Nothing Then
      If myViewer.VideoLayer IsNot Nothing Then
        If myViewer.VideoLayer.Scheduler IsNot Nothing Then
          myViewer.VideoLayer.Scheduler.TimerInterval = 100
        End If
      End If
      If myViewer.AudioLayer IsNot Nothing Then
        If myViewer.AudioLayer.Scheduler IsNot Nothing Then
          myViewer.AudioLayer.Scheduler.TimerInterval = 100
        End If
      End If
      If myViewer.TelevisionLayer IsNot Nothing Then
        If myViewer.TelevisionLayer.Scheduler IsNot Nothing Then
          myViewer.TelevisionLayer.Scheduler.TimerInterval = 100
        End If
      End If
      If myViewer.TickerLayer IsNot Nothing Then
        If myViewer.TickerLayer.Scheduler IsNot Nothing Then
          myViewer.TickerLayer.Scheduler.TimerInterval = 100
        End If
      End If
      If myViewer.MMSLayer IsNot Nothing Then
        If myViewer.MMSLayer.Scheduler IsNot Nothing Then
          myViewer.MMSLayer.Scheduler.TimerInterval = 100
        End If
      End If
    End If
  End Sub
  ''' <summary>
  ''' Needs both myLocalDatabase and myLogging. It replaces the cached assignment, asks the database
  ''' to refresh the playlists for the assignment's type, logs by type and adjusts the schedulers.
  ''' Errors are logged with the Information entry type.
  ''' </summary>
  Public Overrides Sub AssignmentAdded(ByVal value As ValneRio.IPoint.IServer.Assignment)
    Try
      If myLocalDatabase IsNot Nothing AndAlso myLogging IsNot Nothing Then
        myLogging.LogDebug("Playlist assignment add arrived " & value.DBID)
        If myLocalDatabase.Assignments.Contains(value.DBID) Then
          myLocalDatabase.Assignments.Remove(CStr(value.DBID))
        End If
        myLocalDatabase.Assignments.Add(value, value.DBID)
        ' The refresh is called after the new assignment is in Assignments, so it runs against the
        ' updated cache.
        myLocalDatabase.RefreshPlaylists(value.Type)
        ' An assignment type outside these five cases gets no log line, but the cache update, the
        ' refresh and the scheduler change still take place.
        Select Case value.Type
          Case Server.AssignmentType.VideoPlaylist
            myLogging.LogEvent("Playlist assignment (presentation) " & value.Playlist & " added", EventLogEntryType.Information)
          Case Server.AssignmentType.AudioPlaylist
            myLogging.LogEvent("Playlist assignment (audio) " & value.Playlist & " added", EventLogEntryType.Information)
          Case Server.AssignmentType.VideoSignal
            myLogging.LogEvent("Playlist assignment (video signal) " & value.TVChannel & " added", EventLogEntryType.Information)
          Case Server.AssignmentType.Ticker
            myLogging.LogEvent("Playlist assignment (ticker) " & value.Ticker & " added", EventLogEntryType.Information)
          Case Server.AssignmentType.StreamingVideo
            myLogging.LogEvent("Playlist assignment (streaming video) " & value.MMSChannel & " added", EventLogEntryType.Information)
        End Select
        SpeedUpScheduleProcessing()

      End If
    Catch ex As Exception
      If myLogging IsNot Nothing Then myLogging.LogEvent("Error AssignmentAdded " & ex.Message, EventLogEntryType.Information)
    End Try
  End Sub
  ''' <summary>
  ''' Has the same steps as AssignmentAdded, but it skips everything when the Assignments collection
  ''' itself is Nothing.
  ''' </summary>
  Public Overrides Sub AssignmentChanged(ByVal value As ValneRio.IPoint.IServer.Assignment)
    Try
      If myLocalDatabase IsNot Nothing AndAlso myLogging IsNot Nothing Then
        myLogging.LogDebug("Playlist assignment change arrived " & value.DBID)
        If myLocalDatabase.Assignments IsNot Nothing Then
          If myLocalDatabase.Assignments.Contains(value.DBID) Then
            myLocalDatabase.Assignments.Remove(CStr(value.DBID))
          End If
          myLocalDatabase.Assignments.Add(value, value.DBID)
          myLocalDatabase.RefreshPlaylists(value.Type)
          Select Case value.Type
            Case Server.AssignmentType.VideoPlaylist
              myLogging.LogEvent("Playlist assignment (presentation) " & value.Playlist & " updated", EventLogEntryType.Information)
            Case Server.AssignmentType.AudioPlaylist
              myLogging.LogEvent("Playlist assignment (audio) " & value.Playlist & " updated", EventLogEntryType.Information)
            Case Server.AssignmentType.VideoSignal
              myLogging.LogEvent("Playlist assignment (video signal) " & value.TVChannel & " updated", EventLogEntryType.Information)
            Case Server.AssignmentType.Ticker
              myLogging.LogEvent("Playlist assignment (ticker) " & value.Ticker & " updated", EventLogEntryType.Information)
            Case Server.AssignmentType.StreamingVideo
              myLogging.LogEvent("Playlist assignment (streaming video) " & value.MMSChannel & " updated", EventLogEntryType.Information)
          End Select
          SpeedUpScheduleProcessing()
        End If
      End If
    Catch ex As Exception
      If myLogging IsNot Nothing Then myLogging.LogEvent("Error AssignmentChanged " & ex.Message, EventLogEntryType.Information)
    End Try
  End Sub
  ''' <summary>
  ''' The refresh uses the type carried by the incoming record, because the cached entry has already
  ''' been removed by then.
  ''' </summary>
  Public Overrides Sub AssignmentDeleted(ByVal value As ValneRio.IPoint.IServer.Assignment)
    Try
      If myLocalDatabase IsNot Nothing AndAlso myLogging IsNot Nothing Then
        myLogging.LogDebug("Playlist assignment deletion arrived " & value.DBID)
        If myLocalDatabase.Assignments IsNot Nothing Then
          If myLocalDatabase.Assignments.Contains(value.DBID) Then
            myLocalDatabase.Assignments.Remove(CStr(value.DBID))
          End If
          myLocalDatabase.RefreshPlaylists(value.Type)
          Select Case value.Type
            Case Server.AssignmentType.VideoPlaylist
              myLogging.LogEvent("Playlist assignment (presentation) " & value.Playlist & " deleted", EventLogEntryType.Information)
            Case Server.AssignmentType.AudioPlaylist
              myLogging.LogEvent("Playlist assignment (audio) " & value.Playlist & " deleted", EventLogEntryType.Information)
            Case Server.AssignmentType.VideoSignal
              myLogging.LogEvent("Playlist assignment (video signal) " & value.TVChannel & " deleted", EventLogEntryType.Information)
            Case Server.AssignmentType.Ticker
              myLogging.LogEvent("Playlist assignment (ticker) " & value.Ticker & " deleted", EventLogEntryType.Information)
            Case Server.AssignmentType.StreamingVideo
              myLogging.LogEvent("Playlist assignment (streaming video) " & value.MMSChannel & " deleted", EventLogEntryType.Information)
          End Select
          SpeedUpScheduleProcessing()
        End If
      End If
    Catch ex As Exception
      If myLogging IsNot Nothing Then myLogging.LogEvent("Error AssignmentDeleted " & ex.Message, EventLogEntryType.Information)
    End Try
  End Sub
  ''' <summary>
  ''' The setting's name and value are not used; any setting change makes myServer reload all the
  ''' server settings.
  ''' </summary>
  Public Overrides Sub ServerSetting(ByVal name As String, ByVal value As Object)
    On Error Resume Next
    If myServer IsNot Nothing Then myServer.GetServerSettings()
  End Sub
End Class
