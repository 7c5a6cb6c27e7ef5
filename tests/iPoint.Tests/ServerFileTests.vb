''' <summary>The server's files as players fetch them.</summary>
<Collection("server")>
Public Class ServerFileTests
    Private ReadOnly fx As ServerFixture

    Public Sub New(fixture As ServerFixture)
        fx = fixture
    End Sub

    ''' <summary>
    ''' A player reads a file in chunks (a negative offset is a chunk index; an empty chunk ends
    ''' the file), learns a file's details (Nothing for a missing file, the name alone for an http
    ''' stream) and lists a folder: its visible files sorted, with the subfolders' files on
    ''' request, and its visible subfolders.
    ''' </summary>
    <Fact>
    Public Sub GetFile_InChunks_FileInfo_FolderInfo()
        Dim srv As IServer = fx.Client()
        Dim player As Guid = srv.Connect("*", "files-player", False, CType(Nothing, IPlayerApplication), "", New Hashtable)
        Dim folder As String = Path.Combine(Path.GetTempPath(), "ipoint-files-" & Guid.NewGuid.ToString("N"))
        Dim home As String = srv.GetSetting(player, "HomeFolder")
        srv.SaveSetting(player, "HomeFolder", folder)
        Try
            Directory.CreateDirectory(Path.Combine(folder, "sub"))
            Directory.CreateDirectory(Path.Combine(folder, ".cache"))
            Dim data(2499) As Byte
            Call New Random(7).NextBytes(data)
            Dim big As String = Path.Combine(folder, "b.bin")
            File.WriteAllBytes(big, data)
            File.WriteAllText(Path.Combine(folder, "a.txt"), "a")
            File.WriteAllText(Path.Combine(folder, ".hidden"), "h")
            File.WriteAllText(Path.Combine(folder, "sub", "c.txt"), "c")

            Dim read As New List(Of Byte)
            For index As Integer = 0 To 10
                Dim chunk() As Byte = srv.GetFile(player, big, -index, 1000)
                If chunk.Length = 0 Then Exit For
                read.AddRange(chunk)
            Next
            Assert.Equal(data, read.ToArray)
            Assert.Equal(data.Skip(1500).ToArray, srv.GetFile(player, big, 1500, 1000))
            ' Only files in the folders the server serves are read (here the home folder).
            File.WriteAllText(folder & "-outside.txt", "o")
            Assert.Contains("is not in a folder the server serves", Assert.ThrowsAny(Of Exception)(Function() srv.GetFile(player, folder & "-outside.txt", 0, 1000)).Message)

            Dim info As IOFileInfo = srv.FileInfo(player, big)
            Assert.Equal({"b.bin", big, CStr(File.GetLastWriteTimeUtc(big))}, {info.Name, info.FullName, CStr(info.LastWriteTimeUTC)})
            Assert.Null(srv.FileInfo(player, Path.Combine(folder, "none.bin")))
            Assert.Equal("http://127.0.0.1/live.asf", srv.FileInfo(player, "http://127.0.0.1/live.asf").FullName)

            Dim listing As IODirectoryInfo = srv.FolderInfo(player, folder, False)
            Assert.True(listing.Exists)
            Assert.Equal({Path.Combine(folder, "a.txt"), big}, listing.GetFiles.Select(Function(f) f.FullName).ToArray)
            Assert.Equal({Path.Combine(folder, "sub")}, listing.GetDirectories.Select(Function(d) d.Name).ToArray)
            listing = srv.FolderInfo(player, folder, True)
            Assert.Equal({"a.txt", "b.bin", "c.txt"}, listing.GetFiles.Select(Function(f) f.Name).ToArray)
        Finally
            srv.SaveSetting(player, "HomeFolder", If(home, ""))
            srv.Disconnect(player)
            Directory.Delete(folder, True)
            File.Delete(folder & "-outside.txt")
        End Try
    End Sub
End Class
