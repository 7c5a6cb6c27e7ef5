''' <summary>
''' The streaming video window. Filled by the viewer issues: here it holds only the members the
''' viewer calls, with the plainest bodies.
''' </summary>
Public Class frmMMS
    Inherits System.Windows.Forms.Form

    Public Delegate Sub PlaylistDel(ByVal value As clsLocalDatabase.Schedule)

    Public Sub MMSStart(ByVal value As clsLocalDatabase.Schedule)
    End Sub

    Public Sub [Stop]()
    End Sub

    Public Function IsDifferent(ByVal value As clsLocalDatabase.Schedule) As Boolean
        Return False
    End Function
End Class
