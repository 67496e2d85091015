''' <summary>
''' Exercises GConfig on a real ini file written as UTF-16 text: typed writes and reads, defaults,
''' French boolean words, deleting keys and sections, and reading and writing whole sections. Each
''' test builds its file through Direct and checks both the returned values and the exact file text,
''' so line ends and section order matter.
''' </summary>
Public Class GConfigTests
    Inherits GBasicTest

    ''' <summary>
    ''' Nothing means no file is written, and GConfig opens whatever settings.ini holds. Otherwise
    ''' the text replaces the file as UTF-16.
    ''' </summary>
    Private Function Direct(Optional ByVal text As String = Nothing) As GConfig
        Dim fileName As String = Folder & "\settings.ini"
        If text IsNot Nothing Then File.WriteAllText(fileName, text, System.Text.Encoding.Unicode)
        Return New GConfig(fileName, True)
    End Function

    <Fact>
    Public Sub WritesAndReadsEveryType()
        Dim ini As GConfig = Direct()
        Dim s As String = Nothing, b As Boolean, i As Short, l As Integer, d As Double, dt As Date
        ' The value contains an equals sign. A later write to the same key replaces it, and
        ' ReadExtendedString reads it too.
        Assert.True(ini.WriteString("S", "text", "a=b"))
        Assert.True(ini.WriteBoolean("S", "flag", True))
        Assert.True(ini.WriteInteger("N", "short", 12))
        Assert.True(ini.WriteLong("N", "long", 123456))
        Assert.True(ini.WriteDouble("N", "double", 1234.5))
        Assert.True(ini.WriteDate("D", "when", #3/5/2024 14:07:09#))
        Assert.True(ini.WriteString("S", "text", "changed"))
        Assert.True(ini.ReadString("S", "text", "", s))
        Assert.Equal("changed", s)
        Assert.True(ini.ReadExtendedString("S", "text", "", s))
        ini.ReadBoolean("S", "flag", False, b)
        Assert.True(b)
        ini.ReadInteger("N", "short", 0, i)
        Assert.Equal(12S, i)
        ini.ReadLong("N", "long", 0, l)
        Assert.Equal(123456, l)
        ini.ReadDouble("N", "double", 0, d)
        Assert.Equal(1234.5, d)
        ini.ReadDate("D", "when", Date.MinValue, dt)
        Assert.Equal(#3/5/2024 14:07:09#, dt)
        ' Doubles are stored with a comma and four decimals, so 1234.5 appears as 1234,5000 in the
        ' file yet reads back as 1234.5.
        Assert.Contains("double=1234,5000", File.ReadAllText(ini.Filename))
    End Sub

    <Fact>
    Public Sub DefaultsAndFrenchBooleans()
        ' VRAI and faux are accepted in any case. An unknown word keeps the default passed in, and
        ' so does a double that does not parse.
        Dim ini As GConfig = Direct("[S]" & vbCrLf & "yes=VRAI" & vbCrLf & "no=faux" & vbCrLf & "odd=maybe" & vbCrLf & "n=x" & vbCrLf)
        Dim b As Boolean, s As String = Nothing, d As Double
        ini.ReadBoolean("S", "yes", False, b)
        Assert.True(b)
        ini.ReadBoolean("S", "no", True, b)
        Assert.False(b)
        ini.ReadBoolean("S", "odd", True, b)
        Assert.True(b)
        ' A missing key in an existing section returns True with the default. A missing section
        ' returns False, and s holds the empty default.
        Assert.True(ini.ReadString("S", "missing", "dflt", s))
        Assert.Equal("dflt", s)
        ini.ReadDouble("S", "n", 2.5, d)
        Assert.Equal(2.5, d)
        Assert.False(ini.ReadString("Other", "k", "", s))
        Assert.Equal("", s)
    End Sub

    <Fact>
    Public Sub DeletesKeysAndSections()
        Dim text As String = "[A]" & vbCrLf & "k=1" & vbCrLf & "[B]" & vbCrLf & "j=2" & vbCrLf & "[C]" & vbCrLf & "m=3" & vbCrLf
        Dim ini As GConfig = Direct(text)
        Dim s As String = Nothing
        ' Deleting a middle section removes its header and keys and leaves the sections on both
        ' sides exactly as they were.
        Assert.True(ini.DeleteSection("B"))
        Assert.True(ini.ReadString("A", "k", "", s))
        Assert.Equal("1", s)
        Assert.Equal("[A]" & vbCrLf & "k=1" & vbCrLf & "[C]" & vbCrLf & "m=3" & vbCrLf, File.ReadAllText(ini.Filename))

        ini = Direct(text)
        ' Deleting the first section makes [B] the new first line. Deleting the last section
        ' leaves nothing after B's key.
        Assert.True(ini.DeleteSection("A"))
        Assert.Equal("[B]" & vbCrLf & "j=2" & vbCrLf & "[C]" & vbCrLf & "m=3" & vbCrLf, File.ReadAllText(ini.Filename))
        Assert.True(ini.DeleteSection("C"))
        ' Deleting a section that does not exist still returns True.
        Assert.True(ini.DeleteSection("Missing"))
        Assert.Equal("[B]" & vbCrLf & "j=2" & vbCrLf, File.ReadAllText(ini.Filename))

        ' DeleteKey removes the key's line but keeps the now empty header.
        Assert.True(ini.DeleteKey("B", "j"))
        Assert.False(ini.ReadString("B", "j", "", s))
        Assert.Equal("[B]" & vbCrLf, File.ReadAllText(ini.Filename))
    End Sub

    <Fact>
    Public Sub ReadsAndWritesASection()
        Dim ini As GConfig = Direct("[A]" & vbCrLf & "; note" & vbCrLf & "x=1" & vbCrLf & "y=2" & vbCrLf & "[B]" & vbCrLf & "z=3" & vbCrLf)
        Dim n As Short, keys() As String = Nothing, values() As String = Nothing
        ' The comment line starting with ; is skipped. Keys and values come back in file order,
        ' with their count in n.
        Assert.True(ini.ReadSection("A", n, keys, values))
        Assert.Equal(2S, n)
        Assert.Equal({"x", "y"}, keys)
        Assert.Equal({"1", "2"}, values)
        Assert.False(ini.ReadSection("Missing", n, keys, values))
        ' Writing a section that does not exist yet adds it to the file.
        Assert.True(ini.WriteSection("N", 2, {"p", "q"}, {"7", "8"}))
        Dim s As String = Nothing
        ini.ReadString("N", "q", "", s)
        Assert.Equal("8", s)
        ' This overload takes a file name and returns values indexed by key. Its section name
        ' matches regardless of case, so b finds [B].
        Assert.Equal("3", ini.ReadSection(ini.Filename, "b")("z"))
        ' A count of 0 with Nothing arrays empties section N, so p is no longer found.
        Assert.True(ini.WriteSection("N", 0, Nothing, Nothing))
        Assert.False(ini.ReadString("N", "p", "", s))
        ' Rewriting an existing section replaces all its keys: y is gone and w is added, in the
        ' given order.
        Assert.True(ini.WriteSection("A", 2, {"x", "w"}, {"New", "Lyon"}))
        ini.ReadString("A", "x", "", s)
        Assert.Equal("New", s)
        Assert.True(ini.ReadSection("A", n, keys, values))
        Assert.Equal({"x", "w"}, keys)

        ' Values holding "[...]" are neither headers nor the section's end.
        ini = Direct("[B]" & vbCrLf & "j=[A]" & vbCrLf & "[A]" & vbCrLf & "k=[x]" & vbCrLf & "z=3" & vbCrLf)
        Assert.Equal("3", ini.ReadSection(ini.Filename, "A")("z"))
        Assert.True(ini.WriteSection("A", 1, {"k"}, {"y"}))
        ' The new lines of A end with Environment.NewLine, while the untouched B section keeps its
        ' CRLF.
        Assert.Equal("[B]" & vbCrLf & "j=[A]" & vbCrLf & "[A]" & Environment.NewLine & "k=y" & Environment.NewLine, File.ReadAllText(ini.Filename))

        ' The last line has no line end. Adding a new section after it must leave x=1 readable.
        ini = Direct("[A]" & vbCrLf & "x=1")
        Assert.True(ini.WriteSection("N", 1, {"p"}, {"7"}))
        ini.ReadString("A", "x", "", s)
        Assert.Equal("1", s)
    End Sub
End Class
