''' <summary>
''' Builds GBXMLNode trees in memory, turns them into XML text and files, and reads them back from
''' text or file. Attributes and children are walked with their First and Next cursors. Malformed
''' text and a missing file must both return False.
''' </summary>
Public Class GBXMLNodeTests
    Inherits GBasicTest

    Private Shared Function Node(ByVal name As String, Optional ByVal value As String = "") As GBXMLNode
        Return New GBXMLNode With {.Name = name, .Value = value}
    End Function

    <Fact>
    Public Sub BuildsSavesLoadsAndWalks()
        Dim root As GBXMLNode = Node("root")
        root.AddAttribute(Node("id", "7"))
        root.AddChild(Node("a", "x"))
        root.AddChild(Node("b", "y"))
        ' Attributes go in the start tag and children follow in the order they were added, with no
        ' whitespace between tags.
        Assert.Equal("<root id=""7""><a>x</a><b>y</b></root>", root.ConvertToXMLString())

        Dim fileName As String = Folder & "\doc.xml"
        Assert.True(root.Save(fileName))
        Dim loaded As New GBXMLNode()
        Assert.True(loaded.Load(fileName))
        Assert.Equal("root", loaded.Name)
        Assert.Equal("7", loaded.GetAttribute("id").Value)
        ' GetFirstChild starts the child cursor and GetNextChild moves it on, returning Nothing
        ' after the last child.
        Assert.Equal("a", loaded.GetFirstChild().Name)
        Assert.Equal("y", loaded.GetNextChild().Value)
        Assert.Null(loaded.GetNextChild())
        Assert.Equal("x", loaded.GetChildFromName("a").Value)
    End Sub

    <Fact>
    Public Sub LoadsFromStringAndRefusesBadXml()
        Dim n As New GBXMLNode()
        ' In mixed content the text before the child becomes the node's Value, and attributes keep
        ' their document order.
        Assert.True(n.ConvertFromXMLString("<r k=""1"" j=""2"">t<c/></r>"))
        Assert.Equal(2, n.GetNumberOfAttributes())
        Assert.Equal("k", n.GetFirstAttribute().Name)
        Assert.Equal("j", n.GetNextAttribute().Name)
        Assert.Equal("t", n.Value)
        Assert.Equal(1, n.GetNumberOfChildren())
        ' The XML declaration and a leading comment are skipped, so the first element becomes the
        ' node both from a string and from a file.
        Dim text As String = "<?xml version=""1.0""?><!-- note --><doc><c/></doc>"
        Dim fromString As New GBXMLNode()
        Assert.True(fromString.ConvertFromXMLString(text))
        Assert.Equal("doc", fromString.Name)
        Assert.Equal(1, fromString.GetNumberOfChildren())
        File.WriteAllText(Folder & "\noted.xml", text)
        Dim fromFile As New GBXMLNode()
        Assert.True(fromFile.Load(Folder & "\noted.xml"))
        Assert.Equal("doc", fromFile.Name)
        Assert.False(New GBXMLNode().ConvertFromXMLString("<r>"))
        Assert.False(New GBXMLNode().Load(Folder & "\missing.xml"))
    End Sub
End Class
