''' <summary>
''' Checks GBString's SQL literals and comparisons, trimming of values read from SQL, LIKE and
''' report criteria, hex AND and OR, search and replace, splitting and case changes. An empty or
''' blank string stands for NULL throughout, both in literals and in comparison operators.
''' </summary>
Public Class GBStringTests
    Inherits GBasicTest

    <Fact>
    Public Sub SqlLiteralsAndComparisons()
        ' Single quotes are doubled inside the literal, and an empty value becomes NULL without
        ' quotes.
        Assert.Equal("'O''Neil'", GBString.VBtoSQL("O'Neil"))
        Assert.Equal("NULL", New GBString("").VBtoSQL())
        Assert.Equal("='A'", GBString.VBtoSQLEgal("A"))
        ' Comparing with an empty value gives IS NULL, and difference gives IS NOT NULL, since =
        ' NULL matches no row in SQL.
        Assert.Equal(" IS NULL", GBString.VBtoSQLEgal(""))
        Assert.Equal("<>'A'", GBString.VBtoSQLDiff("A"))
        Assert.Equal(" IS NOT NULL", New GBString().VBtoSQLDiff())
    End Sub

    <Fact>
    Public Sub ValuesFromSqlAreTrimmedAndNullIsEmpty()
        Dim s As New GBString("x")
        s.SQLToVB(DBNull.Value)
        Assert.Equal("", s.Value)
        Assert.Equal("abc", GBString.ConvertFromSQL("  abc "))
        ' ReconvertToSQL trims first, so a string of blanks ends up as NULL.
        Assert.Equal("NULL", GBString.ReconvertToSQL("   "))
    End Sub

    <Fact>
    Public Sub LikeAndReportCriteria()
        ' * becomes % and ? becomes _, quotes are doubled, True adds a trailing %, and an empty
        ' criterion is '%', which matches everything.
        Assert.Equal("'AB%C_'", GBString.TranslateLikeCriteria("AB*C?"))
        Assert.Equal("'O''B%'", GBString.TranslateLikeCriteria("O'B", True))
        Assert.Equal("'%'", GBString.TranslateLikeCriteria(""))
        ' The report form keeps * and ?, True adds a trailing *, and an empty criterion is a bare
        ' * with no quotes.
        Assert.Equal("'A*?*'", GBString.TranslateLikeCRCriteria("A*?", True))
        Assert.Equal("*", GBString.TranslateLikeCRCriteria(""))
        ' The text is trimmed, then split at the quote and the CRLF, and the pieces are joined
        ' with {@Quote} and {@VBCrlf}. The result carries no outer quotes.
        Assert.Equal("it' + {@Quote} + 's' + {@VBCrlf} + 'ok", GBString.VBtoCR(" it's" & vbCrLf & "ok "))
    End Sub

    <Fact>
    Public Sub HexAndOrDigitByDigit()
        Dim s As New GBString("F0")
        ' The operation works hex digit by digit: F0 AND 3C = 30 and F0 OR 3C = FC. Operands of
        ' different lengths give an empty string.
        Assert.Equal("30", s.LogicAnd("3C"))
        Assert.Equal("FC", s.LogicOr("3C"))
        Assert.Equal("", s.LogicAnd("3"))
    End Sub

    <Fact>
    Public Sub PositionsCountAndReplace()
        Dim s As New GBString("aaaa")
        ' Positions are 1-based. In aaaa the last aa starts at 3, a search from 2 finds it at 2,
        ' and from 4 there is no room, so 0. CountSubstring counts non-overlapping matches, which
        ' makes 2.
        Assert.Equal(3, s.LastPosition("aa"))
        Assert.Equal(2, s.Position("aa", 2))
        Assert.Equal(0, s.Position("aa", 4))
        Assert.Equal(2, s.CountSubstring("aa"))
        ' Replacing aa by a in aaaa gives aa, so matches are replaced without overlap. With
        ' CompareMethod.Text, HELLO matches both cases of hello.
        s.Replace("aa", "a", CompareMethod.Binary)
        Assert.Equal("aa", s.Value)
        s.Value = "Hello hello"
        s.Replace("HELLO", "bye", CompareMethod.Text)
        Assert.Equal("bye bye", s.Value)
        s.Replace("bye", "hi")
        Assert.Equal("hi hi", s.Value)
    End Sub

    <Fact>
    Public Sub SeparateCutAndTrim()
        Dim s As New GBString("key=value=x")
        Dim head As String = Nothing, tail As String = Nothing
        ' Only the first separator splits the value. If the separator is absent, the whole value
        ' is the head and the tail is empty.
        s.Separate("=", head, tail)
        Assert.Equal({"key", "value=x"}, {head, tail})
        s.Separate(";", head, tail)
        Assert.Equal({"key=value=x", ""}, {head, tail})
        ' Cut(3) splits after the third character.
        s.Cut(3, head, tail)
        Assert.Equal({"key", "=value=x"}, {head, tail})
        s.Value = "abc" & vbNullChar & "junk"
        ' TrimChar cuts at the first null character and drops what follows it. TrimPos(2) then
        ' keeps only the first two characters.
        s.TrimChar()
        Assert.Equal("abc", s.Value)
        s.TrimPos(2)
        Assert.Equal("ab", s.Value)
    End Sub

    <Fact>
    Public Sub CaseChangesThroughVB6Format()
        Dim s As New GBString("Été ok")
        s.ConvertToUpperChar()
        Assert.Equal("ÉTÉ OK", s.Value)
        s.ConvertToLowerChar()
        Assert.Equal("été ok", s.Value)
    End Sub
End Class
