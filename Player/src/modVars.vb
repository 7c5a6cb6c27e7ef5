' Holds the program-wide state shared across modules. This covers the config file path, the main
' form and its handle, and one instance of each component, created when the module loads. It also
' holds the tray icon, the PowerPoint state flags and the screen extents.
Option Strict On
Option Explicit On

Imports System.Windows.Forms

Module modVars

    Public _configfile As String
    Public _server As Server
    Public _mainform As frmMain
    Public _mainformhandle As IntPtr

    Public myViewer As frmViewer = New frmViewer
    Public myPlayer As clsPlayer = New clsPlayer
    Public myServer As clsServer = New clsServer
    Public myLogging As clsLogging = New clsLogging
    Public myUI As clsUI = New clsUI
    Public myIO As clsIO = New clsIO
    Public mySynchronization As clsSynchronization = New clsSynchronization
    Public myLocalDatabase As clsLocalDatabase = New clsLocalDatabase
    ''' <summary>
    ''' Unlike the components above, the tray icon starts as Nothing until it is assigned, so
    ''' SetNotifyIconText checks it first.
    ''' </summary>
    Public myNotify As NotifyIcon

    Public myPowerpointRunning As Boolean = False
    Public myPowerPointSingleSlideShowMode As Boolean = False
    Public myPowerPointCounterPointRunning As Boolean = False
    Public OneTimePPTVersion As Boolean = True


    Public _RestartAfterExceptionInitialized As Boolean = False


    Public PowerPointPresentationPreLoading As Boolean = True

    ''' <summary>
    ''' The screen extents stay 0 until they are assigned.
    ''' </summary>
    Public ScreenXmin As Integer = 0
    Public ScreenXmax As Integer = 0
    Public ScreenYmin As Integer = 0
    Public ScreenYmax As Integer = 0

End Module
