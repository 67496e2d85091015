''' <summary>
''' Tests the GBasic collections: code/company pairs that build SQL WHERE fragments, the keyed
''' GCollection with its walk, set operations, sorting and cloning, and the typed collections
''' reached by index, key or position. Pairs and Keyed build collections from strings, and KeysOf
''' walks a collection into one string of keys, so most checks compare a single concatenated string.
''' Positions are 1-based throughout, as Item(3), col(3) and IndexOf show.
''' </summary>
Public Class CollectionTests
    Inherits GBasicTest

    ''' <summary>
    ''' Each argument is "Code-Company", split at the hyphen; an argument with no "-" would throw on
    ''' the (1) index.
    ''' </summary>
    Private Shared Function Pairs(ByVal ParamArray codes() As String) As GCollectionGCodeAndCompany
        Dim col As New GCollectionGCodeAndCompany()
        For Each c As String In codes
            col.Add(New GCodeAndCompany(c.Split("-"c)(0), c.Split("-"c)(1)))
        Next
        Return col
    End Function

    <Fact>
    Public Sub SqlFiltersFromCodeAndCompanyPairs()
        Assert.Equal("", Pairs().MakeSQLLimitEgal("Code", "Cie", False))
        Assert.Equal(" AND ((Code='A'  AND Cie='1'))", Pairs("A-1").MakeSQLLimitEgal("Code", "Cie", False))
        ' Codes that share company 1 are grouped into one IN list, while a lone pair gets two
        ' equalities. The groups are ORed inside a single " AND (...)", an empty collection gives
        ' "", and MakeSQLLimitDiff wraps the same text in NOT.
        Assert.Equal(" AND ((Cie='1' AND Code IN('A','B')) OR (Code='C'  AND Cie='2'))",
                     Pairs("A-1", "B-1", "C-2").MakeSQLLimitEgal("Code", "Cie", False))
        Assert.Equal(" AND NOT ((Cie='1' AND Code IN('A','B')))", Pairs("A-1", "B-1").MakeSQLLimitDiff("Code", "Cie", False))
        Assert.True(New GCodeAndCompany("A", "1").Equals(New GCodeAndCompany("A", "1")))
    End Sub

    Private Shared Function Keyed(ByVal ParamArray keys() As String) As GCollection
        Dim col As New GCollection()
        For Each k As String In keys
            ' The first argument becomes Info and the second becomes Key. KeysOf returns
            ' upper-case keys and Item("A").Info is "a", which bears this out.
            col.Add(New GColItem(k.ToLower(), k))
        Next
        Return col
    End Function

    Private Shared Function KeysOf(ByVal col As GCollection) As String
        Dim item As GColItem = Nothing
        Dim keys As String = ""
        ' FindFirstItem and FindNextItem fill item by reference and return False when there is
        ' nothing more, so an empty collection yields "".
        Dim more As Boolean = col.FindFirstItem(item)
        Do While more
            keys &= item.Key
            more = col.FindNextItem(item)
        Loop
        Return keys
    End Function

    <Fact>
    Public Sub KeyedCollectionAddRemoveItemAndWalk()
        Dim col As GCollection = Keyed("B", "A", "C")
        ' The key "B" is already present, so Add returns False rather than throwing.
        Assert.False(col.Add(New GColItem("b", "B")))
        Assert.Equal("a", col.Item("A").Info)
        Assert.Equal("C", col.Item(3).Key)
        ' Looking up a missing key gives Nothing, and Remove("Z") on a missing key is ignored
        ' without error.
        Assert.Null(col.Item("Z"))
        col.Remove("A")
        col.Remove("Z")
        Assert.Equal("BC", KeysOf(col))
    End Sub

    <Fact>
    Public Sub SetOperationsCompareKeys()
        Dim ab As GCollection = Keyed("A", "B"), bc As GCollection = Keyed("B", "C")
        Dim result As GCollection = Nothing
        ab.MakeUnionWith(bc, result)
        Assert.Equal("ABC", KeysOf(result))
        ab.MakeIntersectionWith(bc, result)
        Assert.Equal("B", KeysOf(result))
        ab.MakeSubtractionWith(bc, result)
        Assert.Equal("A", KeysOf(result))
        Assert.True(ab.IsEqualTo(Keyed("B", "A")))
        Assert.False(ab.IsEqualTo(bc))
        ' An empty collection counts as included in any other.
        Assert.True(New GCollection().IsIncludedIn(ab))
    End Sub

    <Fact>
    Public Sub SortsAndCloneTo()
        Dim col As GCollection = Keyed("B", "C", "A")
        col.SortByKey()
        Assert.Equal("ABC", KeysOf(col))
        col.SortByKey(False)
        Assert.Equal("CBA", KeysOf(col))
        Dim byValue As New GCollection()
        byValue.Add(New GColItem(3, "x"))
        byValue.Add(New GColItem(1, "y"))
        byValue.Add(New GColItem(2, "z"))
        ' SortByValue orders items by Info: 1, 2, 3 gives the keys y, z, x.
        byValue.SortByValue()
        Assert.Equal("yzx", KeysOf(byValue))
        Dim copy As GCollection = Nothing
        col.CloneTo(copy)
        Assert.NotSame(col, copy)
        Assert.Equal("CBA", KeysOf(copy))
        ' CloneTo makes a new collection that shares the item objects. Removing from the copy
        ' still leaves the source with 3 items.
        Assert.Same(col.Item("A"), copy.Item("A"))
        copy.Remove("A")
        Assert.Equal(3, col.Count())
    End Sub

    <Fact>
    Public Sub TypedCollectionsByIndexKeyAndPosition()
        Dim col As New GCollectionString()
        col.Add("one", "1")
        col.Add("three", "3")
        ' Before and After take either a key or a 1-based position. The adds go one,three, then
        ' one,two,three, then zero first, then four after three.
        col.Add("two", "2", Before:="3")
        col.Add("zero", "0", Before:=1)
        col.Add("four", "4", After:="3")
        Assert.Equal({"zero", "one", "two", "three", "four"}, col.ToArray)
        Assert.Equal("two", col(3))
        Assert.Equal("three", col("3"))
        Assert.Equal(4, col.IndexOf("three"))
        ' An absent value gives 0, which is never a valid 1-based position.
        Assert.Equal(0, col.IndexOf("five"))
        Assert.Null(col.FindItem("5"))
        Assert.True(col.ExistItem("2"))
        Assert.False(col.ExistItem("5"))
        col.Remove("0")
        col.Remove(1)
        Assert.Equal({"two", "three", "four"}, col.ToArray)
        ' A duplicate key throws ArgumentException here, whereas GCollection.Add returns False.
        Assert.Throws(Of ArgumentException)(Sub() col.Add("again", "2"))
    End Sub

    <Fact>
    Public Sub CopyConstructorTakesOnlyTheExactType()
        Dim copy As New GGenericCollection(Of GBDouble)(New List(Of GBDouble) From {New GBDouble(1), New GBDouble(2)})
        Assert.Equal(2.0, copy(2).Value)
        Assert.Empty(New GCollectionInteger().ToArray)
        ' The copy constructor accepts a list of the exact item type. An array that mixes 1 and
        ' "x" throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() New GGenericCollection(Of Integer)(New Object() {1, "x"}))
    End Sub
End Class
