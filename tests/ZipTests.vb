Imports System.IO.Compression

Public Class ZipTests
    Inherits GBasicTest

    ''' <summary>
    ''' A season backup as GZip.ZIPFiles writes it: paths relative to the root, the root as comment.
    ''' </summary>
    Private Function MakeZip(ByVal season As String) As String
        Dim zipFile As String = Folder & "\backup.zip"
        ' Entry paths are relative to the root, Data/S; the GSeason.ini entry holds the season
        ' code checked against ActiveSeasonCode.
        Using zip As ZipArchive = Compression.ZipFile.Open(zipFile.Replace("\", "/"), ZipArchiveMode.Create)
            For Each entry As KeyValuePair(Of String, String) In New Dictionary(Of String, String) From {
                    {"Data/S/INI/GSeason.ini", "[Season]" & vbCrLf & "Code=" & season & vbCrLf}, {"Data/S/a.txt", "A"}}
                Using w As New StreamWriter(zip.CreateEntry(entry.Key).Open())
                    w.Write(entry.Value)
                End Using
            Next
        End Using
        ' The archive is written with no comment, so its last two bytes are the end record's zero
        ' comment length.
        Dim comment As Byte() = Text.Encoding.ASCII.GetBytes("C:\Data\S")
        Using stream As New FileStream(zipFile.Replace("\", "/"), FileMode.Open)
            stream.Position = stream.Length - 2
            ' Overwriting that length and appending the ASCII bytes attaches the root path as the
            ' zip comment.
            stream.Write(BitConverter.GetBytes(CUShort(comment.Length)), 0, 2)
            stream.Write(comment, 0, comment.Length)
        End Using
        Return zipFile
    End Function

    <Fact>
    Public Sub UnzipsIntoAFolderAndGivesTheComment()
        Dim origine As String = Nothing, comment As String = Nothing
        Dim zip As String = MakeZip("S24")
        ' The comment comes back as origine, the folder the backup was taken from.
        Assert.True(New GMCopy().UnZIPFiles(zip, Folder & "\out", "", origine))
        Assert.Equal("C:\Data\S", origine)
        Assert.Equal("A", File.ReadAllText(Folder & "/out/Data/S/a.txt"))
        Assert.True(New GMCopy().GetZipComment(zip, comment))
        Assert.Equal("C:\Data\S", comment)
    End Sub

    <Fact>
    Public Sub RestoresThroughTempKeepingTheDestinationSeason()
        Dim zip As String = MakeZip("S24"), origine As String = Nothing
        MakeFile("dest\INI\GSeason.ini", "mine")
        GB.ActiveSeasonCode = "S24"
        ' Files under the root land in dest, the existing GSeason.ini is kept, and the extracted
        ' copy stays under GB.Temp.
        Assert.True(New GMCopy().UnZIPInTemp(zip, Folder & "\dest", "", True, origine, True))
        Assert.Equal("A", File.ReadAllText(Folder & "/dest/a.txt"))
        Assert.Equal("mine", File.ReadAllText(Folder & "/dest/INI/GSeason.ini"))
        Assert.True(File.Exists(Folder & "/Temp/Data/S/a.txt"))
    End Sub

    <Fact>
    Public Sub RefusesABackupOfAnotherSeason()
        Dim zip As String = MakeZip("S23"), origine As String = Nothing
        GB.ActiveSeasonCode = "S24"
        ' The backup says S23 while S24 is active, so the restore fails and nothing reaches dest.
        Assert.False(New GMCopy().UnZIPInTemp(zip, Folder & "\dest", "", True, origine, True))
        Assert.Equal("La sauvegarde n'est pas celle de la saison active", GB.Error.message.Message)
        Assert.False(File.Exists(Folder & "/dest/a.txt"))
    End Sub

    <Fact>
    Public Sub ReportsABrokenZipFile()
        Dim origine As String = "", comment As String = "left"
        Dim broken As String = MakeFile("broken.zip", "not a zip")
        Assert.False(New GMCopy().UnZIPFiles(broken, Folder & "\out", "", origine))
        Assert.Equal("UnZIPFiles", GB.Error.Method)
        Assert.Equal("La décompression a échoué", GB.Error.message.Message)
        Assert.False(New GMCopy().GetZipComment(Folder & "\none.zip", comment))
        ' A missing archive fails without touching the comment argument.
        Assert.Equal("left", comment)
    End Sub
End Class
