' Mutes, unmutes and sets the volume of the default playback device through the AudioSwitcher
' CoreAudio API, and writes the player's folder synchronization paths to the current user's
' registry. Each sound call builds a fresh CoreAudioController. It does nothing when the config
' file sets DisableAudioControl to "1", and it logs failures instead of throwing them. The
' registry method reads the Player field, so that field must be set first, and every exception
' there is swallowed.
Option Strict Off
Option Explicit On

Imports AudioSwitcher.AudioApi.CoreAudio
Public Class clsPlayer

    Public PlayerName As String = modFunctions.MyEnvironmentMachineName()
    Public ScreenSaverMode As Boolean = False 'Windows is in screensaver mode. Ignore configfile entry "runscreensaver=0"
    Public TaskbarWasHidden As Boolean = False
    Public Player As ValneRio.IPoint.Server.Player
    Public ThumbnailsEnabled As Boolean = True
    Public ThumbnailsInterval As Double = 10
    Public ConnectionDeadAfter As Double = 10
    Private Sound As New clsSound

    Public Sub SoundEnabled(ByVal SoundOn As Boolean)

        Try
            ' Only the exact string "1" turns audio control off; any other value goes on to the
            ' device.
            If modVars.myLogging.GetConfigFileSetting(modVars._configfile, "DisableAudioControl") = "1" Then
                Exit Sub
            Else
                Dim controller As New CoreAudioController
                If controller.DefaultPlaybackDevice IsNot Nothing Then
                    ' Mute gets the opposite of SoundOn, so SoundEnabled(True) unmutes and
                    ' SoundEnabled(False) mutes.
                    controller.DefaultPlaybackDevice.Mute(Not SoundOn)
                Else
                    ' A Static local lives as long as this instance and is separate from the one
                    ' in SoundVolume, so a missing device is logged at most once here per
                    ' instance.
                    Static NoDefaultDevice As Boolean = False
                    If NoDefaultDevice = False Then
                        modVars.myLogging.LogEvent("There is no default playback device present", System.Diagnostics.EventLogEntryType.Error)
                        NoDefaultDevice = True
                    End If
                End If
            End If
        Catch ex As Exception
            modVars.myLogging.LogEvent("Failed to communicate with sound device: " & ex.Message, System.Diagnostics.EventLogEntryType.Error)
        End Try

    End Sub

    Public Sub SoundVolume(ByVal Volume As Double)

        Try
            If modVars.myLogging.GetConfigFileSetting(modVars._configfile, "DisableAudioControl") = "1" Then
                Exit Sub
            Else
                Dim controller As New CoreAudioController
                If controller.DefaultPlaybackDevice IsNot Nothing Then
                    ' The value goes to the device unchanged, with no range check here.
                    controller.DefaultPlaybackDevice.Volume = Volume
                Else
                    Static NoDefaultDevice As Boolean = False
                    If NoDefaultDevice = False Then
                        modVars.myLogging.LogEvent("There is no default playback device present", System.Diagnostics.EventLogEntryType.Error)
                        NoDefaultDevice = True
                    End If
                End If
            End If
        Catch ex As Exception
            modVars.myLogging.LogEvent("Failed to communicate with sound device: " & ex.Message, System.Diagnostics.EventLogEntryType.Error)
        End Try

    End Sub

    Public Sub SaveDataPointRegistryEntries()
        Try
            'Save DataPoint RT Registry Entries
            Dim sKeyPath As String = "HKEY_CURRENT_USER\SOFTWARE\ValneRio\DataPoint RT 1.1"
            ' CurrentUser's own calls take the path below the hive.
            Dim sSubKeyPath As String = sKeyPath.Substring("HKEY_CURRENT_USER\".Length)
            ' With synchronization off, both values are written as empty strings, so earlier paths
            ' are cleared instead of kept. If Player is Nothing this line throws and nothing is
            ' written.
            Dim sRemoteSyncFolder As String = ""
            If Me.Player.FolderSynchronization Then sRemoteSyncFolder = Me.Player.RemoteFolder
            If My.Computer.Registry.CurrentUser.OpenSubKey(sSubKeyPath) Is Nothing Then My.Computer.Registry.CurrentUser.CreateSubKey(sSubKeyPath)
            My.Computer.Registry.CurrentUser.OpenSubKey(sSubKeyPath, True).CreateSubKey("RemoteSyncFolder")
            ' SetValue takes the full path including the hive name, unlike the CurrentUser calls
            ' above.
            My.Computer.Registry.SetValue(sKeyPath, "RemoteSyncFolder", sRemoteSyncFolder, Microsoft.Win32.RegistryValueKind.String)

            Dim sLocalSyncFolder As String = ""
            If Me.Player.FolderSynchronization Then sLocalSyncFolder = Me.Player.LocalFolder
            If My.Computer.Registry.CurrentUser.OpenSubKey(sSubKeyPath) Is Nothing Then My.Computer.Registry.CurrentUser.CreateSubKey(sSubKeyPath)
            My.Computer.Registry.CurrentUser.OpenSubKey(sSubKeyPath, True).CreateSubKey("LocalSyncFolder")
            ' The remote value is written before the local one, so an exception in this second
            ' half leaves the remote value already saved.
            My.Computer.Registry.SetValue(sKeyPath, "LocalSyncFolder", sLocalSyncFolder, Microsoft.Win32.RegistryValueKind.String)
        Catch ex As Exception
        End Try
    End Sub

End Class
