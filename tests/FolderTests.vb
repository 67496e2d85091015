''' <summary>
''' Covers GFiles moves, copies and deletes by wildcard pattern, the GDirectory path split and
''' creation, and GDrive checks, all on real folders under Folder. Results are judged by which files
''' end up where, so each test first seeds files with MakeFile. A missing source is expected to
''' count as success for a move, while a target that cannot be made counts as failure.
''' </summary>
Public Class FolderTests
    Inherits GBasicTest

    <Fact>
    Public Sub MovesFilesOfAFolderByPattern()
        MakeFile("src\a.txt")
        MakeFile("src\b.log")
        Dim source As String = Folder & "\src", target As String = Folder & "\dst"
        ' Only files matching the pattern move. b.log stays in src and a.txt leaves it.
        Assert.True(New GFiles().Move(source, target, "*.txt"))
        Assert.True(File.Exists(Folder & "/dst/a.txt"))
        Assert.True(File.Exists(Folder & "/src/b.log"))
        Assert.False(File.Exists(Folder & "/src/a.txt"))
        ' A file named blocker stands where a folder would have to be created, so the move cannot
        ' make its target and must leave b.log where it was.
        MakeFile("blocker")
        Assert.False(New GFiles().Move(source, Folder & "\blocker\dst", "*.log"))
        Assert.True(File.Exists(Folder & "/src/b.log"))
    End Sub

    <Fact>
    Public Sub MovesAWholeFolderRecursively()
        MakeFile("src\sub\a.txt")
        Dim source As String = Folder & "\src", target As String = Folder & "\new\dst"
        ' With the last argument True the whole tree moves, subfolders included, and the emptied
        ' source folder itself is removed.
        Assert.True(New GFiles().Move(source, target, "*.*", True))
        Assert.True(File.Exists(Folder & "/new/dst/sub/a.txt"))
        Assert.False(Directory.Exists(Folder & "/src"))
    End Sub

    <Fact>
    Public Sub AMissingSourceOnlyMakesTheTarget()
        ' A source that does not exist is not an error: Move still creates the target and returns
        ' True.
        Dim source As String = Folder & "\none", target As String = Folder & "\dst"
        Assert.True(New GFiles().Move(source, target))
        Assert.True(Directory.Exists(Folder & "/dst"))
    End Sub

    <Fact>
    Public Sub CopiesAndDeletesFilesByPattern()
        MakeFile("src\a.txt")
        MakeFile("src\b.log")
        Dim files As New GFiles()
        files.CopyFilesInDirectory(Folder & "\src", Folder & "\dst", "*.txt")
        ' Copying by pattern puts only a.txt in the new dst folder, and the source keeps its files
        ' for the delete checks that follow.
        Assert.Equal({"a.txt"}, Directory.GetFiles(Folder & "/dst").Select(Function(f) Path.GetFileName(f)).ToArray())
        files.DeleteFilesInDirectory(Folder & "\src", "*.log")
        Assert.False(File.Exists(Folder & "/src/b.log"))
        Assert.True(File.Exists(Folder & "/src/a.txt"))
        ' Called without a pattern, this clears every file still in src, here a.txt.
        GB.DeleteFilesInDirectory(Folder & "\src")
        Assert.Empty(Directory.GetFiles(Folder & "/src"))
    End Sub

    <Fact>
    Public Sub DirectoryDriveAndParts()
        ' For a UNC root, the drive is the server and share, the directory part is the rest, and
        ' the root directory drops the last segment.
        Dim d As New GDirectory With {.Root = "\\server\share\data\x"}
        Assert.Equal("\\server\share", d.GetDrive())
        Assert.Equal("\data\x", d.GetDirectories())
        Assert.Equal("\\server\share\data", d.GetRootDirectory())
        d.Root = "C:\data\x\"
        ' With a drive letter, both forms of GetDrive give C:, and a trailing backslash stays in
        ' the directory part.
        Assert.Equal("C:", d.GetDrive(False))
        Assert.Equal("C:", d.GetDrive())
        Assert.Equal("\data\x\", d.GetDirectories())
        Assert.Equal("C:\data", d.GetRootDirectory())
        d.Root = Folder & "\made\here"
        Assert.Equal("", d.GetDrive())
        ' A directory that has not been made yet counts as empty and not accessible. Create then
        ' makes it, and a file inside it makes it non-empty.
        Assert.True(d.IsEmpty())
        Assert.False(d.IsAccessible())
        Assert.True(d.Create())
        Assert.True(d.IsAccessible())
        MakeFile("made\here\f.txt")
        Assert.False(d.IsEmpty())
        ' GetTempFile returns a name inside the directory but does not create the file.
        Dim temp As String = d.GetTempFile()
        Assert.StartsWith(Folder & "\made\here\", temp)
        Assert.False(File.Exists(temp))
    End Sub

    <Fact>
    Public Sub DriveRemoteWriteProtectionAndAccess()
        Assert.True(New GDrive("\\server\share").IsRemote())
        Dim local As New GDrive(Folder)
        Assert.False(local.IsRemote())
        Assert.False(local.IsWriteProtected())
        ' The access check with True must leave nothing behind in the folder it probes, as the
        ' empty listing on the next line confirms.
        Assert.True(local.IsAccessible(True))
        Assert.Empty(Directory.GetFiles(Folder.Replace("\", "/")))
        ' A path that does not exist is reported as write-protected.
        Assert.True(New GDrive(Folder & "\none").IsWriteProtected())
    End Sub
End Class
