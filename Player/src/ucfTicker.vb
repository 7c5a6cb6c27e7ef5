''' <summary>
''' Herbruikbaar ticker pagina.
''' </summary>
''' <remarks>
''' De ucTicker bevat de WPF <see cref="System.Windows.Controls.TextBlock"/>.
''' Deze wordt gehost in de <see cref="System.Windows.Forms.Integration.ElementHost"/> control.
''' </remarks>
''' 
''' 
Public Class ucfTicker
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' da animates the TextBlock's Margin in BEFOREAnimateTicker, and its Completed event restarts
    ''' the scroll cycle; da2 only receives a duration and From/To values there.
    ''' </summary>
    Public WithEvents da As New System.Windows.Media.Animation.ThicknessAnimation
    Public WithEvents da2 As New System.Windows.Media.Animation.DoubleAnimation
    Dim _text$ = ""
    Dim _speed As Double = 1
    Dim _fontsize As Double = 30
    Dim _fontfamily As New System.Windows.Media.FontFamily("Arial")
    Dim _foreground As Drawing.Color = Drawing.Color.White
    Dim _background As Drawing.Color = Drawing.Color.Black
    Dim _location As Server.TickerLocation = Server.TickerLocation.Bottom
    Dim _direction As Server.TickerDirection = Server.TickerDirection.RightToLeft
    ''' <summary>
    ''' Holds the X animation built for each scroll in AnimateTicker; because it is declared
    ''' WithEvents, each new assignment moves the Completed handler to the new animation.
    ''' </summary>
    Dim WithEvents daX As System.Windows.Media.Animation.DoubleAnimation
    ''' <summary>
    ''' Works as a one-shot trigger: Animate(True) arms it at 10 ms, and Elapsed stops it and queues
    ''' AnimateTicker(True).
    ''' </summary>
    Dim WithEvents timerAnimation As New Timers.Timer
    ''' <summary>
    ''' The hosting form, kept from the last Animate call that passed a form; AnimateTicker sets its
    ''' colour, height and vertical position.
    ''' </summary>
    Private _form As frmTicker

    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As Integer) As Integer

    Public Delegate Sub ShowDelegate(ByRef f As Form)

    Public Delegate Sub AnimateDelegate(ByVal Run As Boolean)

    Dim _FormShown As Boolean

    ''' <summary>
    ''' Exposes the location enum as a Double; the setter converts the value to the enum's integer
    ''' value, and AnimateTicker compares it with the enum cases.
    ''' </summary>
    Public Property TickerLocation() As Double
        Get
            Return CType(_location, Integer)
        End Get
        Set(ByVal value As Double)
            _location = CType(value, Server.TickerLocation)
        End Set
    End Property

    Public Property TickerText() As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value
        End Set
    End Property

    Public Property Speed() As Double
        Get
            Return _speed
        End Get
        Set(ByVal value As Double)
            _speed = value
        End Set
    End Property
    ''' <summary>
    ''' Same Double-to-enum conversion as TickerLocation; AnimateTicker treats any value other than
    ''' LeftToRight as right-to-left.
    ''' </summary>
    Public Property Direction() As Double
        Get
            Return CType(_direction, Integer)
        End Get
        Set(ByVal value As Double)
            _direction = CType(value, Server.TickerDirection)
        End Set
    End Property
    Public Property FontSize() As Double
        Get
            Return _fontsize
        End Get
        Set(ByVal value As Double)
            _fontsize = value
        End Set
    End Property

    Public Property FontFamily() As String
        Get
            Return _fontfamily.ToString
        End Get
        Set(ByVal value As String)
            ' Any exception from the FontFamily constructor, for example on a null name, is
            ' swallowed, so the previous family stays in use.
            Try
                Dim ff As New System.Windows.Media.FontFamily(value)
                If ff Is Nothing Then
                    myLogging.LogEvent("Font " & value & " not found.", EventLogEntryType.Error)
                Else
                    _fontfamily = ff
                End If
            Catch ex As Exception

            End Try
        End Set
    End Property
    Public Property TickerBackground() As Drawing.Color
        Get
            Return _background
        End Get
        Set(ByVal value As Drawing.Color)
            _background = value
        End Set
    End Property
    Public Property TickerForeGround() As Drawing.Color
        Get
            Return _foreground
        End Get
        Set(ByVal value As Drawing.Color)
            _foreground = value
        End Set
    End Property
    Public Sub ShowTicker(ByRef f As Object)
        Dim s As New ShowDelegate(AddressOf ShowRun)
        ' Queues ShowRun on the dispatcher that owns the hosted WPF control at Send, its highest
        ' priority; BeginInvoke returns at once, and the form is shown later on that dispatcher's
        ' thread.
        UserControl11.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Send, s, f)
    End Sub

    Public Sub StopTicker()
        On Error Resume Next
        ' Shuts the dispatcher down asynchronously; after that, work queued through it by
        ' ShowTicker, Animate or AnimateThread no longer runs, and errors are ignored.
        UserControl11.Dispatcher.BeginInvokeShutdown(System.Windows.Threading.DispatcherPriority.Normal)
    End Sub

    Public Sub ShowRun(ByRef f As System.Windows.Forms.Form)
        f.Show()
        f.BringToFront()
    End Sub

    Public Sub Animate(ByVal Run As Boolean, ByVal f As frmTicker)
        Try
            If f IsNot Nothing Then
                _form = f
            End If
            ' With Run False, one layout pass is queued without starting motion; with Run True,
            ' the timer is armed so that its Elapsed handler starts the scroll about 10 ms later.
            ' If f is Nothing, the earlier form is kept.
            If Run = False Then
                Dim a As New AnimateDelegate(AddressOf AnimateTicker)
                UserControl11.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Send, a, False)
            Else
                timerAnimation.Interval = 10
                timerAnimation.Enabled = True
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''New Code To Improve ticker code
    Private Sub AnimateTicker(ByVal run As Boolean)
        Try
            ' The text is painted in the background colour at first, so it stays invisible on a
            ' layout-only pass; the run branch switches it to _foreground.
            UserControl11.Ticker.Foreground = ConvertToBrush(_background)

            UserControl11.Ticker.Background = ConvertToBrush(_background)
            Me.BackColor = _background
            Try
                ' Transparent is skipped for the form's colour, and any exception from this
                ' assignment is caught here so that layout continues.
                If _background <> Drawing.Color.Transparent Then
                    _form.BackColor = _background
                End If
            Catch
            End Try
            Dim text$ = _text
            UserControl11.Width = 0
            text = GetFixedTickerText(text)
            text = OneLineText(text)
            UserControl11.Ticker.Text = OneLineText(text)
            UserControl11.Ticker.FontFamily = _fontfamily
            UserControl11.Ticker.FontSize = _fontsize
            ' Forces a synchronous layout pass so that ActualWidth and ActualHeight below reflect
            ' the new text, font and size.
            UserControl11.Ticker.UpdateLayout()

            'to force the actual width to be calculated
            UserControl11.Width = UserControl11.Ticker.ActualWidth
            ' The rendered width of the text sets both the scroll distance and the off-screen
            ' start and end positions.
            Dim tickerActualWidth As Double = UserControl11.Ticker.ActualWidth
            ElementHost1.Width = Me.Width
            ElementHost1.Height = UserControl11.Ticker.ActualHeight
            ' The height must be set before the Select below, because the bottom position uses
            ' _form.Height.
            Me.Height = UserControl11.Ticker.ActualHeight + 0
            _form.Height = Me.Height

            ' Only Top and Bottom move the form; any other location leaves _form.Top unchanged.
            Select Case TickerLocation
                Case Server.TickerLocation.Top
                    _form.Top = 0
                Case Server.TickerLocation.Bottom
                    ' Example: with ScreenYmax 1080 and a form height of 40, Top becomes 1040, so
                    ' the strip sits flush with the bottom edge.
                    _form.Top = ScreenYmax - _form.Height
            End Select

            'to set it again?

            UserControl11.Width = tickerActualWidth
            ' Short text still gets a control at least as wide as the strip, so the background
            ' fills the whole width.
            If UserControl11.Width < Me.Width Then
                UserControl11.Width = Me.Width
            End If
            ElementHost1.Width = Me.Width

            Dim _tickerSpeed As Double
            ' Converts Speed into milliseconds per pixel of travel: Speed 50 gives 10 and Speed 0
            ' gives 20, while Speed 100 or more gives 0 or less, which is clamped to 1 on the next
            ' line.
            _tickerSpeed = (100 - _speed) / 5
            If _tickerSpeed <= 0 Then _tickerSpeed = 1
            If run = True Then
                UserControl11.Ticker.Foreground = ConvertToBrush(_foreground)
                UserControl11.Ticker.Background = ConvertToBrush(_background)
                Me.BackColor = _background
                Dim sb As System.Windows.Media.Animation.Storyboard = New System.Windows.Media.Animation.Storyboard()
                ' The travel is the strip width plus the text width, so the text goes fully
                ' off-screen at both ends; for example, a width of 1920, text of 1000 and Speed 50
                ' give 2920 × 10 = 29200 ms.
                Dim d1 As System.Windows.Duration = New System.Windows.Duration(TimeSpan.FromMilliseconds((Me.Width + tickerActualWidth) * _tickerSpeed))
                ' LeftToRight moves X from -textWidth, just off the left edge, to Me.Width; every
                ' other direction runs the reverse path.
                Select Case _direction
                    Case Server.TickerDirection.LeftToRight
                        daX = New System.Windows.Media.Animation.DoubleAnimation(-tickerActualWidth, Me.Width, d1)
                    Case Else
                        daX = New System.Windows.Media.Animation.DoubleAnimation(Me.Width, -tickerActualWidth, d1)
                End Select
                ' Begin(UserControl11.Ticker) resolves "TickerTransform" in that element's name
                ' scope, so the animation drives that TranslateTransform's X.
                System.Windows.Media.Animation.Storyboard.SetTargetName(daX, "TickerTransform")
                System.Windows.Media.Animation.Storyboard.SetTargetProperty(daX, New System.Windows.PropertyPath(System.Windows.Media.TranslateTransform.XProperty))
                sb.Children.Add(daX)
                ' A fresh storyboard is built on every run; when daX completes, daX_Completed
                ' fires and schedules the next run.
                sb.Begin(UserControl11.Ticker)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Margin-based variant: the text is moved by animating the left margin from the strip width to
    ''' -textWidth, with the right margin offsetting it.
    ''' </summary>
    Private Sub BEFOREAnimateTicker(ByVal run As Boolean)
        Try
            UserControl11.Ticker.Foreground = ConvertToBrush(_background)

            UserControl11.Ticker.Background = ConvertToBrush(_background)
            Me.BackColor = _background
            _form.BackColor = _background
            UserControl11.Ticker.Text = OneLineText(_text)
            UserControl11.Ticker.FontFamily = _fontfamily
            UserControl11.Ticker.FontSize = _fontsize
            UserControl11.Ticker.UpdateLayout()

            'to force the actual width to be calculated
            Dim tickerActualWidth As Double = UserControl11.Ticker.ActualWidth
            ElementHost1.Width = Me.Width
            ElementHost1.Height = UserControl11.Ticker.ActualHeight
            Me.Height = UserControl11.Ticker.ActualHeight + 0
            _form.Height = Me.Height

            Select Case TickerLocation
                Case Server.TickerLocation.Top
                    _form.Top = 0
                Case Server.TickerLocation.Bottom
                    _form.Top = ScreenYmax - _form.Height
            End Select

            'to set it again?

            UserControl11.Width = tickerActualWidth
            If UserControl11.Width < Me.Width Then
                UserControl11.Width = Me.Width
            End If
            ElementHost1.Width = Me.Width

            Dim _tickerSpeed As Double
            _tickerSpeed = (100 - _speed) / 5
            If _tickerSpeed <= 0 Then _tickerSpeed = 1
            ' ok lets set the animation based on the screen  length
            da.Duration = New System.Windows.Duration(TimeSpan.FromMilliseconds((Me.Width + tickerActualWidth) * _tickerSpeed))
            da2.Duration = New System.Windows.Duration(TimeSpan.FromMilliseconds((Me.Width + tickerActualWidth) * _tickerSpeed))
            ' TimeSpan.Milliseconds is only the 0–999 millisecond component of the duration, not
            ' its total length.
            Console.WriteLine(da.Duration.TimeSpan.Milliseconds)
            ' Example: with width 1920 and text 1000, the margin goes from (1920,0,-1000,0) to
            ' (-1000,0,1000,0).
            da.From = New Windows.Thickness(Me.Width, 0, -tickerActualWidth, 0)
            da.To = New Windows.Thickness(-tickerActualWidth, 0, tickerActualWidth, 0)

            da2.From = Me.Width
            da2.To = 0

            If run = True Then
                UserControl11.Ticker.Foreground = Me.ConvertToBrush(_foreground)
                UserControl11.Ticker.Background = Me.ConvertToBrush(_background)
                Me.BackColor = _background
                _form.BackColor = _background
                UserControl11.Ticker.BeginAnimation(System.Windows.Controls.TextBlock.MarginProperty, da)
            End If

        Catch

        End Try

    End Sub

    Private Sub da_Completed(ByVal sender As Object, ByVal e As System.EventArgs) Handles da.Completed
        ' Passing Nothing to Animate keeps the current form in _form and restarts the timer for the
        ' next scroll.
        Dim t As New System.Threading.Thread(AddressOf _form.AnimateTicker)
        ' The thread is STA, foreground and at highest priority, the same as in daX_Completed.
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.IsBackground = False
        t.Priority = System.Threading.ThreadPriority.Highest
        t.Start()
        Animate(True, Nothing)
    End Sub
    ''' <summary>
    ''' Copies all four ARGB channels into a new brush; for example, opaque white (255,255,255,255)
    ''' gives an opaque white brush. Any error is skipped by On Error Resume Next.
    ''' </summary>
    Public Function ConvertToBrush(ByVal c As System.Drawing.Color) As System.Windows.Media.Brush
        On Error Resume Next
        Dim clr As System.Windows.Media.Color = New System.Windows.Media.Color
        Dim sb As System.Windows.Media.SolidColorBrush = New System.Windows.Media.SolidColorBrush
        clr = Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B)
        sb.Color = clr
        Return sb
    End Function
    ''' <summary>
    ''' Only AliceBlue maps to a predefined WPF brush; for any other colour the function reaches End
    ''' Function and returns Nothing.
    ''' </summary>
    Public Function ConvertToBrush2(ByVal c As System.Drawing.Color) As System.Windows.Media.Brush
        Dim s$ = c.ToString
        Select Case c
            Case Drawing.Color.AliceBlue
                Return System.Windows.Media.Brushes.AliceBlue
        End Select


    End Function
    Private Sub timerAnimation_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timerAnimation.Elapsed
        ' Stopping and disabling the timer makes it fire once per arming, so each Animate(True)
        ' starts exactly one scroll.
        timerAnimation.Stop()
        timerAnimation.Enabled = False
        Dim t As New AnimateThread
        t.value = True
        t._me = Me
        Dim thr As New System.Threading.Thread(AddressOf t.StartThread)
        thr.Start()
    End Sub

    ''' <summary>
    ''' Carries the target control into a parameterless thread start so that the Elapsed handler can
    ''' hand the work off.
    ''' </summary>
    Public Class AnimateThread
        Public value As Boolean
        Public _me As ucfTicker

        Public Sub StartThread()
            Try
                ''2007-09-21 changed back to BeginInvoke, InvokeShutdown stops Msgloop working
                Dim d As New AnimateDelegate(AddressOf _me.AnimateTicker)
                ' WPF elements may only be touched on the thread that owns them, so
                ' AnimateTicker(True) is queued on that dispatcher; any exception here is
                ' swallowed.
                _me.UserControl11.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Send, d, True)

            Catch ex As Exception

            End Try
        End Sub
    End Class

    Private Sub ucfTicker_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Alt+F4 is marked as handled.
        If e.Alt And e.KeyValue = Keys.F4 Then
            e.Handled = True
        End If
    End Sub

    Private Sub ucfTicker_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Together with the Handles clause, this registers the same handler a second time, so it
        ' runs twice per KeyDown; setting Handled twice has the same effect as setting it once.
        AddHandler Me.KeyDown, AddressOf ucfTicker_KeyDown
    End Sub

    ''' <summary>
    ''' Runs at the end of each storyboard scroll and continues the loop: _form.AnimateTicker runs
    ''' on a new thread, and Animate rearms the timer, which builds the next scroll.
    ''' </summary>
    Private Sub daX_Completed(ByVal sender As Object, ByVal e As System.EventArgs) Handles daX.Completed
        Dim t As New System.Threading.Thread(AddressOf _form.AnimateTicker)
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.IsBackground = False
        t.Priority = System.Threading.ThreadPriority.Highest
        t.Start()
        Animate(True, Nothing)
    End Sub

End Class
