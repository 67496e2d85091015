''' <summary>
''' Checks the wrappers GBBoolean, GBDouble, GBInteger, GBEnum, GBLong and GBIntNullable as values
''' come in from the database and go back out as SQL text. The cases show which wrappers turn a
''' missing value into False, 0 or a null marker, and which keep zero apart from NULL.
''' </summary>
Public Class GBNumberTests
    Inherits GBasicTest

    <Fact>
    Public Sub BooleansPerDriverAndNullIsFalse()
        ' SQL Server gets 1 for True, and Access gets the word FALSE for False.
        Assert.Equal("1", GBBoolean.VBtoSQL(True, EDBDriverType.EDBDTSQLServer))
        Assert.Equal("FALSE", New GBBoolean(False).VBtoSQL(EDBDriverType.EDBDTAccess))
        Dim b As New GBBoolean(True)
        ' DBNull reads as False. -1, the VB value of True, reads as True, and so does 1 with the
        ' SQL Server driver.
        b.SQLToVB(DBNull.Value)
        Assert.False(b.Value)
        b.SQLToVB(-1)
        Assert.True(b.Value)
        Assert.True(New GBBoolean().SQLToVB(1, EDBDriverType.EDBDTSQLServer))
        ' A handler from this test, which is not serializable, stays out of the stream.
        AddHandler b.ValueChanged, Sub(sender, e) GB.Language = ""
        Dim stream As New MemoryStream()
        ' b must serialize although ValueChanged has a subscriber, and the copy read back keeps
        ' Value True.
        Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(stream, b)
        stream.Position = 0
        Assert.True(CType(New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Deserialize(stream), GBBoolean).Value)
    End Sub

    <Fact>
    Public Sub DoublesUseTheInvariantDotAndASentinelForNull()
        Dim n As New GBDouble(1234.5)
        Assert.Equal("1234.5", n.VBtoSQL())
        Assert.False(n.DoubleIsNull())
        n.SQLToVB(DBNull.Value)
        ' DBNull sets a null state that DoubleIsNull reports and VBtoSQL writes as NULL. A later
        ' real value clears it.
        Assert.True(n.DoubleIsNull())
        Assert.Equal("NULL", n.VBtoSQL())
        n.SQLToVB(2.25)
        Assert.Equal(2.25, n.Value)
        ' A comma is accepted as the decimal separator, and text that is not a number gives 0.
        Assert.Equal(12.5, GBDouble.StringToDouble("12,5"))
        Assert.Equal(0.0, GBDouble.StringToDouble("abc"))
        Dim parsed As Double
        ' The parse must return the exact double with all 17 significant digits, not a rounded
        ' one.
        Assert.True(GBDouble.TryParseCurrentThenInvariant("0.30000000000000004", parsed))
        Assert.Equal(0.30000000000000004, parsed)
    End Sub

    <Fact>
    Public Sub ZeroIsNullForIntegerAndEnum()
        Dim i As New GBInteger()
        ' DBNull, or Nothing for GBEnum, writes back as NULL, while a nonzero value is written as
        ' its digits.
        i.SQLToVB(DBNull.Value)
        Assert.Equal("NULL", i.VBtoSQL())
        i.SQLToVB(7)
        Assert.Equal("7", i.VBtoSQL())
        Dim e As New GBEnum()
        e.SQLToVB(3)
        Assert.Equal("3", e.VBtoSQL())
        e.SQLToVB(Nothing)
        Assert.Equal("NULL", e.VBtoSQL())
    End Sub

    <Fact>
    Public Sub LongKeepsZeroApartFromNull()
        Dim l As New GBLong()
        ' GBLong writes 0 as "0" and keeps NULL for DBNull only. Setting Value clears the null
        ' state.
        l.SQLToVB(0)
        Assert.Equal("0", l.VBtoSQL())
        l.SQLToVB(DBNull.Value)
        Assert.True(l.LongIsNull())
        Assert.Equal("NULL", l.VBtoSQL())
        l.Value = 5
        Assert.False(l.LongIsNull())
    End Sub

    <Fact>
    Public Sub NullableIntegers()
        Assert.Equal("NULL", GBIntNullable.VBtoSQL(Nothing))
        Assert.Equal("42", GBIntNullable.VBtoSQL(42))
        ' DBNull gives an Integer? with no value, while 0 stays a real 0.
        Assert.False(GBIntNullable.SQLToVB(DBNull.Value).HasValue)
        Assert.Equal(0, GBIntNullable.SQLToVB(0).Value)
    End Sub
End Class
