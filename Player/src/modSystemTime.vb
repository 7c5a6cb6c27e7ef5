''' <summary>
''' Sets the computer clock from a Date through the Windows SetSystemTime call, copying each date
''' and time part into the SYSTEMTIME layout the call expects. SetSystemTime reads these fields as
''' UTC, so the value is applied as UTC without conversion. The day of week is left at zero, which
''' the call ignores. Failures, such as lacking permission to change the clock, are logged as error
''' events instead of being thrown to the caller.
''' </summary>
Public Module modSystemTime
    Private Declare Function SetSystemTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME) As Integer

    Private Structure SYSTEMTIME
        Public wYear As UInt16
        Public wMonth As UInt16
        Public wDayOfWeek As UInt16
        Public wDay As UInt16
        Public wHour As UInt16
        Public wMinute As UInt16
        Public wSecond As UInt16
        Public wMilliseconds As UInt16
    End Structure

    Public Sub ServerSystemTime(ByVal value As Date)
        Try
            Dim newtime As SYSTEMTIME
            With newtime
                .wYear = value.Year
                .wMonth = value.Month
                .wDay = value.Day
                .wHour = value.Hour
                .wMinute = value.Minute
                .wSecond = value.Second
                .wMilliseconds = value.Millisecond
            End With

            ' Declare sets the last error, which the exception reads when the call fails.
            If SetSystemTime(newtime) = 0 Then Throw New System.ComponentModel.Win32Exception()
            myLogging.LogDebug("New time " & value.ToString & " set")
        Catch ex As Exception
            myLogging.LogEvent("Failed to set new system time. " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub
End Module
