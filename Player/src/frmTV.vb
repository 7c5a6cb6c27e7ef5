Imports System

Public Class frmTV
    Public Ready As Boolean
    ''' <summary>
    ''' Ready stays False from the start of this method until every step has run. That includes
    ''' tuning, placement and bringing the form to front.
    ''' </summary>
    Public Sub Start(Schedule As clsLocalDatabase.Schedule)
        ' The form's window belongs to the viewer's thread: callers on other threads hand the work
        ' to it, here and in Stop and Playlist.
        If InvokeRequired Then
            BeginInvoke(New StartDel(AddressOf Start), Schedule)
            Exit Sub
        End If
        myLogging.LogDebug("Start frmTV ")
        Ready = False
        Pptv1.Start(Schedule)
        Playlist(Schedule)
        Me.TopMost = True
        Me.Visible = True
        Me.BringToFront()
        If Not myViewer Is Nothing AndAlso Not myViewer.VideoLayer Is Nothing Then
            myViewer.VideoLayer.ActivatePowerPoint()
        End If
        myLogging.LogDebug("Start frmTV 3 " & Me.Visible)
        Ready = True
    End Sub
    Public Sub [Stop]()
        ' Pptv1.Stop still runs if hiding the form fails.
        On Error Resume Next
        If InvokeRequired Then
            BeginInvoke(New StopDel(AddressOf [Stop]))
            Exit Sub
        End If
        Me.Visible = False
        Pptv1.Stop()
    End Sub
    Public Delegate Sub PlaylistDel(value As clsLocalDatabase.Schedule)
    Public Delegate Sub StartDel(value As clsLocalDatabase.Schedule)
    Public Delegate Sub StopDel()
    ''' <summary>
    ''' Each setting is written only when it differs, so repeating the same schedule does not move
    ''' the window or retune.
    ''' </summary>
    Public Sub Playlist(value As clsLocalDatabase.Schedule)
        If InvokeRequired Then
            BeginInvoke(New PlaylistDel(AddressOf Playlist), value)
            Exit Sub
        End If
        ' The window is placed in one step, as frmMMS is. Set one value at a time, the window shown
        ' at size zero would first move at its smallest size (2 x 2), which Mono, less the borders,
        ' hands X as 65532 wide; X's answer to that step, read late on another thread, left it so.
        Dim place As Rectangle = Me.Bounds
        Select Case value.TVMode
            Case Server.TVMode.Full
                place = New Rectangle(ScreenXmin, ScreenYmin, ScreenXmax, ScreenYmax)
            Case Server.TVMode.Manual
                ' In Integrated mode, TVLeft and TVTop are offsets from the viewer window's
                ' position.
                place = New Rectangle(myViewer.Left + value.TVLeft, myViewer.Top + value.TVTop, value.TVWidth, value.TVHeight)
        End Select
        If Me.Bounds <> place Then Me.Bounds = place

        If (myPlayer.Player.SoundEnabled = True) Then
            If Me.Volume <> myPlayer.Player.SoundVolume Then
                Me.Volume = myPlayer.Player.SoundVolume
            End If
        Else
            If Me.Volume <> 0 Then Me.Volume = 0
        End If

        myLogging.LogDebug("frmTV Playlist, channel = " & Pptv1.Channel)
        If (Pptv1.Channel <> value.TVChannel) Then
            Pptv1.Channel = value.TVChannel
        End If

        myLogging.LogDebug("frmTV Playlist, TVInput = " & Pptv1.TVInput)
        If (Pptv1.TVInput <> myPlayer.Player.TVInput) Then
            Pptv1.TVInput = myPlayer.Player.TVInput
        End If
    End Sub
    Public Property TVInput As Server.TVInput
        Get
            Return Pptv1.TVInput
        End Get
        Set(value As Server.TVInput)
            Pptv1.TVInput = value
        End Set
    End Property
    Public Property Channel As Integer
        Get
            Return Pptv1.Channel
        End Get
        Set(value As Integer)
            Pptv1.Channel = value
        End Set
    End Property
    Public Property Volume As Integer
        Get
            ' Volume maps 0–100 onto the capture range -4000 to 0 in steps of 40. For example, 50
            ' becomes -2000, and -2000 reads back as 50.
            Return (4000 + Pptv1.ltmmCapture.Volume) / 40
        End Get
        Set(value As Integer)
            Pptv1.ltmmCapture.Volume = (0 - (100 - value)) * 40
        End Set
    End Property
    Private Sub frmTV_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Alt+F4 is marked handled.
        If e.Alt And (e.KeyValue = Keys.F4) Then
            e.Handled = True
        End If
    End Sub
    Private Sub frmTV_Leave(sender As Object, e As EventArgs) Handles Me.Leave
    End Sub

    Private Sub frmTV_Load(sender As Object, e As EventArgs) Handles Me.Load
        On Error Resume Next

        ' Callers on other threads drive this form, so cross-thread checks are turned off.
        Control.CheckForIllegalCrossThreadCalls = False
        Dim handler As New ThreadExceptionHandler()
        AddHandler Application.ThreadException, AddressOf handler.Application_ThreadException

        AddHandler KeyDown, New KeyEventHandler(AddressOf frmTV_KeyDown)
    End Sub
End Class
