''' <summary>
''' Handles exceptions that reach a form's message loop unhandled: they are logged, and the
''' program goes on.
''' </summary>
Public Class ThreadExceptionHandler
    Public Sub Application_ThreadException(ByVal sender As Object, ByVal e As System.Threading.ThreadExceptionEventArgs)
        If myLogging IsNot Nothing Then myLogging.LogEvent("Unhandled exception: " & e.Exception.Message, EventLogEntryType.Error)
    End Sub
End Class
