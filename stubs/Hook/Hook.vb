' Stand-in for the keyboard Hook library (Hook.Hook), a system-wide keyboard hook for Windows.
' There is no system-wide hook here: InstallHooks adds an application message filter instead, so
' KeyDown is raised for keys pressed in this program's own windows only. RemoveHooks takes it away.
Namespace Global.Hook

    Public Class Hook
        Implements System.Windows.Forms.IMessageFilter

        Private Const WM_KEYDOWN As Integer = &H100
        Public Event KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        Public Sub InstallHooks()
            System.Windows.Forms.Application.AddMessageFilter(Me)
        End Sub

        Public Sub RemoveHooks()
            System.Windows.Forms.Application.RemoveMessageFilter(Me)
        End Sub

        Private Function PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
            If m.Msg = WM_KEYDOWN Then
                RaiseEvent KeyDown(Me, New System.Windows.Forms.KeyEventArgs(CType(m.WParam.ToInt32, System.Windows.Forms.Keys) Or System.Windows.Forms.Control.ModifierKeys))
            End If
            Return False
        End Function
    End Class

End Namespace
