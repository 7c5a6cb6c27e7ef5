''' <summary>
''' Herbruikbaar image pagina.
''' </summary>
''' <remarks>
''' Wordt gebruikt voor het afspelen van de images.
''' </remarks>
''' 
''' 
Public Class ucWPFImage
    ''' <summary>
    ''' Alternates between 1 and 2 so consecutive images go to alternate slots; ShowNextImage flips
    ''' it before use, so after a Reset the first update is sent with id 2 and the next with id 1.
    ''' </summary>
    Private ImageIndex As Integer = 1
    Public LastImageFilename As String = ""
    ''' <summary>
    ''' Load state: 0 after Reset, 1 once an image has been started or shown, and 2 after
    ''' LoadNextImage.
    ''' </summary>
    Public LoadedCount As Integer = 0
    Public myPlayer As clsPlayer

    Private Sub ucWPFImage_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Both image slots start fully transparent, so nothing is visible until an image is shown.
        Image1.Opacity = 0
        Image2.Opacity = 0

    End Sub
    ''' <summary>
    ''' Returns to the fresh state: the slot counter goes back to 1, both sources are cleared and
    ''' LoadedCount is 0.
    ''' </summary>
    Public Sub Reset()
        ImageIndex = 1
        Image1.Source = Nothing
        Image2.Source = Nothing
        LastImageFilename = ""
        LoadedCount = 0
    End Sub
    Public Sub StartImage(ByVal RemoteFilename As String, ByVal LocalFilename As String, ByVal Animation As Server.PlaylistImageAnimation, ByVal AnimationSpeed As ValneRio.IPoint.Server.PlaylistImageAnimationSpeed)
        ShowNextImage(RemoteFilename, LocalFilename, Animation, AnimationSpeed)
        LastImageFilename = LocalFilename
        LoadedCount = 1
    End Sub

    Public Sub LoadNextImage(ByVal filename As String)
        LoadedCount = 2
    End Sub
    ''' <summary>
    ''' Bundles one update's arguments so they can reach a new thread, whose ThreadStart delegate
    ''' takes no parameters.
    ''' </summary>
    Private Class clsImageUpdate
        Dim _id As Byte
        Dim _remotefilename As String
        Dim _localfilename As String
        Dim _animation As ValneRio.IPoint.Server.PlaylistImageAnimation
        Dim _animationspeed As ValneRio.IPoint.Server.PlaylistImageAnimationSpeed

        Public Sub New(ByVal id As Byte, ByVal RemoteFilename As String, ByVal LocalFilename As String, ByVal Animation As Server.PlaylistImageAnimation, ByVal AnimationSpeed As ValneRio.IPoint.Server.PlaylistImageAnimationSpeed)
            _id = id
            _remotefilename = RemoteFilename
            _localfilename = LocalFilename
            _animation = Animation
            _animationspeed = AnimationSpeed

        End Sub
        Public Sub Run()

        End Sub

    End Class
    Public Sub ImageUpdate(ByVal id As Byte, ByVal RemoteFilename As String, ByVal LocalFilename As String, ByVal Animation As Server.PlaylistImageAnimation, ByVal AnimationSpeed As ValneRio.IPoint.Server.PlaylistImageAnimationSpeed)
        Dim imageUpD As New clsImageUpdate(id, RemoteFilename, LocalFilename, Animation, AnimationSpeed)
        ' Run executes on its own single-threaded-apartment thread, which is the apartment WPF
        ' objects need; as a foreground thread it keeps the process alive until it finishes.
        Dim thr As New Threading.Thread(AddressOf imageUpD.Run)
        thr.SetApartmentState(Threading.ApartmentState.STA)
        thr.IsBackground = False
        thr.Priority = Threading.ThreadPriority.BelowNormal
        thr.Start()
    End Sub
    Public Sub ShowNextImage(ByVal RemoteFilename As String, ByVal LocalFilename As String, ByVal Animation As Server.PlaylistImageAnimation, ByVal AnimationSpeed As ValneRio.IPoint.Server.PlaylistImageAnimationSpeed)
        Dim err$ = ""
        ' Toggle example: an ImageIndex of 1 becomes 2 and 2 becomes 1, and the new value is
        ' passed on as the update's id.
        If ImageIndex = 1 Then
            ImageIndex = 2
        Else
            ImageIndex = 1
        End If
        ImageUpdate(CType(ImageIndex, Byte), RemoteFilename, LocalFilename, Animation, AnimationSpeed)
        LastImageFilename = LocalFilename
        If err = "" Then
            LoadedCount = 1
        End If


    End Sub


End Class
