''' <summary>
''' Declares the Form1 class, which adds no fields, methods or event handlers here.
''' </summary>
Public Class Form1

End Class
