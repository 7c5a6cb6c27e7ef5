''' <summary>
''' Serializable record of one file: its name, full path, three UTC timestamps and attributes stored
''' as an integer.
''' </summary>
<Serializable()> _
Public Class IOFileInfo
    Public Name As String
    Public FullName As String
    Public CreationTimeUTC As DateTime
    Public LastAccessTimeUTC As DateTime
    Public LastWriteTimeUTC As DateTime
    Public Attributes As Integer
End Class
