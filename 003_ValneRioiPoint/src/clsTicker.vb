''' <summary>
''' The ticker the viewer shows over its layers. Filled by the viewer issues: here it holds only
''' the members the viewer calls, with the plainest bodies.
''' </summary>
Public Class clsTicker
    Public Schedule As clsLocalDatabase.Schedule
    Public TickerText As String

    Public Sub [Stop]()
    End Sub

    Public Sub BringToFront()
    End Sub

    Public Sub ResetProperties()
    End Sub
End Class
