' Members of frmViewer that its other parts and the player call. Filled by the viewer issues:
' here each has the signature its callers need and the plainest body.
Partial Public Class frmViewer
    Inherits System.Windows.Forms.Form

    Public Sub AudioReset()
    End Sub

    Public Sub ImageStart(ByVal remotefilename As String, ByVal localfilename As String, ByVal animation As Server.PlaylistImageAnimation, ByVal animationspeed As Server.PlaylistImageAnimationSpeed)
    End Sub

    Public Sub ImageStop()
    End Sub

    Public Sub VideoStart(ByVal remotefilename As String, ByVal localfilename As String, ByVal cached As Boolean)
    End Sub

    Public Sub VideoStop()
    End Sub

    Public Sub AudioStart(ByVal remotefilename As String, ByVal localfilename As String, ByVal cached As Boolean)
    End Sub

    Public Sub AudioStop()
    End Sub

    Public Sub StartTicker(ByVal Schedule As clsLocalDatabase.Schedule)
    End Sub

    Public Sub StartPowerPoint()
    End Sub

    Public Sub StopPowerPoint()
    End Sub

    Public Sub ClosePowerPointSlideShows()
    End Sub

    Public Sub ClosePowerPointPresentations()
    End Sub

    Public Sub BringPowerPointToFront(ByVal presentationname As String)
    End Sub

    Private Sub ScanForSyncFiles(ByVal p As Microsoft.Office.Interop.PowerPoint.Presentation)
    End Sub

    Private Function AspectRatioSet(ByVal p As Microsoft.Office.Interop.PowerPoint.Presentation) As Boolean
        Return False
    End Function

    Private Sub SetAspectRatio(ByVal p As Microsoft.Office.Interop.PowerPoint.Presentation, Optional ByVal shape As Microsoft.Office.Interop.PowerPoint.Shape = Nothing)
    End Sub

    ''' <summary>Plays the next item of a layer on its own thread.</summary>
    Public Class NextItemThread
        Public Parent As frmViewer
        Public AssignmentType As Server.AssignmentType

        Public Sub StartThread()
            Parent.NextItem(AssignmentType)
        End Sub
    End Class

    ''' <summary>Moves the slide show on to a slide on its own thread.</summary>
    Public Class NextSlideThread
        Public Parent As frmViewer
        Public pos As Double

        Public Sub StartThread()
            Parent.NextSlide(pos)
        End Sub
    End Class
End Class
