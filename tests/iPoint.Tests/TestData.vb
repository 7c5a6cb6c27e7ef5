''' <summary>
''' Helpers of the server job tests: direct access to an .mdb file (an SQLite file under the Jet
''' stand-in) for rows the server has no call for, and the notifications queued for a client.
''' </summary>
Public Module TestData

    ''' <summary>
    ''' Runs one statement on an .mdb file with its ? placeholders bound in order (Yes/No as -1/0,
    ''' dates as "yyyy-MM-dd HH:mm:ss", as the stand-in stores them); returns the new row's ID.
    ''' </summary>
    Public Function Execute(file As String, sql As String, ParamArray values() As Object) As Long
        Using conn As New SqliteConnection("Data Source=" & file & ";Default Timeout=30")
            conn.Open()
            Dim parts() As String = sql.Split("?"c)
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = parts(0)
                For i As Integer = 1 To parts.Length - 1
                    cmd.CommandText &= "@v" & i & parts(i)
                    cmd.Parameters.AddWithValue("@v" & i, values(i - 1))
                Next
                cmd.ExecuteNonQuery()
                cmd.CommandText = "SELECT last_insert_rowid()"
                Return CLng(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>The notifications of one kind queued for a passive client (log messages and the rest dropped).</summary>
    Public Function Notes(Of T)(srv As ValneRio.IPoint.IServer, id As Guid) As List(Of T)
        Dim all As ArrayList = srv.GetNotifications(id)
        If all Is Nothing Then Return New List(Of T)
        Return all.OfType(Of T).ToList
    End Function

End Module
