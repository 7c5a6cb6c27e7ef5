''' <summary>
''' Runs read-only queries through OLE DB and returns the results as a DataTable. Each function
''' opens its own connection from the given connection string, fills a new DataTable through a data
''' adapter, names the table and closes the connection. GetDataTableDirect reads a whole table by
''' name, while GetDataText runs command text supplied by the caller. Errors are rethrown as a plain
''' Exception that carries only the original message, and a Finally block disposes the table, the
''' adapter and the connection.
''' </summary>
Module Database
    ''' <summary>
    ''' read all records of one table
    ''' </summary>
    ''' <param name="connectionstring">Connectionstring to database</param>
    ''' <param name="tablename">Tablename to read</param>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>
    Public Function GetDataTableDirect(ByVal connectionstring As String, ByVal tablename As String) As DataTable
        Dim sqlConn As New OleDb.OleDbConnection(connectionstring)
        Dim sqlAdp As OleDb.OleDbDataAdapter = Nothing
        Dim sqlTable As DataTable = Nothing

        Try
            sqlConn.Open()

            sqlTable = New DataTable
            Dim cmd As New OleDb.OleDbCommand
            ' With TableDirect the command text is the table name itself, and the provider returns
            ' every row and column of that table.
            cmd.CommandType = CommandType.TableDirect
            cmd.CommandText = tablename
            cmd.Connection = sqlConn
            sqlAdp = New OleDb.OleDbDataAdapter(cmd)

            sqlAdp.Fill(sqlTable)
            sqlTable.TableName = tablename
            ' Closed here on success; the Finally block closes it again only if it is still open,
            ' which happens when an exception interrupted the steps above.
            sqlConn.Close()

            Return sqlTable

        Catch ex As Exception
            ' Callers receive a System.Exception whose message is the provider's, and the original
            ' exception type is not passed on.
            Throw New System.Exception(ex.Message)
        Finally
            ' Each cleanup step has its own Try, so a failure while disposing one object does not
            ' skip the others.
            Try
                If sqlTable IsNot Nothing Then sqlTable.Dispose()
            Catch
            End Try
            Try
                If sqlAdp IsNot Nothing Then sqlAdp.Dispose()
            Catch
            End Try
            Try
                If sqlConn IsNot Nothing Then
                    If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
                    sqlConn.Dispose()
                End If
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' read records of a table with sql statement
    ''' </summary>
    ''' <param name="connectionstring">Connectionstring to database</param>
    ''' <param name="tablename">Tablename to read (only for Tablename property settings)</param>
    ''' <param name="text">Select statement</param>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>
    Public Function GetDataText(ByVal connectionstring As String, ByVal tablename As String, ByVal text As String) As DataTable
        Dim sqlConn As New OleDb.OleDbConnection(connectionstring)
        Dim sqlAdp As OleDb.OleDbDataAdapter = Nothing
        Dim sqlTable As DataTable = Nothing

        Try
            sqlConn.Open()

            sqlTable = New DataTable

            Dim cmd As New OleDb.OleDbCommand
            cmd.CommandType = CommandType.Text
            ' The text is sent unchanged as the SQL command, so any values inside it must already
            ' be quoted by the caller, for example with QuoteSafe, which doubles single quotes.
            cmd.CommandText = text
            cmd.Connection = sqlConn
            sqlAdp = New OleDb.OleDbDataAdapter(cmd)

            sqlAdp.Fill(sqlTable)
            ' Sets only the DataTable's name; the rows come from the command text, not from a
            ' table of this name.
            sqlTable.TableName = tablename
            sqlConn.Close()

            Return sqlTable
        Catch ex As Exception
            Throw New System.Exception(ex.Message)
        Finally
            Try
                If sqlTable IsNot Nothing Then sqlTable.Dispose()
            Catch
            End Try
            Try
                If sqlAdp IsNot Nothing Then sqlAdp.Dispose()
            Catch
            End Try
            Try
                If sqlConn IsNot Nothing Then
                    If sqlConn.State = ConnectionState.Open Then sqlConn.Close()
                    sqlConn.Dispose()
                End If
            Catch
            End Try
        End Try
    End Function
End Module
