<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettings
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
        Me.lblServerComputerName = New System.Windows.Forms.Label()
        Me.txtServerComputerName = New System.Windows.Forms.TextBox()
        Me.lblServerPortNumber = New System.Windows.Forms.Label()
        Me.nudServerPortNumber = New System.Windows.Forms.NumericUpDown()
        Me.lblServerAuthenticationString = New System.Windows.Forms.Label()
        Me.txtServerAuthenticationString = New System.Windows.Forms.TextBox()
        Me.chkActiveConnection = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        CType(Me.nudServerPortNumber, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblServerComputerName
        '
        Me.lblServerComputerName.AutoSize = True
        Me.lblServerComputerName.Location = New System.Drawing.Point(12, 15)
        Me.lblServerComputerName.Name = "lblServerComputerName"
        Me.lblServerComputerName.Text = "Server computer name"
        '
        'txtServerComputerName
        '
        Me.txtServerComputerName.Location = New System.Drawing.Point(160, 12)
        Me.txtServerComputerName.Name = "txtServerComputerName"
        Me.txtServerComputerName.Size = New System.Drawing.Size(200, 20)
        Me.txtServerComputerName.TabIndex = 0
        '
        'lblServerPortNumber
        '
        Me.lblServerPortNumber.AutoSize = True
        Me.lblServerPortNumber.Location = New System.Drawing.Point(12, 41)
        Me.lblServerPortNumber.Name = "lblServerPortNumber"
        Me.lblServerPortNumber.Text = "Server port number"
        '
        'nudServerPortNumber
        '
        Me.nudServerPortNumber.Location = New System.Drawing.Point(160, 38)
        Me.nudServerPortNumber.Maximum = New Decimal(New Integer() {65535, 0, 0, 0})
        Me.nudServerPortNumber.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudServerPortNumber.Name = "nudServerPortNumber"
        Me.nudServerPortNumber.Size = New System.Drawing.Size(80, 20)
        Me.nudServerPortNumber.TabIndex = 1
        '
        'lblServerAuthenticationString
        '
        Me.lblServerAuthenticationString.AutoSize = True
        Me.lblServerAuthenticationString.Location = New System.Drawing.Point(12, 67)
        Me.lblServerAuthenticationString.Name = "lblServerAuthenticationString"
        Me.lblServerAuthenticationString.Text = "Authentication string"
        '
        'txtServerAuthenticationString
        '
        Me.txtServerAuthenticationString.Location = New System.Drawing.Point(160, 64)
        Me.txtServerAuthenticationString.Name = "txtServerAuthenticationString"
        Me.txtServerAuthenticationString.Size = New System.Drawing.Size(200, 20)
        Me.txtServerAuthenticationString.TabIndex = 2
        Me.txtServerAuthenticationString.UseSystemPasswordChar = True
        '
        'chkActiveConnection
        '
        Me.chkActiveConnection.AutoSize = True
        Me.chkActiveConnection.Location = New System.Drawing.Point(160, 92)
        Me.chkActiveConnection.Name = "chkActiveConnection"
        Me.chkActiveConnection.TabIndex = 3
        Me.chkActiveConnection.Text = "Active connection"
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Location = New System.Drawing.Point(204, 124)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(285, 124)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        '
        'frmSettings
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(372, 159)
        Me.Controls.Add(Me.lblServerComputerName)
        Me.Controls.Add(Me.txtServerComputerName)
        Me.Controls.Add(Me.lblServerPortNumber)
        Me.Controls.Add(Me.nudServerPortNumber)
        Me.Controls.Add(Me.lblServerAuthenticationString)
        Me.Controls.Add(Me.txtServerAuthenticationString)
        Me.Controls.Add(Me.chkActiveConnection)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Connection settings"
        Me.TopMost = True
        CType(Me.nudServerPortNumber, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblServerComputerName As System.Windows.Forms.Label
    Friend WithEvents txtServerComputerName As System.Windows.Forms.TextBox
    Friend WithEvents lblServerPortNumber As System.Windows.Forms.Label
    Friend WithEvents nudServerPortNumber As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblServerAuthenticationString As System.Windows.Forms.Label
    Friend WithEvents txtServerAuthenticationString As System.Windows.Forms.TextBox
    Friend WithEvents chkActiveConnection As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
