''' <summary>
''' The player's side of the connection to the server. Filled by the connection issue: here it
''' holds only the members the other files call, and never connects: it counts as connected once
''' a client id is set.
''' </summary>
Public Class clsServer
    Public ServerComputerName As String
    Public ServerPortNumber As Integer
    Public ServerPublicMachineName As String
    Public ServerAuthenticationString As String
    Public ServerActiveConnection As Boolean
    Public _clientid As Guid

    Public Function Connected() As Boolean
        Return _clientid <> Guid.Empty
    End Function

    Public Sub Start()
    End Sub

    Public Sub [Stop]()
    End Sub

    Public Sub StopServerConnection()
    End Sub

    Public Sub GetServerSettings()
    End Sub

    Public Sub LogPlayerMessage(ByVal EventType As EventLogEntryType, ByVal s As String)
    End Sub

    Public Sub ScreenCapture(ByVal id As Guid, ByVal handle As IntPtr)
    End Sub
End Class
