''' <summary>
''' A program of the build started as its README says (mono with MONO_IOMAP=all) under the test
''' run's X display, from its own copy of the program folder and with its own home, so that its
''' settings and data stay in a temp folder; it is driven with xdotool as a user would.
''' </summary>
Public Class ProgramRun
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ipoint-run-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Dir As String = Path.Combine(Root, "bin")
    Public Program As Process
    Private ReadOnly Exe As String

    ''' <summary>A copy of the build folder with its libraries, the program and the files named.</summary>
    Public Sub New(exe As String, ParamArray files() As String)
        Me.Exe = exe
        Directory.CreateDirectory(Dir)
        For Each f As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            Dim name As String = Path.GetFileName(f)
            If name.EndsWith(".dll") OrElse name.StartsWith(exe) OrElse files.Contains(name) Then File.Copy(f, Path.Combine(Dir, name))
        Next
    End Sub

    Public Sub Start()
        Dim psi As New ProcessStartInfo("mono", Exe) With {.WorkingDirectory = Dir, .UseShellExecute = False}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("HOME") = Path.Combine(Root, "home")
        psi.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(Root, "home", ".config")
        Program = Process.Start(psi)
    End Sub

    ''' <summary>Runs a command (xdotool, xclip) to its end and gives what it wrote.</summary>
    Public Shared Function Run(file As String, ParamArray args() As String) As String
        Dim psi As New ProcessStartInfo(file, String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using tool As Process = Process.Start(psi)
            Dim output As String = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>The first window of the name, once it is shown.</summary>
    Public Function WaitForWindow(name As String) As String
        For i As Integer = 1 To 120
            Dim ids As String = Run("xdotool", "search", "--name", name)
            If ids <> "" Then
                Threading.Thread.Sleep(1000)
                Return ids.Split(ControlChars.Lf)(0)
            End If
            Assert.False(Program.HasExited, Exe & " ended")
            Threading.Thread.Sleep(500)
        Next
        Throw New TimeoutException("No window " & name)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Program IsNot Nothing AndAlso Not Program.HasExited Then Program.Kill()
        Program?.WaitForExit()
        Directory.Delete(Root, True)
    End Sub
End Class
