''' <summary>
''' Converts a System.Drawing colour into a WPF SolidColorBrush and applies it as the control's
''' Foreground when yForeground is set. ConvertToBrush copies the alpha, red, green and blue
''' channels unchanged, so a colour's transparency carries over to the brush.
''' </summary>
Public Class ucTicker

    Dim _timer As New System.Timers.Timer(1000)
    Public xForeground As System.Drawing.Color

    Public Property yForeground() As System.Drawing.Color
        Get
        End Get
        Set(ByVal Value As System.Drawing.Color)
            Me.Foreground = Me.ConvertToBrush(Value)
        End Set
    End Property

    Public Function ConvertToBrush(ByVal c As System.Drawing.Color) As System.Windows.Media.Brush
        On Error Resume Next
        Dim clr As System.Windows.Media.Color = New System.Windows.Media.Color
        Dim sb As System.Windows.Media.SolidColorBrush = New System.Windows.Media.SolidColorBrush
        clr = Windows.Media.Color.FromArgb(c.A, c.R, c.G, c.B)
        sb.Color = clr
        Return sb
    End Function

    Private Delegate Sub DummyDelegate()

End Class
