''' <summary>
''' Helpers of the tests: direct access to an .mdb file (an SQLite file under the Jet stand-in) for
''' rows the server has no call for, and waiting for what a program does on its own threads.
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

    ''' <summary>Waits until the condition holds; the test fails when it does not in time.</summary>
    Public Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 15)
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until condition()
            Assert.True(Now < until, "timed out")
            Thread.Sleep(100)
        Loop
    End Sub

End Module
