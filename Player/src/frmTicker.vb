' Shows a text band across the bottom of the screen and passes its text, speed, direction, font
' and colours straight through to Ticker1. Load makes the form as wide as ScreenXmax and gives
' Ticker1 zero height. Start then prepares Ticker1, sizes the form to Ticker1's height, pins it to
' the bottom and hands the animation to a new thread. That thread asks the form's own thread to
' show the window, then runs Ticker1's animation itself. Stop only hides the window; closing it
' disposes Ticker1.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Drawing


Public Class frmTicker
    Inherits System.Windows.Forms.Form
    Private _fm As frmMain
    Public Sub Start()
        PrepareTicker()
        ' The thread is a foreground thread at highest priority, so it keeps the process alive
        ' until Animate returns; its apartment state must be set before it starts.
        Dim threadAnimateTicker As New Thread(AddressOf AnimateTicker)
        threadAnimateTicker.SetApartmentState(ApartmentState.STA)
        threadAnimateTicker.IsBackground = False
        threadAnimateTicker.Priority = ThreadPriority.Highest
        threadAnimateTicker.Start()
    End Sub

    Private Sub PrepareTicker()
        'maak de ticker klaar en plaats deze op de bodem van het scherm
        myLogging.LogDebug("PrepareTicker (c1): ")
        Me.TopMost = True

        ' With False, Ticker1 is prepared without animating, and the form reads Ticker1's height
        ' only after this call.
        Ticker1.Animate(False, Me)

        Me.Height = Ticker1.Height
        myLogging.LogDebug("PrepareTicker (c2): " & Me.Height)
        myLogging.LogDebug("PrepareTicker (c3): " & Me.Bottom)
        ' The bottom edge lands on ScreenYmax: for example, with ScreenYmax 1080 and a height of
        ' 60, Top is 1020.
        Me.Top = ScreenYmax - Me.Height

        ' Ticker1 is stretched to the form's width, so the band covers the width set in Load.
        Ticker1.Width = (Me.Width)

    End Sub
    Public Sub AnimateTicker()
        ' This runs on the animation thread; the form is shown on its own thread.
        BeginInvoke(New MethodInvoker(Sub() Me.Visible = True))
        ' Animate(True) runs on this thread and not the form's, so the form's thread stays free to
        ' handle messages.
        Ticker1.Animate(True, Me)
    End Sub
    Public Sub [Stop]()
        ' Hiding leaves the animation thread and Ticker1 running; only FormClosing disposes
        ' Ticker1.
        Me.Hide()
    End Sub
    Private Sub frmTicker_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Ticker1.Dispose()
    End Sub
    Private Sub frmTicker_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Alt+F4 is marked handled.
        If e.Alt And (e.KeyValue = Keys.F4) Then
            e.Handled = True
        End If
    End Sub
    Private Sub frmTicker_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Cross-thread checks are off for the whole program, as the viewer's Load sets them.
        Control.CheckForIllegalCrossThreadCalls = False
        Dim handler As New ThreadExceptionHandler()
        AddHandler Application.ThreadException, AddressOf handler.Application_ThreadException
        Dim ArialFont As String = Nothing
        Dim installedFontCollection As System.Drawing.Text.InstalledFontCollection = New System.Drawing.Text.InstalledFontCollection()

        ' Get the array of FontFamily objects.
        Dim fontFamilies As FontFamily() = installedFontCollection.Families

        For Each CurrentFontFamily As FontFamily In fontFamilies
            If ArialFont Is Nothing Then ArialFont = CurrentFontFamily.Name
            If CurrentFontFamily.Name.ToUpper = "Arial" Then ArialFont = CurrentFontFamily.Name
        Next CurrentFontFamily

        ' These sizes hold only until PrepareTicker gives the form Ticker1's height.
        Me.Width = ScreenXmax
        Ticker1.Width = Me.Width
        Ticker1.Height = 0
        AddHandler KeyDown, New KeyEventHandler(AddressOf frmTicker_KeyDown)

    End Sub
    ''' <summary>
    ''' This property and those below read and write Ticker1 directly; the form keeps no copy.
    ''' </summary>
    Public Property TickerText() As String
        Get
            Return Ticker1.TickerText
        End Get
        Set(ByVal value As String)
            Ticker1.TickerText = value
        End Set
    End Property
    Public Property Speed() As Double
        Get
            Return Ticker1.Speed
        End Get
        Set(ByVal value As Double)
            Ticker1.Speed = value
        End Set
    End Property
    Public Property Direction() As Server.TickerDirection
        Get
            Return Ticker1.Direction
        End Get
        Set(ByVal value As Server.TickerDirection)
            Ticker1.Direction = value
        End Set
    End Property
    Public Property FontSize() As Double
        Get
            Return Ticker1.FontSize
        End Get
        Set(ByVal value As Double)
            Ticker1.FontSize = value
        End Set
    End Property
    Public Property FontFamily() As String
        Get
            Return Ticker1.FontFamily
        End Get
        Set(ByVal value As String)
            Ticker1.FontFamily = value
        End Set
    End Property
    Public Property Background() As Color
        Get
            Return Ticker1.TickerBackground
        End Get
        Set(ByVal value As Color)
            Ticker1.TickerBackground = value
        End Set
    End Property
    Public Property ForeGround() As Color
        Get
            Return Ticker1.TickerForeGround
        End Get
        Set(ByVal value As Color)
            Ticker1.TickerForeGround = value
        End Set
    End Property
    Private Sub frmTicker_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Logging is skipped while myLogging is Nothing.
        If Not myLogging Is Nothing Then
            myLogging.LogDebug("Resize event ticker " & Me.Top & " " & Me.Left & " " & Me.Width & " " & Me.Height)
        End If
    End Sub
End Class
