''' <summary>
''' One layer of the viewer (presentation, audio, video signal, ticker, streaming video): the
''' schedule it plays and its scheduler, which takes the layer's current schedule from the local
''' database. The PowerPoint members have the plainest bodies.
''' </summary>
Public Class clsPlayerLayer
    Public ReadOnly AssignmentType As Server.AssignmentType
    Public Playlist As clsLocalDatabase.Schedule
    Public NextPlaylist As clsLocalDatabase.Schedule
    Public PlaylistItems As Collection
    Public Scheduler As frmViewer.clsScheduler
    Public UpdatedPlaylist As Boolean
    Public UpdatedPlaylistItems As Boolean
    ''' <summary>The running ticker's text: frmViewer.TickerText.</summary>
    Public Property TickerText As String
        Get
            Return myViewer.TickerText
        End Get
        Set(ByVal value As String)
            myViewer.TickerText = value
        End Set
    End Property

    Public Sub New(ByVal AssignmentType As Server.AssignmentType)
        Me.AssignmentType = AssignmentType
        Scheduler = New frmViewer.clsScheduler(AssignmentType)
    End Sub

    Public Sub Dispose()
        Scheduler.Dispose()
    End Sub

    Public Sub KillPowerPoint()
    End Sub

    Public Sub ActivatePowerPoint()
    End Sub
End Class
