''' <summary>
''' The connection settings dialog: which server to connect to (computer name and port), the
''' authentication string the server asks of players, and whether the connection is active (the
''' server calls the player) or passive (the player asks the server). The caller fills the four
''' values, shows the dialog and reads them back after OK.
''' </summary>
Public Class frmSettings

    Public Property ServerComputerName As String
        Get
            Return txtServerComputerName.Text
        End Get
        Set(ByVal value As String)
            txtServerComputerName.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The port as typed; text that is not a number fails the conversion here, as a stored one
    ''' does when frmMain reads the settings file.
    ''' </summary>
    Public Property ServerPortNumber As Integer
        Get
            Return CInt(txtServerPortNumber.Text)
        End Get
        Set(ByVal value As Integer)
            txtServerPortNumber.Text = CStr(value)
        End Set
    End Property

    Public Property ServerAuthenticationString As String
        Get
            Return txtServerAuthenticationString.Text
        End Get
        Set(ByVal value As String)
            txtServerAuthenticationString.Text = value
        End Set
    End Property

    Public Property ActiveConnection As Boolean
        Get
            Return chkActiveConnection.Checked
        End Get
        Set(ByVal value As Boolean)
            chkActiveConnection.Checked = value
        End Set
    End Property

End Class
