<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMMS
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
        Me.wmStream = New AxWMPLib.AxWindowsMediaPlayer()
        CType(Me.wmStream, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'wmStream
        '
        Me.wmStream.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wmStream.Location = New System.Drawing.Point(0, 0)
        Me.wmStream.Margin = New System.Windows.Forms.Padding(0)
        Me.wmStream.Name = "wmStream"
        Me.wmStream.Size = New System.Drawing.Size(292, 266)
        Me.wmStream.TabIndex = 0
        Me.wmStream.TabStop = False
        '
        'frmMMS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(292, 266)
        Me.Controls.Add(Me.wmStream)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMMS"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmMMS"
        Me.TopMost = True
        CType(Me.wmStream, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents wmStream As AxWMPLib.AxWindowsMediaPlayer
End Class
