''' <summary>
''' The running text of the server's tickers.
''' </summary>
Module modTicker

    ''' <summary>
    ''' Puts the text on one line: each line break (CRLF, LF or CR) becomes one space.
    ''' </summary>
    Public Function OneLineText(ByVal s As String) As String
        If s IsNot Nothing Then
            s = s.Replace(vbCrLf, " ")
            s = s.Replace(vbLf, " ")
            s = s.Replace(vbCr, " ")
        End If
        Return s
    End Function

    ''' <summary>
    ''' Reads the whole table dataobject from the database given as an OLE DB connection string and
    ''' joins each row's datafield with recordseparator. Returns "" if a name is empty, and logs
    ''' a failure under the ticker's name.
    ''' </summary>
    Public Function GetDatabaseTickerText(ByVal name As String, ByVal database As String, ByVal dataobject As String,
                                          ByVal datafield As String, ByVal recordseparator As String) As Object
        Dim result As String = ""
        If database & "" = "" OrElse dataobject & "" = "" OrElse datafield & "" = "" Then Return ""
        Try
            Dim eTable As DataTable = Global.ValneRio.IPoint.Database.GetDataTableDirect(database, dataobject)
            For Each row As DataRow In eTable.Rows
                If result = "" Then
                    result = row(datafield) & ""
                Else
                    result = result & recordseparator & row(datafield) & ""
                End If
            Next
        Catch ex As Exception
            LogDebug("Ticker " & name & ": " & ex.Message)
        End Try
        Return result
    End Function

End Module
