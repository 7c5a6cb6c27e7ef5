' Stand-in for the maker's licensing service (ValneRio.Library.Licensing). It licenses nothing:
' the capacity it grants is always 0, the keys stay as they are given, and its subscription window
' only says that no licence can be had here.
Public Class Licensing

    Public Property password As String
    Public Property ProductCode As String
    Public Property ProductName As String
    Public Property ProductVersion As String
    Public Property Language As String
    Public Property IPointSchedulersKey As String
    Public Property IPointPlayersKey As String
    Public Property IPointDataPointKey As String
    Public Property SplashIcon As String

    ''' <summary>
    ''' The capacity the keys grant: none, as this service refuses every key.
    ''' </summary>
    Public ReadOnly Property iPointCapacity As Double
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Shows the subscription window over the caller's bounds and returns when it is closed. Nobody
    ''' can licence anything in it.
    ''' </summary>
    Public Sub ShowAboutSubscriptions(ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer,
                                      ByVal language As String, ByVal productname As String, ByVal productlongname As String,
                                      ByVal aboutimage As System.Drawing.Image, ByVal option1 As Boolean, ByVal option2 As Boolean,
                                      ByVal option3 As Boolean, ByVal option4 As Boolean, ByVal copyright As String)
        Using frm As New Form
            frm.Text = productlongname & " - " & Me.ProductCode & " " & Me.ProductVersion
            frm.StartPosition = FormStartPosition.Manual
            frm.SetBounds(left, top, Math.Max(width, 400), Math.Max(height, 200))
            Dim lbl As New Label
            lbl.Dock = DockStyle.Fill
            lbl.Text = "No licence can be granted: the licensing service is not available." & vbCrLf & vbCrLf &
                       "Schedulers key: " & Me.IPointSchedulersKey & vbCrLf &
                       "Players key: " & Me.IPointPlayersKey & vbCrLf &
                       "DataPoint key: " & Me.IPointDataPointKey & vbCrLf & vbCrLf & copyright
            Dim btn As New Button
            btn.Text = "Close"
            btn.Dock = DockStyle.Bottom
            btn.DialogResult = DialogResult.OK
            frm.Controls.Add(lbl)
            frm.Controls.Add(btn)
            frm.AcceptButton = btn
            frm.ShowDialog()
        End Using
    End Sub

End Class
