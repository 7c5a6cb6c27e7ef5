<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTicker
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim ThicknessAnimation1 As System.Windows.Media.Animation.ThicknessAnimation = New System.Windows.Media.Animation.ThicknessAnimation()
        Dim DoubleAnimation1 As System.Windows.Media.Animation.DoubleAnimation = New System.Windows.Media.Animation.DoubleAnimation()
        Me.Ticker1 = New ValneRio.iPoint.ucfTicker()
        Me.SuspendLayout()
        '
        'Ticker1
        '
        Me.Ticker1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Ticker1.BackColor = System.Drawing.Color.Black
        Me.Ticker1.da = ThicknessAnimation1
        Me.Ticker1.da2 = DoubleAnimation1
        Me.Ticker1.Direction = 2.0R
        Me.Ticker1.FontFamily = "Arial"
        Me.Ticker1.FontSize = 30.0R
        Me.Ticker1.Location = New System.Drawing.Point(0, 0)
        Me.Ticker1.Margin = New System.Windows.Forms.Padding(0)
        Me.Ticker1.Name = "Ticker1"
        Me.Ticker1.Size = New System.Drawing.Size(569, 167)
        Me.Ticker1.Speed = 1.0R
        Me.Ticker1.TabIndex = 0
        Me.Ticker1.TickerBackground = System.Drawing.Color.Black
        Me.Ticker1.TickerForeGround = System.Drawing.Color.Black
        Me.Ticker1.TickerLocation = 2.0R
        Me.Ticker1.TickerText = ""
        '
        'frmTicker
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(569, 167)
        Me.Controls.Add(Me.Ticker1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmTicker"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Form1"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Ticker1 As ValneRio.iPoint.ucfTicker
End Class
