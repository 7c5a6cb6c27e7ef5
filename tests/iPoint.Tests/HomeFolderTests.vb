''' <summary>The home folder that schedulers manage under the "HomeFolder" setting.</summary>
<Collection("server")>
Public Class HomeFolderTests
    Private ReadOnly fx As ServerFixture

    Public Sub New(fixture As ServerFixture)
        fx = fixture
    End Sub

    ''' <summary>
    ''' Folders and files are created, renamed and deleted under the home folder; a folder that
    ''' still holds a file is not deleted.
    ''' </summary>
    <Fact>
    Public Sub HomeFolder_FoldersAndFiles()
        Dim srv As IServer = fx.Client()
        Dim sched As Guid = fx.ConnectScheduler("home-scheduler")
        Dim home As String = Path.Combine(Path.GetTempPath(), "ipoint-home-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(home)
        Try
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() srv.HomeCreateFolder(sched, "Shows"))
            Assert.Equal("No home folder set for your environment.", ex.Message)
            srv.SaveSetting(sched, "HomeFolder", home)

            srv.HomeCreateFolder(sched, "Shows")
            srv.HomeAddFile(sched, "Shows", "a.txt", {1, 2, 3})
            Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(Path.Combine(home, "Shows", "a.txt")))
            ex = Assert.ThrowsAny(Of Exception)(Sub() srv.HomeAddFile(sched, "Shows", "a.txt", {9}))
            Assert.Equal("File a.txt does already exist.", ex.Message)
            srv.HomeRenameFile(sched, "Shows", "a.txt", "b.txt")
            Assert.ThrowsAny(Of Exception)(Sub() srv.HomeDeleteFolder(sched, "Shows"))
            srv.HomeRenameFolder(sched, "Shows", "Films")
            Assert.Equal({Path.Combine(home, "Films", "b.txt")}, Directory.GetFiles(home, "*", SearchOption.AllDirectories))
            srv.HomeDeleteFile(sched, "Films", "b.txt")
            srv.HomeDeleteFolder(sched, "Films")
            Assert.Empty(Directory.GetFileSystemEntries(home))
        Finally
            srv.SaveSetting(sched, "HomeFolder", "")
            srv.Disconnect(sched)
            Directory.Delete(home, True)
        End Try
    End Sub

    ''' <summary>
    ''' No path a client gives gets outside the home folder: not by "..", not to the home folder
    ''' itself, not to a sibling whose name begins like it; nothing there is created or deleted.
    ''' </summary>
    <Fact>
    Public Sub HomeFolder_RefusesPathsOutsideIt()
        Dim srv As IServer = fx.Client()
        Dim sched As Guid = fx.ConnectScheduler("home-scheduler")
        Dim parent As String = Path.Combine(Path.GetTempPath(), "ipoint-home-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(parent, "home", "Inside"))
        Directory.CreateDirectory(Path.Combine(parent, "home2"))
        File.WriteAllText(Path.Combine(parent, "outside.txt"), "keep")
        srv.SaveSetting(sched, "HomeFolder", Path.Combine(parent, "home"))
        Try
            For Each request As Action In {
                    Sub() srv.HomeCreateFolder(sched, "Inside\..\..\escaped"),
                    Sub() srv.HomeDeleteFolder(sched, "."),
                    Sub() srv.HomeDeleteFolder(sched, "..\home2"),
                    Sub() srv.HomeDeleteFile(sched, "Inside", "..\..\outside.txt")}
                Assert.Equal("Path is outside the home folder.", Assert.ThrowsAny(Of Exception)(request).Message)
            Next
            Assert.Equal({"home", "home2", "outside.txt"}, Directory.GetFileSystemEntries(parent).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray)
        Finally
            srv.SaveSetting(sched, "HomeFolder", "")
            srv.Disconnect(sched)
            Directory.Delete(parent, True)
        End Try
    End Sub
End Class
