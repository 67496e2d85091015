''' <summary>
''' Checks three small types. GKeyboardKey maps key names or characters to Unicode codes and labels,
''' GTicketCodeUsage splits a letter code from its trailing number, and GCompanyCodeLabel compares
''' by all of its fields.
''' </summary>
Public Class LabelTests
    Inherits GBasicTest

    <Fact>
    Public Sub KeyboardKeysWithTheirCodesAndLabels()
        ' A key is found by name, such as Delete or Space, or by the character itself. A plain
        ' letter such as A is not in the table, so the lookup gives Nothing.
        Dim del As GKeyboardKey = GKeyboardKey.GetKeyboardKeyFromKey("Delete")
        Assert.Equal("U+007F", del.UnicodeKey)
        Assert.Equal("Suppr", del.Label)
        Assert.Equal("U+00E9", GKeyboardKey.GetKeyboardKeyFromKey("é").UnicodeKey)
        Assert.Equal("{", GKeyboardKey.GetKeyboardKeyFromKey("LeftCurlyBracket").Label)
        Assert.Equal("U+0020", GKeyboardKey.GetKeyboardKeyFromKey("Space").UnicodeKey)
        Assert.Equal({"U+002E", "."}, {GKeyboardKey.GetKeyboardKeyFromKey(".").UnicodeKey, GKeyboardKey.GetKeyboardKeyFromKey(".").Label})
        Assert.Null(GKeyboardKey.GetKeyboardKeyFromKey("A"))
        Assert.Equal(85, GKeyboardKey.GetAllKeyboardKeys().Count)
    End Sub

    <Fact>
    Public Sub TicketCodeUsageSplitsCodeAndUsage()
        ' The first argument is the company. The second splits where the trailing digits begin,
        ' and ToString joins company and text with a dash.
        Dim t As New GTicketCodeUsage("01", "ABC12")
        Assert.Equal({"ABC", "12"}, {t.Code, CStr(t.Usage)})
        Assert.Equal("01-ABC12", t.ToString())
        t = New GTicketCodeUsage("01", "ABC7")
        Assert.Equal({"ABC", "7"}, {t.Code, CStr(t.Usage)})
        ' Leading blanks are dropped before the split.
        t = New GTicketCodeUsage("01", " AB12")
        Assert.Equal({"AB", "12"}, {t.Code, CStr(t.Usage)})
        ' Text with no trailing digits, and Nothing, both give an empty code and usage 0.
        t = New GTicketCodeUsage("01", "ABC")
        Assert.Equal({"", "0"}, {t.Code, CStr(t.Usage)})
        t = New GTicketCodeUsage("01", Nothing)
        Assert.Equal({"", "0"}, {t.Code, CStr(t.Usage)})
        ' The three-argument form equals the parsed one only when the company also matches.
        Assert.Equal(New GTicketCodeUsage("01", "AB", 12), New GTicketCodeUsage("01", "AB12"))
        Assert.NotEqual(New GTicketCodeUsage("02", "AB", 12), New GTicketCodeUsage("01", "AB12"))
    End Sub

    <Fact>
    Public Sub CompanyCodeLabelsCompareAllFields()
        Dim a As New GCompanyCodeLabel("01", "A", "Adult")
        Assert.Equal(a, New GCompanyCodeLabel("01", "A", "Adult"))
        Assert.Equal(a.GetHashCode(), New GCompanyCodeLabel("01", "A", "Adult").GetHashCode())
        Assert.NotEqual(a, New GCompanyCodeLabel("01", "A", "Child"))
        ' Equals with an object of another type, here a string, returns False.
        Assert.False(a.Equals("01-A"))
    End Sub
End Class
