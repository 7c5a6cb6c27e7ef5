''' <summary>
''' Prepares a Windows machine to run the player unattended. It hides or shows the taskbar and Start
''' button, and writes auto-logon, balloon-tip, screen-saver, wallpaper, error-reporting and Media
''' Player video settings to the registry. It also manages a Startup-folder shortcut and powers the
''' monitor on or off. Writes that must reach the 64-bit registry view go through Write64BitRegistry
''' when Is64BitOperatingSystem finds a SysWOW64 folder; otherwise My.Computer.Registry is used
''' directly. The settings methods catch and log failures through myLogging, while the shortcut
''' methods rethrow, and the taskbar and monitor methods use state kept outside this class
''' (myPlayer.TaskbarWasHidden and _mainFormHandle).
''' </summary>
Public Class clsUI


#Region "***** REG KEYS   *****"

    ''' <summary>
    ''' Root key constants passed as the hDefKey argument of the WMI StdRegProv methods in
    ''' Write64BitRegistry; the My.Computer.Registry calls name the hive inside the path string
    ''' instead.
    ''' </summary>
    Const HKEY_LOCAL_MACHINE = &H80000002
    Const HKEY_CURRENT_USER = &H80000001

    ''' <summary>
    ''' Used by the monitor methods: a WM_SYSCOMMAND message with SC_MONITORPOWER as wParam, where
    ''' an lParam of -1 turns the display on and 2 turns it off.
    ''' </summary>
    Const SC_MONITORPOWER As Long = &HF170&
    Const MONITOR_ON As Long = -1&
    Const MONITOR_OFF As Long = 2&
    Const WM_SYSCOMMAND As Long = &H112&
#End Region

#Region "***** WINDOWS DECLARATIONS *****"

    Private Declare Function FindWindowEx Lib "user32" Alias "FindWindowExA" (ByVal hWnd1 As IntPtr, ByVal hWnd2 As IntPtr, ByVal lpsz1 As String, ByVal lpsz2 As String) As IntPtr
    Private Declare Function ShowWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal nCmdShow As Integer) As Integer

    Private Declare Function fCreateShellLink Lib "vb6stkit.dll" (ByVal lpstrFolderName As String, ByVal lpstrLinkName As String, ByVal lpstrLinkPath As String, ByVal lpstrLinkArguments As String, ByVal fPrivate As Integer, ByVal sParent As String) As Integer
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Private Declare Function SetWindowPos Lib "user32" (ByVal hWnd As Integer, ByVal hWndInsertAfter As Integer, ByVal x As Integer, ByVal y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal wFlags As Integer) As Integer
    ''' <summary>
    ''' Flags passed to SetWindowPos by the taskbar methods to show or hide the tray window, and
    ''' commands for ShowWindow on the Start button window.
    ''' </summary>
    Private Const SWP_SHOWWINDOW As Integer = &H40
    Private Const SWP_HIDEWINDOW As Integer = &H80
    Private Const SW_SHOW As Integer = 5
    Private Const SW_HIDE As Integer = 0

#End Region

#Region "***** SHOW TASKBAR *****"

    <DebuggerNonUserCode()>
    Public Sub ShowTaskBar()
        ' Errors are swallowed so that a missing window or a failed call does not stop the method,
        ' and TaskbarWasHidden is still updated at the end.
        On Error Resume Next

        'this line causes the windows taskbar to be shown
        SetWindowPos(FindWindow("Shell_traywnd", vbNullString), 0, 0, 0, 0, 0, SWP_SHOWWINDOW)

        'Windows 10 - additional step
        If System.Environment.OSVersion.Version.Major >= 6 Then
            Dim hWndTaskbar As Integer
            hWndTaskbar = FindWindow("Button", 0)
            ShowWindow(hWndTaskbar, SW_SHOW)
        End If

        ' Set after both steps whether or not the windows were found, so the flag records the last
        ' request rather than the confirmed state.
        myPlayer.TaskbarWasHidden = False
    End Sub
#End Region

#Region "***** HIDE TASKBAR *****"

    Public Sub HideTaskbar()
        ' Mirrors ShowTaskBar with the hide flag and SW_HIDE; errors are ignored in the same way
        ' and the shared flag is set to True at the end.
        On Error Resume Next

        'this line causes the windows taskbar to be hidden
        SetWindowPos(FindWindow("Shell_traywnd", vbNullString), 0, 0, 0, 0, 0, SWP_HIDEWINDOW)

        'Windows 10 - additional step
        If System.Environment.OSVersion.Version.Major >= 6 Then
            Dim hWndTaskbar As Integer
            hWndTaskbar = FindWindow("Button", 0)
            ShowWindow(hWndTaskbar, SW_HIDE)
        End If

        myPlayer.TaskbarWasHidden = True

    End Sub
#End Region

    Public Sub ShowRecycleBin()
    End Sub

    Public Sub HideRecycleBin()
    End Sub

    Public Sub DeleteDPICode()
        Dim CommonDataPath As String = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData
        CommonDataPath = IO.Path.GetDirectoryName(CommonDataPath)
        CommonDataPath = IO.Path.GetDirectoryName(CommonDataPath)
        Dim settingsIniFile As New INIFile(CommonDataPath & "\settings.ini")
        ' Clears the ICode entry by writing an empty value through INIFile.WriteString; the
        ' section name is passed as the first argument.
        settingsIniFile.WriteString("Software\ValneRio\DataPoint RT 1.1", "ICode", "")
    End Sub


    ''' <summary>
    ''' Parameters are untyped, so the calls below are late bound. strRegType picks the StdRegProv
    ''' method, and strValue is only used for the value-setting cases.
    ''' </summary>
    Public Sub Write64BitRegistry(strRegType, strRootKey, strKey, strValueName, strValue)


        Dim objWMIReg = CreateObject("WbemScripting.SWbemNamedValueSet")
        ' The __ProviderArchitecture context value of 64 makes StdRegProv use the 64-bit registry
        ' view even from a 32-bit process, so writes are not redirected to Wow6432Node.
        objWMIReg.Add("__ProviderArchitecture", 64)
        Dim objWMIService = CreateObject("Wbemscripting.SWbemLocator")
        Dim objWMI, objItem
        Dim ReturnValue

        ' StdRegProv lives in the root\default namespace; the named-value set carrying the
        ' architecture is passed as the last argument so it applies to this connection.
        objWMI = objWMIService.ConnectServer("", "root\default", "", "", , , , objWMIReg)
        objItem = objWMI.Get("StdRegProv")
        ' The match is case-insensitive through UCase. A type other than the four listed writes
        ' nothing and raises no error.
        Select Case UCase(strRegType)
            Case "KEY"
                ReturnValue = objItem.CreateKey(strRootKey, strKey)
            Case "REG_DWORD"
                ReturnValue = objItem.SetDWORDValue(strRootKey, strKey, strValueName, strValue)
            Case "REG_SZ"
                ReturnValue = objItem.SetStringValue(strRootKey, strKey, strValueName, strValue)
            Case "REG_EXPAND_SZ"
                ReturnValue = objItem.SetExpandedStringValue(strRootKey, strKey, strValueName, strValue)
        End Select

    End Sub
    ''' <summary>
    ''' Decides by folder, e.g. System "C:\Windows\System32" gives "C:\Windows\Syswow64", which
    ''' exists only on 64-bit Windows.
    ''' </summary>
    Private Function Is64BitOperatingSystem() As Boolean

        If IO.Directory.Exists(IO.Path.GetDirectoryName(Environment.GetFolderPath(Environment.SpecialFolder.System)) & "\Syswow64") Then
            Is64BitOperatingSystem = True
        Else
            Is64BitOperatingSystem = False
        End If

    End Function

    <DebuggerNonUserCode()>
    Public Sub AutoLogon(enabled As Boolean, Username As String, Password As String)
        Try
            If Is64BitOperatingSystem Then
                'HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon

                If enabled = True Then
                    Write64BitRegistry("REG_SZ", HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon", "DefaultUserName", Username)
                    Write64BitRegistry("REG_SZ", HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon", "DefaultPassword", Password)
                    Write64BitRegistry("REG_SZ", HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon", "AutoAdminLogon", "1")
                Else
                    ' Disabling clears DefaultPassword and sets AutoAdminLogon to "0" but leaves
                    ' DefaultUserName in place.
                    Write64BitRegistry("REG_SZ", HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon", "DefaultPassword", "")
                    Write64BitRegistry("REG_SZ", HKEY_LOCAL_MACHINE, "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon", "AutoAdminLogon", "0")
                End If

            Else
                If enabled = True Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon", "DefaultUserName", Username, Microsoft.Win32.RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon", "DefaultPassword", Password, Microsoft.Win32.RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon", "AutoAdminLogon", "1", Microsoft.Win32.RegistryValueKind.String)
                Else
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon", "DefaultPassword", "", Microsoft.Win32.RegistryValueKind.String)
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon", "AutoAdminLogon", "0", Microsoft.Win32.RegistryValueKind.String)
                End If
            End If

        Catch y As System.UnauthorizedAccessException
            ' A missing permission for HKEY_LOCAL_MACHINE is logged as a warning and not rethrown,
            ' so callers carry on without auto-logon.
            myLogging.LogEvent("No permission to write AutoLogon information into the registry. " & y.Message, EventLogEntryType.Warning)
        Catch ex As Exception

            myLogging.LogEvent("Failed to write into registry: " & ex.Message, EventLogEntryType.Error)
        End Try

    End Sub


    Public Sub ShowBalloonTips(enabled As Boolean)
        Try

            'EnableBalloonTips REG_DWORD 1
            '       Turns Balloon Tips on. Set the value to 0 to disable Balloon Tips.
            'EnableAutoTray
            '        Turns on-off Notification Area icons for minimized programs. Set the value to 0, to allow Notification Area icons. By default this value is set to 1, which means Notification Area icons are disabled.

            If Is64BitOperatingSystem Then
                ' The two values move in opposite directions: enabling sets EnableBalloonTips 1
                ' with EnableAutoTray 0, and disabling sets 1/0 the other way round.
                If enabled = True Then
                    Write64BitRegistry("REG_DWORD", HKEY_CURRENT_USER, "Software\Microsoft\Windows\CurrentVersion\Explorer\Advanced", "EnableBalloonTips", "1")
                    Write64BitRegistry("REG_DWORD", HKEY_CURRENT_USER, "Software\Microsoft\Windows\CurrentVersion\Explorer", "EnableAutoTray", "0")
                Else
                    Write64BitRegistry("REG_DWORD", HKEY_CURRENT_USER, "Software\Microsoft\Windows\CurrentVersion\Explorer\Advanced", "EnableBalloonTips", "0")
                    Write64BitRegistry("REG_DWORD", HKEY_CURRENT_USER, "Software\Microsoft\Windows\CurrentVersion\Explorer", "EnableAutoTray", "1")
                End If
            Else
                If enabled = True Then
                    ' The value is given as the string "1", but with RegistryValueKind.DWord it is
                    ' converted and stored as the number 1.
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\Advanced", "EnableBalloonTips", "1", Microsoft.Win32.RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer", "EnableAutoTray", "0", Microsoft.Win32.RegistryValueKind.DWord)
                Else
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\Advanced", "EnableBalloonTips", "0", Microsoft.Win32.RegistryValueKind.DWord)
                    My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer", "EnableAutoTray", "1", Microsoft.Win32.RegistryValueKind.DWord)

                End If
            End If

        Catch ex As Exception
            myLogging.LogEvent("Failed to write into registry: " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a shortcut named after ccProgramName to the current user's Startup folder, pointing at
    ''' Player.EXE beside the running executable. Any failure is rethrown with a message prefix.
    ''' </summary>
    Public Sub CreateStartupFile()

        Try
            Dim startupFolder As String
            Dim playerShortcutFilename As String
            Dim playerShortcutFilepath As String

            startupFolder = Environment.GetFolderPath(Environment.SpecialFolder.Startup)         'Current user startup folder
            playerShortcutFilename = startupFolder & "\" & ccProgramName & ".lnk"
            ' The target is always Player.EXE in the application folder, even when the running
            ' executable has another name.
            playerShortcutFilepath = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath) & "\Player.EXE"

            ' An existing shortcut is left untouched, so a changed target path is not written into
            ' a shortcut that is already there.
            If Not System.IO.File.Exists(playerShortcutFilename) Then
                CreateShortCut(startupFolder, ccProgramName, playerShortcutFilepath, "Launch " & ccProgramName)
            End If

        Catch ex As Exception
            Throw New Exception("Could not create startup file. " & ex.Message)
        End Try
    End Sub

    Public Sub DeleteStartupFile()
        Try
            Dim playerStartupFileName As String
            ' Built the same way as in CreateStartupFile, so this deletes exactly the shortcut
            ' that method creates. A missing file is not an error.
            playerStartupFileName = Environment.GetFolderPath(Environment.SpecialFolder.Startup) & "\" & ccProgramName & ".lnk"     'Current user startup folder
            If System.IO.File.Exists(playerStartupFileName) Then
                System.IO.File.Delete(playerStartupFileName)
            End If

        Catch ex As Exception
            Throw New Exception("Could not delete startup file. " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a .lnk file through the Windows Script Host object model. Errors are rethrown with
    ''' only the message kept.
    ''' </summary>
    Private Sub CreateShortCut(TargetFolder As String, LnkName As String, Filename As String, Description As String)

        Try
            Dim wshShell As New IWshRuntimeLibrary.WshShellClass
            Dim shortcut As IWshRuntimeLibrary.IWshShortcut

            ' Ensures the separator is present so the folder and link name join correctly, e.g.
            ' "C:\Startup" plus "Player" gives "C:\Startup\Player.lnk".
            If Not TargetFolder.EndsWith("\") Then TargetFolder &= "\"

            shortcut = wshShell.CreateShortcut(TargetFolder & LnkName & ".lnk")
            ' Window style 1 starts the target in a normal window.
            shortcut.WindowStyle = 1
            shortcut.TargetPath = Filename
            ' The working directory is the shortcut's own folder, not the folder of the target
            ' executable.
            shortcut.WorkingDirectory = TargetFolder
            shortcut.Description = Description
            shortcut.Save()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes a fixed set of Windows Media Player video settings for the current user. The writes
    ''' run in order, and a failure stops at that value and leaves the earlier ones written.
    ''' </summary>
    Public Sub MediaPlayerHardwareAcceleration()

        Try

            'Enable D3D in MediaPlayer

            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "DMX_Init", "1", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "DontUseFrameInterpolation", "1", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "DVDUsePowerMngmnt", "1", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "DVDUseSWDecoder", "0", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "DVDUseVMR", "0", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "DVDUseVMRFSCntrls", "1", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "DVDUseVMRFSMS", "0", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "DVDUseVMROverlay", "0", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "EnableDXVA_WMV", "0", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "PerformanceSettings", "1", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "UseFullScrMS", "0", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "UseRGB", "1", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "UseUseRendererPri", "1", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "UseVMR", "1", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "UseVMRMixingMode", "0", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "UseVMROverlay", "0", Microsoft.Win32.RegistryValueKind.DWord)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\MediaPlayer\Preferences\VideoSettings", "UseYUV", "1", Microsoft.Win32.RegistryValueKind.DWord)
        Catch ex As Exception
            myLogging.LogEvent("Failed to write into registry: " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The flag is inverted in the registry: True writes ScreenSaveActive "0" and False writes "1".
    ''' The value is stored as a string, not a DWORD.
    ''' </summary>
    Public Sub DisableNormalScreenSaver(value As Boolean)
        Try
            If value = True Then
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "ScreenSaveActive", "0", Microsoft.Win32.RegistryValueKind.String)
            Else
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "ScreenSaveActive", "1", Microsoft.Win32.RegistryValueKind.String)
            End If

        Catch ex As Exception
            myLogging.LogEvent("Failed to write into registry: " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub


    Public Sub ChangeDesktopBackground()
        Try
            ' An empty Wallpaper string removes the picture, and the Colors\Background value "0 0
            ' 0" gives red, green and blue of zero.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "Wallpaper", "", Microsoft.Win32.RegistryValueKind.String)  'Set to nothing
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Colors", "Background", "0 0 0", Microsoft.Win32.RegistryValueKind.String)  'Set to black

        Catch ex As Exception
            myLogging.LogEvent("Failed to write into registry: " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Always writes DontShowUI as DWORD 1 under the current user's Windows Error Reporting key. A
    ''' permission failure is logged as a warning and other errors as an error.
    ''' </summary>
    Public Sub ErrorReporting(value As Boolean)
        Try
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\Windows Error Reporting", "DontShowUI", "1", Microsoft.Win32.RegistryValueKind.DWord)
        Catch y As System.UnauthorizedAccessException
            myLogging.LogEvent("No permission to write ErrorReporting information into the registry. " & y.Message, EventLogEntryType.Warning)
        Catch ex As Exception
            myLogging.LogEvent("Failed to write into registry: " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    Public Sub TurnMonitorOn()
        On Error Resume Next
        myLogging.LogEvent("Turning monitor on. ", EventLogEntryType.Information)
        ' Sends the power request to the main form's window. The Long constants fit in the Integer
        ' parameters, and errors are swallowed by On Error Resume Next.
        SendMessage(_mainFormHandle, WM_SYSCOMMAND, SC_MONITORPOWER, MONITOR_ON)
    End Sub

    Public Sub TurnMonitorOff()
        On Error Resume Next

        ' Same message as TurnMonitorOn with lParam 2 to power the display off. Unlike
        ' TurnMonitorOn, it writes no log entry.
        SendMessage(_mainFormHandle, WM_SYSCOMMAND, SC_MONITORPOWER, MONITOR_OFF)
    End Sub


End Class
