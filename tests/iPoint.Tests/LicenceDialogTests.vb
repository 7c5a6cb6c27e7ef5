''' <summary>
''' The licence dialog started as its README says (mono iPointLicense.exe with MONO_IOMAP=all) under
''' the test run's X display, from its own copy of the program folder. Its windows are answered with
''' xdotool as a user would; the text of a message box is copied with Ctrl+C and read with xclip.
''' </summary>
Public Class LicenceDialogTests
    Private Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private Const Subscription As String = "^iPoint Enterprise Edition - IP20 "
    Private Const Box As String = "^iPoint Enterprise Edition$"

    ''' <summary>
    ''' The stored keys go to the licensing object, the subscription window returns, the keys come
    ''' back into the row, and the failed service restart is reported.
    ''' </summary>
    <Fact>
    Public Sub StoredKeys_RoundTrip_AndRestartIsLeftToTheUser()
        Using d As New DialogRun(True)
            TestData.Execute(Path.Combine(d.Dir, "database.mdb"), "insert into tbllicenses (SchedulerKey, PlayerKey, DataPointKey) values (?, ?, ?)", "SCH-1", "PLY-2", "DP-3")
            d.Start()
            d.Answer(Subscription)
            Assert.Contains("Could not automatically restart service iPointServer. A manual restart of this service is required", d.Answer(Box, True))
            d.WaitForExit()
            Assert.Equal({"SCH-1|PLY-2|DP-3"}, d.Rows())
        End Using
    End Sub

    <Fact>
    Public Sub EmptyTable_GetsARowOfEmptyKeys()
        Using d As New DialogRun(True)
            d.Start()
            d.Answer(Subscription)
            d.Answer(Box)
            d.WaitForExit()
            Assert.Equal({"||"}, d.Rows())
        End Using
    End Sub

    <Fact>
    Public Sub MissingDatabase_ShowsThePathTried()
        Using d As New DialogRun(False)
            d.Start()
            Dim text As String = d.Answer(Box, True)
            d.WaitForExit()
            Assert.Contains("Error occured: Could not locate database " & Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\ValneRio\iPoint Enterprise Edition\database.mdb", text)
            Assert.False(File.Exists(Path.Combine(d.Dir, "database.mdb")))
        End Using
    End Sub

    ''' <summary>iPointLicense.exe in a copy of the program folder, with or without database.mdb.</summary>
    Private Class DialogRun
        Inherits ProgramRun

        Public Sub New(withDatabase As Boolean)
            MyBase.New("iPointLicense.exe", "server.exe", "site.xml")
            If withDatabase Then File.Copy(Path.Combine(Folder, "pristine", "database.mdb"), Path.Combine(Dir, "database.mdb"))
        End Sub

        ''' <summary>Waits for the window, copies its text if asked, and presses Return in it until it is gone.</summary>
        Public Function Answer(name As String, Optional copy As Boolean = False) As String
            Dim id As String = WaitForWindow(name)
            Dim text As String = ""
            For i As Integer = 1 To 20
                If Not copy OrElse text <> "" Then Exit For
                Run("xdotool", "key", "--window", id, "ctrl+c")
                Threading.Thread.Sleep(500)
                text = Run("timeout", "5", "xclip", "-selection", "clipboard", "-o")
            Next
            For i As Integer = 1 To 20
                Run("xdotool", "key", "--window", id, "Return")
                Threading.Thread.Sleep(500)
                If Not Run("xdotool", "search", "--name", name).Contains(id) Then Exit For
            Next
            Return text
        End Function

        ''' <summary>
        ''' Waits for the dialog to end. Mono's shutdown now and then waits for good on the remoting
        ''' listener that TouchServer opened; then at least no form (frmLicense is "Form1") may be left.
        ''' </summary>
        Public Sub WaitForExit()
            If Not Program.WaitForExit(20000) Then Assert.Equal("", Run("xdotool", "search", "--onlyvisible", "--name", "^(Form1|iPoint Enterprise Edition.*)$"))
        End Sub

        ''' <summary>The rows of tbllicenses as "SchedulerKey|PlayerKey|DataPointKey", NULL spelt out.</summary>
        Public Function Rows() As String()
            Dim result As New List(Of String)
            Using c As New SqliteConnection("Data Source=" & Path.Combine(Dir, "database.mdb"))
                c.Open()
                Using r As SqliteDataReader = New SqliteCommand("select SchedulerKey, PlayerKey, DataPointKey from tbllicenses", c).ExecuteReader()
                    While r.Read()
                        result.Add(String.Join("|", Enumerable.Range(0, 3).Select(Function(i) If(r.IsDBNull(i), "NULL", r.GetString(i)))))
                    End While
                End Using
            End Using
            Return result.ToArray()
        End Function
    End Class
End Class
