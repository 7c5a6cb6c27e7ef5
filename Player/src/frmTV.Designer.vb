<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTV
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
        Me.Pptv1 = New ValneRio.iPoint.PPTV()
        Me.SuspendLayout()
        '
        'Pptv1
        '
        Me.Pptv1.Channel = 0
        Me.Pptv1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Pptv1.Location = New System.Drawing.Point(0, 0)
        Me.Pptv1.Margin = New System.Windows.Forms.Padding(0)
        Me.Pptv1.Name = "Pptv1"
        Me.Pptv1.Size = New System.Drawing.Size(292, 266)
        Me.Pptv1.TabIndex = 0
        Me.Pptv1.TVInput = ValneRio.iPoint.PPTV.TVInputMode.Cable
        Me.Pptv1.Volume = -600
        '
        'frmTV
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(292, 266)
        Me.Controls.Add(Me.Pptv1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmTV"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmTV"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Pptv1 As ValneRio.iPoint.PPTV
End Class
