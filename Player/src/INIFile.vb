''' <summary>
''' Writes keys of an .ini file ([section] lines with key=value lines below them). Like the
''' Windows profile functions it creates the file, section and key as needed, and reports a
''' failure by returning False.
''' </summary>
Public Class INIFile
    Private ReadOnly _path As String

    Public Sub New(ByVal path As String)
        _path = path
    End Sub

    Public Function WriteString(ByVal section As String, ByVal key As String, ByVal value As String) As Boolean
        Try
            Dim lines As New Collections.Generic.List(Of String)
            If IO.File.Exists(_path) Then lines.AddRange(IO.File.ReadAllLines(_path))
            Dim sectionIndex As Integer = lines.FindIndex(Function(l) l.Trim.Equals("[" & section & "]", StringComparison.OrdinalIgnoreCase))
            If sectionIndex < 0 Then
                lines.Add("[" & section & "]")
                sectionIndex = lines.Count - 1
            End If
            Dim i As Integer = sectionIndex + 1
            Do While i < lines.Count AndAlso Not lines(i).Trim.StartsWith("[")
                If lines(i).Split("="c)(0).Trim.Equals(key, StringComparison.OrdinalIgnoreCase) Then Exit Do
                i += 1
            Loop
            If i < lines.Count AndAlso Not lines(i).Trim.StartsWith("[") Then
                lines(i) = key & "=" & value
            Else
                lines.Insert(i, key & "=" & value)
            End If
            IO.File.WriteAllLines(_path, lines)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
