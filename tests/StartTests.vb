''' <summary>
''' Checks that every GBGlobal hands out the same GGBasic, so settings made on it reach classes
''' built later, such as GSystem, GLogFile and GConfig. It also covers the helpers on GB: database
''' values, the lock owner, file and folder checks bounded by Timeout, folder copy, move and delete,
''' and collection key lookup. Each test starts from GBasicTest, with French, a zero timeout and its
''' own folder. Tests run one at a time because they all share that one object.
''' </summary>
Public Class StartTests
    Inherits GBasicTest

    <Fact>
    Public Sub EveryGBGlobalGivesTheSameGGBasicAndItsSettingsReachTheClasses()
        ' The base class got its GB from another GBGlobal, so sharing is proved by identity, not
        ' by equal values.
        Assert.Same(GB, New GBGlobal().GB)
        GB.Language = "English"
        ' 1536 = 1.5 × 1024; the English unit shows only because the language set on GB reached a
        ' new GSystem.
        Assert.Equal("1.5 KB", New GSystem().ConvertDriveSize(1536))
        Dim log As New GLogFile()
        Assert.True(log.Init("app.log"))
        ' A bare file name is expected under GLocalPath, which the base class set to Folder, in a
        ' Log subfolder.
        Assert.Equal(Folder & "\Log\app.log", log.GetFilePath())
        Assert.True(Directory.Exists(Folder & "\Log"))
        Assert.Equal(GetType(GGBasic).Assembly.GetName().Version.ToString(), GB.GetVersionNumber())
        Dim ini As New GConfig(Folder & "\v.ini", True)
        ' The version is expected to be stored in section Geski, key Version, and read back below.
        Assert.True(ini.WriteCurrentVersion())
        Dim v As String = Nothing
        ini.ReadString("Geski", "Version", "", v)
        Assert.Equal(GB.GetVersionNumber(), v)
    End Sub

    <Fact>
    Public Sub DatabaseValuesAndLockOwner()
        ' DBNull and Nothing both come back as Nothing; other values pass through as they are.
        Assert.Null(GGBasic.GetDBValue(DBNull.Value))
        Assert.Null(GGBasic.GetDBValue(Nothing))
        Assert.Equal(5, GGBasic.GetDBValue(5))
        Dim owner As New GBString()
        GB.LockKey(owner)
        Assert.NotEqual("", owner.Value)
    End Sub

    <Fact>
    Public Sub FileHelpersKeepTryingForTimeoutSeconds()
        GB.Timeout = 1
        Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        ' With True and Timeout 1, the check keeps trying for about a second before failing.
        Assert.False(GB.FileIsAccessible(Folder & "\late.txt", True))
        Assert.True(watch.Elapsed.TotalSeconds >= 0.9)
        Assert.Equal("Fichier inaccessible", GB.Error.message.Message)
        Assert.Equal(Folder & "\late.txt", GB.Error.Info)
        watch.Restart()
        ' With False, the missing folder fails well under the one-second timeout.
        Assert.False(GB.DirIsAccessible(Folder & "\none", False))
        Assert.True(watch.Elapsed.TotalSeconds < 0.5)
        Assert.True(GB.FileIsAccessible(MakeFile("here.txt"), True))
        Assert.True(GB.ExistDirectory(Folder, True))
        ' A trailing backslash on the folder is not doubled, and an empty file name still gets
        ' one.
        Assert.Equal("C:\Temp\a.txt", GB.ConcatDirectoryFile("C:\Temp\", "a.txt"))
        Assert.Equal("C:\Temp\", GB.ConcatDirectoryFile("C:\Temp", ""))
    End Sub

    <Fact>
    Public Sub FolderHelpersCopyMoveAndDelete()
        MakeFile("src\a.txt")
        MakeFile("src\sub\b.txt")
        MakeFile("src\c.log")
        ' The *.txt filter with True takes subfolders too: sub\b.txt is copied, c.log is not.
        Assert.True(GB.CopyAllDirectory(Folder & "\src", Folder & "\copy", "*.txt", True))
        Assert.True(File.Exists(Folder & "/copy/sub/b.txt"))
        Assert.False(File.Exists(Folder & "/copy/c.log"))
        Assert.False(GB.CopyAllDirectory(Folder & "\missing", Folder & "\copy2"))
        Assert.True(GB.MoveFilesInDirectory(Folder & "\src", Folder & "\copy", "*.log"))
        Assert.True(File.Exists(Folder & "/copy/c.log"))
        Assert.True(GB.MoveDir(Folder & "\copy", Folder & "\moved"))
        Assert.False(Directory.Exists(Folder & "/copy"))
        Assert.True(GB.DeleteAllDirectory(Folder & "\moved"))
        Assert.False(Directory.Exists(Folder & "/moved"))
        ' Deleting a folder that is already gone still counts as success.
        Assert.True(GB.DeleteAllDirectory(Folder & "\moved"))
        Dim col As New Collection()
        col.Add(1, "k")
        ' Keys match without regard to case, as Collection keys do.
        Assert.True(GB.ExistColItem(col, "K"))
        Assert.False(GB.ExistColItem(col, "x"))
    End Sub
End Class
