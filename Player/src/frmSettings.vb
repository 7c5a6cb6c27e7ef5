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
    ''' The port: its field holds only a port number (1 to 65535).
    ''' </summary>
    Public Property ServerPortNumber As Integer
        Get
            Return CInt(nudServerPortNumber.Value)
        End Get
        Set(ByVal value As Integer)
            nudServerPortNumber.Value = value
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
