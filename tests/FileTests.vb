''' <summary>
''' Runs the file helpers against real files under Folder: GLogFile for an appended log, GMCopy for
''' copying and splitting paths, and GBasicFile for one file's name parts, size, date, copy, rename,
''' move, delete and read-only flag. A failing call is expected to return False and leave its class,
''' method, path and French text in GB.Error, so each failure check reads that record right after
''' the call.
''' </summary>
Public Class FileTests
    Inherits GBasicTest

    <Fact>
    Public Sub LogFileInitLogKeepOpenShrinkAndReset()
        Dim log As New GLogFile()
        ' Init succeeds even though logs\deep does not exist yet, so the log is expected to create
        ' its folders.
        Assert.True(log.Init(Folder & "\logs\deep\run.log", True))
        Assert.True(log.Log("one"))
        Assert.True(log.SkipLine())
        ' With both flags False, "two" is written with no line end, so "three" joins it on the
        ' same line. SkipLine has already added the empty line after "one".
        Assert.True(log.Log("two", False, False))
        Assert.True(log.Log("three"))
        Dim text As String = Nothing
        Assert.True(log.GetText(text))
        Assert.Equal("one" & vbCrLf & vbCrLf & "twothree" & vbCrLf, text)
        ' ShrinkKeepLines(1) keeps only the last line. Of "one", the blank line and "twothree",
        ' only "twothree" and its CRLF remain.
        Assert.True(log.ShrinkKeepLines(1))
        log.GetText(text)
        Assert.Equal("twothree" & vbCrLf, text)
        ' Reset deletes the file itself, and GetText then returns an empty string instead of
        ' failing.
        log.Reset()
        Assert.False(File.Exists(log.GetFilePath()))
        log.GetText(text)
        Assert.Equal("", text)
        ' Removing the folder while the log is still in use makes the next Log return False and
        ' fill GB.Error.
        Directory.Delete(Folder & "/logs", True)
        Assert.False(log.Log("lost"))
        Assert.Equal("GLogFile", GB.Error.Class)
        Assert.Equal("Écriture dans le journal impossible", GB.Error.message.Message)
        log.Dispose()
    End Sub

    <Fact>
    Public Sub CopyFileAndAMissingSource()
        Dim source As String = MakeFile("a.txt", "hello")
        Assert.True(MCopyOf().CopyFile(source, Folder & "\b.txt"))
        Assert.Equal("hello", File.ReadAllText(Folder & "/b.txt"))
        Assert.False(MCopyOf().CopyFile(Folder & "\missing.txt", Folder & "\c.txt"))
        Assert.Equal("GMCopy", GB.Error.Class)
        Assert.Equal("CopyFile", GB.Error.Method)
        Assert.Equal(Folder & "\missing.txt", GB.Error.Info)
        Assert.Equal("Fichier inaccessible", GB.Error.message.Message)
    End Sub

    <Fact>
    Public Sub DestinationCheckAndPathSplit()
        ' A missing destination is created when the source exists. With a missing source the call
        ' fails and creates nothing.
        Assert.True(MCopyOf().IsDestinationOK(Folder, Folder & "\dest\sub"))
        Assert.True(Directory.Exists(Folder & "/dest/sub"))
        Assert.False(MCopyOf().IsDestinationOK(Folder & "\none", Folder & "\dest2"))
        Assert.False(Directory.Exists(Folder & "/dest2"))
        Dim p As String = Nothing, f As String = Nothing
        MCopyOf().AnalyzePath("C:\Log\app.log", p, f)
        ' The split is at the last backslash, and the backslash belongs to neither part. With no
        ' backslash the folder part is empty.
        Assert.Equal({"C:\Log", "app.log"}, {p, f})
        MCopyOf().AnalyzePath("app.log", p, f)
        Assert.Equal({"", "app.log"}, {p, f})
    End Sub

    Private Shared Function MCopyOf() As GMCopy
        Return New GMCopy()
    End Function

    <Fact>
    Public Sub OneFileNamePartsRenameMoveAndDelete()
        Dim f As New GBasicFile(MakeFile("report.tar.gz", "12345"))
        Assert.Equal("report.tar.gz", f.GetName())
        ' For report.tar.gz, the prefix is everything before the last dot and the extension is
        ' what follows it, without the dot.
        Assert.Equal("report.tar", f.GetPrefix())
        Assert.Equal("gz", f.GetExtension())
        Assert.Equal(Folder, f.GetDirPath())
        Assert.Equal(5, f.GetSize())
        Using big As New FileStream(Folder & "\big.bin", FileMode.Create)
            ' A length of 3 × 1024³ = 3,221,225,472 bytes is above Integer.MaxValue, so this
            ' checks that GetSize returns a Long that does not wrap.
            big.SetLength(3L * 1024 * 1024 * 1024)
        End Using
        Assert.Equal(3L * 1024 * 1024 * 1024, New GBasicFile(Folder & "\big.bin").GetSize())
        Assert.Equal(Today, f.GetFileDateTime().Value.Date)
        Assert.True(f.Copy(Folder & "\copy.gz"))
        Assert.True(File.Exists(Folder & "/copy.gz"))
        ' Rename keeps the file in its folder and updates Path, so the Move below starts from
        ' renamed.gz.
        Assert.True(f.Rename("renamed.gz"))
        Assert.Equal(Folder & "\renamed.gz", f.Path)
        Directory.CreateDirectory(Folder & "/sub")
        Assert.True(f.Move(Folder & "\sub\moved.gz"))
        Assert.True(File.Exists(Folder & "/sub/moved.gz"))
        Assert.True(f.IsAccessible())
        Assert.True(f.Delete())
        Assert.False(File.Exists(Folder & "/sub/moved.gz"))
        ' After Delete the object still points at the moved path, which no longer exists, so Move
        ' fails with its own message.
        Assert.False(f.Move(Folder & "\elsewhere.gz"))
        Assert.Equal("Impossible de déplacer le fichier", GB.Error.message.Message)
    End Sub

    <Fact>
    Public Sub Attributes()
        Dim f As New GBasicFile(MakeFile("attr.txt"))
        Assert.True(f.SetReadOnly(True))
        Assert.True(f.IsReadOnly())
        Assert.True(f.SetReadOnly(False))
        Assert.False(f.IsReadOnly())
        Dim missing As New GBasicFile(Folder & "\none.txt")
        ' Setting attributes on a file that does not exist returns False, with a message specific
        ' to attribute changes.
        Assert.False(missing.SetReadOnly(True))
        Assert.Equal("Impossible de changer les attributs du fichier", GB.Error.message.Message)
    End Sub
End Class
