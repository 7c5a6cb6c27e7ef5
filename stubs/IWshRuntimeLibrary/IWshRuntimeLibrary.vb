' Stand-in for the Windows Script Host object model (IWshRuntimeLibrary) used to make shortcut
' (.lnk) files. A shortcut here keeps what it is given, and Save writes no file: shortcuts and the
' Startup folder mean nothing here.
Namespace Global.IWshRuntimeLibrary

    Public Class WshShellClass
        Public Function CreateShortcut(ByVal PathLink As String) As IWshShortcut
            Return New IWshShortcut With {.FullName = PathLink}
        End Function
    End Class

    Public Class IWshShortcut
        Public Property FullName As String
        Public Property WindowStyle As Integer
        Public Property TargetPath As String
        Public Property WorkingDirectory As String
        Public Property Description As String

        Public Sub Save()
        End Sub
    End Class

End Namespace
