<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.AxltmmPlayCtrl2 = New AxLTMMLib.AxltmmPlayCtrl()
        Me.AxltmmCaptureCtrl1 = New AxLTMMLib.AxltmmCaptureCtrl()
        CType(Me.AxltmmPlayCtrl2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AxltmmCaptureCtrl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'AxltmmPlayCtrl2
        '
        Me.AxltmmPlayCtrl2.Location = New System.Drawing.Point(46, 35)
        Me.AxltmmPlayCtrl2.Name = "AxltmmPlayCtrl2"
        Me.AxltmmPlayCtrl2.OcxState = CType(resources.GetObject("AxltmmPlayCtrl2.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxltmmPlayCtrl2.Size = New System.Drawing.Size(192, 192)
        Me.AxltmmPlayCtrl2.TabIndex = 3
        '
        'AxltmmCaptureCtrl1
        '
        Me.AxltmmCaptureCtrl1.Location = New System.Drawing.Point(46, 12)
        Me.AxltmmCaptureCtrl1.Name = "AxltmmCaptureCtrl1"
        Me.AxltmmCaptureCtrl1.OcxState = CType(resources.GetObject("AxltmmCaptureCtrl1.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxltmmCaptureCtrl1.Size = New System.Drawing.Size(192, 192)
        Me.AxltmmCaptureCtrl1.TabIndex = 4
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(284, 262)
        Me.Controls.Add(Me.AxltmmCaptureCtrl1)
        Me.Controls.Add(Me.AxltmmPlayCtrl2)
        Me.Name = "Form1"
        Me.Text = "Form1"
        CType(Me.AxltmmPlayCtrl2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AxltmmCaptureCtrl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents AxltmmPlayCtrl2 As AxLTMMLib.AxltmmPlayCtrl
    Friend WithEvents AxltmmCaptureCtrl1 As AxLTMMLib.AxltmmCaptureCtrl
End Class
