''' <summary>
''' Serializable snapshot of a directory: its name, an existence flag, its UTC creation time, and
''' arrays of child files and directories. GetFiles and GetDirectories read the same backing arrays
''' as the Files and Directories properties, so setting a property changes what the Get methods
''' return, and both give Nothing until set.
''' </summary>
<Serializable()> _
Public Class IODirectoryInfo
    Public Name As String
    Public Exists As Boolean
    Private _Files() As IOFileInfo
    Private _Directories() As IODirectoryInfo
    Public CreationTimeUtc As DateTime

    Public Function GetFiles() As IOFileInfo()
        Return _Files
    End Function

    Public Function GetDirectories() As IODirectoryInfo()
        Return _Directories
    End Function

    Public Property Files() As IOFileInfo()
        Get
            Return _Files
        End Get
        Set(ByVal Value As IOFileInfo())
            _Files = Value
        End Set
    End Property

    Public Property Directories() As IODirectoryInfo()
        Get
            Return _Directories
        End Get
        Set(ByVal Value As IODirectoryInfo())
            _Directories = Value
        End Set
    End Property

End Class
