' Stand-in for the maker's library (ValneRio.Library), which is not to be had: the entry object
' with its licensing part and the OEM names shown in the about window.
Public Class Application

    Public ReadOnly Property Licensing As New Licensing

    Public ReadOnly Property OEMProductName As String = "iPoint"

    Public ReadOnly Property OEMProductLongName As String = "iPoint Enterprise Edition"

    Public ReadOnly Property OEMAboutImage As System.Drawing.Image = Nothing

End Class
