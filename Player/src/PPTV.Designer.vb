<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class PPTV
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PPTV))
        Me.ltmmCapture = New AxLTMMLib.AxltmmCaptureCtrl()
        CType(Me.ltmmCapture,System.ComponentModel.ISupportInitialize).BeginInit
        Me.SuspendLayout
        '
        'ltmmCapture
        '
        Me.ltmmCapture.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ltmmCapture.Location = New System.Drawing.Point(0,0)
        Me.ltmmCapture.Margin = New System.Windows.Forms.Padding(0)
        Me.ltmmCapture.Name = "ltmmCapture"
        Me.ltmmCapture.OcxState = CType(resources.GetObject("ltmmCapture.OcxState"),System.Windows.Forms.AxHost.State)
        Me.ltmmCapture.Size = New System.Drawing.Size(400,300)
        Me.ltmmCapture.TabIndex = 4
        '
        'PPTV
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!,13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ltmmCapture)
        Me.Name = "PPTV"
        Me.Size = New System.Drawing.Size(400,300)
        CType(Me.ltmmCapture,System.ComponentModel.ISupportInitialize).EndInit
        Me.ResumeLayout(false)

End Sub

    Public WithEvents ltmmCapture As AxLTMMLib.AxltmmCaptureCtrl
End Class
