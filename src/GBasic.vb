' Provides the program's string, XML and SQL-building helpers. GBString wraps one text value
' behind a property that raises ValueChanged on every assignment; its shared methods turn text
' into SQL literals, comparisons, LIKE patterns and formula text, and its instance methods run the
' same rules on the wrapped value. GBXMLNode is a small tree: it loads an XmlDocument into nodes
' holding a name, a text value, attribute nodes and child nodes, and writes the tree back out
' recursively. GCollectionGCodeAndCompany builds SQL filter fragments from code and company pairs
' through GBString's literal helpers. GCodeAndCompany, GColItem and GBTimePeriod are plain data
' holders.
Option Strict Off

Imports System.Xml
Imports Microsoft.VisualBasic.Compatibility

''' <summary>
''' Mutable string wrapper. Every change of the text, including those made by its own editing
''' methods and by the constructors, goes through the Value setter, so ValueChanged subscribers see
''' each one.
''' </summary>
<Serializable()> Public Class GBString

    ''' <summary>
    ''' Marked NonSerialized so handlers attached by other objects are not carried along when a
    ''' GBString is serialized.
    ''' </summary>
    <NonSerialized()> Event ValueChanged As EventHandler

    Public Sub New()
        MyBase.New()
        ' Goes through the property rather than the field, so the event fires here too, though
        ' nothing can be subscribed yet.
        Value = String.Empty
    End Sub

    Public Sub New(value As String)
        MyBase.New()

        Me.Value = value
    End Sub

    ''' <summary>
    ''' Builds a quoted SQL literal by doubling each apostrophe, e.g. O'Hara gives 'O''Hara'. An
    ''' empty string, or Nothing (which VB's = "" also treats as empty), gives the unquoted keyword
    ''' NULL.
    ''' </summary>
    Public Shared Function VBtoSQL(value As String) As String
        If value = "" Then
            VBtoSQL = "NULL"
        Else
            value = value.Replace("'", "''")
            VBtoSQL = "'" & value & "'"
        End If
    End Function

    Public Function VBtoSQL() As String
        VBtoSQL = VBtoSQL(Value)
    End Function

    ''' <summary>
    ''' Returns the right-hand side of an equality test: "A" gives ='A', while empty gives " IS
    ''' NULL", because "= NULL" would match no row in SQL.
    ''' </summary>
    Public Shared Function VBtoSQLEgal(value As String) As String
        If value = "" Then
            VBtoSQLEgal = " IS NULL"
        Else
            VBtoSQLEgal = "=" & VBtoSQL(value)
        End If
    End Function

    Public Function VBtoSQLEgal() As String
        VBtoSQLEgal = VBtoSQLEgal(Value)
    End Function

    ''' <summary>
    ''' Mirror of VBtoSQLEgal: "A" gives &lt;&gt;'A', empty gives " IS NOT NULL".
    ''' </summary>
    Public Shared Function VBtoSQLDiff(value As String) As String
        If value = "" Then
            VBtoSQLDiff = " IS NOT NULL"
        Else
            VBtoSQLDiff = "<>" & VBtoSQL(value)
        End If
    End Function

    Public Function VBtoSQLDiff() As String
        VBtoSQLDiff = VBtoSQLDiff(Value)
    End Function

    ''' <summary>
    ''' Normalises a value read from the database: whatever GGBasic.GetDBValue hands back is turned
    ''' into trimmed text, and Nothing becomes the empty string. Trim on an Object relies on late
    ''' binding under Option Strict Off.
    ''' </summary>
    Public Shared Function ConvertFromSQL(SQLValue As Object) As String
        Dim tmp As Object
        tmp = GGBasic.GetDBValue(SQLValue)
        If tmp Is Nothing Then
            ConvertFromSQL = ""
        Else
            ConvertFromSQL = Trim(tmp)
        End If

    End Function

    ''' <summary>
    ''' Round trip from a database value to a SQL literal. A value that trims to empty, e.g. "   ",
    ''' comes out as NULL rather than ''.
    ''' </summary>
    Public Shared Function ReconvertToSQL(SQLValue As Object) As String
        Return VBtoSQL(ConvertFromSQL(SQLValue))
    End Function

    Public Sub SQLToVB(SQLValue As Object)
        Value = ConvertFromSQL(SQLValue)
    End Sub

    Public Shared Function VBtoCR(value As String) As String
        Dim tmp As String
        Dim tmp2 As String
        Dim i As Integer

        value = Trim(value)
        tmp = ""
        If value = "" Then VBtoCR = "" : Exit Function
        tmp2 = value
        tmp = ""
        i = InStr(tmp2, "'")
        Do While i <> 0
            ' Left(tmp2, i - 1) drops the apostrophe itself, and Mid(tmp2, i + 1) resumes just
            ' after it.
            tmp = tmp & Left(tmp2, i - 1) & "' + {@Quote} + '"
            tmp2 = Mid(tmp2, i + 1)
            i = InStr(tmp2, "'")
        Loop
        tmp = tmp & tmp2
        tmp2 = tmp
        tmp = ""
        i = InStr(tmp2, vbCrLf)
        Do While i <> 0
            tmp = tmp & Left(tmp2, i - 1) & "' + {@VBCrlf} + '"
            ' Skips the two characters of the CR-LF pair. A lone CR or LF is left as it is.
            tmp2 = Mid(tmp2, i + 2)
            i = InStr(tmp2, vbCrLf)
        Loop
        tmp = tmp & tmp2

        VBtoCR = tmp
    End Function

    Public Function VBtoCR() As String
        ' Trims the stored value in place, which raises ValueChanged, before converting it.
        Value = Trim(Value)
        Return VBtoCR(Value)
    End Function

    ''' <summary>
    ''' Converts user wildcards into a quoted SQL LIKE pattern in three passes: apostrophes are
    ''' doubled, ? becomes _ and * becomes %. Example: O'B*? gives 'O''B%_', or 'O''B%_%' with
    ''' WithEndPercent. Empty input gives '%' whatever the flag says, so it matches everything. A %
    ''' or _ already in the input passes through and acts as a wildcard.
    ''' </summary>
    Public Shared Function TranslateLikeCriteria(value As String, Optional WithEndPercent As Boolean = False) As String
        Dim tmp As String
        Dim tmp2 As String
        Dim i As Integer

        If value = "" Then TranslateLikeCriteria = "'%'" : Exit Function
        tmp = value

        tmp2 = ""

        i = InStr(tmp, "'")
        Do While i <> 0
            ' Left(tmp, i) keeps the apostrophe, and one more is appended, which doubles it.
            tmp2 = tmp2 & Left(tmp, i) & "'"
            tmp = Mid(tmp, i + 1)
            i = InStr(tmp, "'")
        Loop
        tmp2 = tmp2 & tmp

        tmp = tmp2
        tmp2 = ""
        i = InStr(tmp, "?")
        Do While i <> 0
            tmp2 = tmp2 & Left(tmp, i - 1) & "_"
            tmp = Mid(tmp, i + 1)
            i = InStr(tmp, "?")
        Loop
        tmp2 = tmp2 & tmp

        tmp = tmp2
        tmp2 = ""
        i = InStr(tmp, "*")
        Do While i <> 0
            tmp2 = tmp2 & Left(tmp, i - 1) & "%"
            tmp = Mid(tmp, i + 1)
            i = InStr(tmp, "*")
        Loop
        tmp2 = tmp2 & tmp

        If WithEndPercent Then
            tmp2 = "'" & tmp2 & "%'"
        Else
            tmp2 = "'" & tmp2 & "'"
        End If

        TranslateLikeCriteria = tmp2

    End Function

    ''' <summary>
    ''' Same quoting as TranslateLikeCriteria, but the * and ? wildcards are kept and the optional
    ''' trailing wildcard is *. Empty input returns a bare * with no quotes around it.
    ''' </summary>
    Public Shared Function TranslateLikeCRCriteria(value As String, Optional WithEndPercent As Boolean = False) As String
        Dim tmp As String
        Dim tmp2 As String
        Dim i As Integer

        If value = "" Then TranslateLikeCRCriteria = "*" : Exit Function
        tmp = value

        tmp2 = ""

        i = InStr(tmp, "'")
        Do While i <> 0
            tmp2 = tmp2 & Left(tmp, i) & "'"
            tmp = Mid(tmp, i + 1)
            i = InStr(tmp, "'")
        Loop
        tmp2 = tmp2 & tmp

        If WithEndPercent Then
            tmp2 = "'" & tmp2 & "*'"
        Else
            tmp2 = "'" & tmp2 & "'"
        End If

        TranslateLikeCRCriteria = tmp2

    End Function

    Public Function TranslateLikeCRCriteria(Optional WithEndPercent As Boolean = False) As String
        Return TranslateLikeCRCriteria(Value, WithEndPercent)
    End Function

    Public Function TranslateLikeCriteria(Optional WithEndPercent As Boolean = False) As String
        Return TranslateLikeCriteria(Value, WithEndPercent)
    End Function


    ''' <summary>
    ''' Treats both strings as hex digits and ANDs them digit by digit, e.g. Value F0 with s 3C
    ''' gives 30. Strings of different length give an empty result. Each digit is read through Val
    ''' with an &amp;H prefix, and Hex writes the result in upper case.
    ''' </summary>
    Public Function LogicAnd(s As String) As String
        Dim i As Integer
        Dim tmp As String
        Dim ch1, ch2 As String
        If Len(s) = Len(Value) Then
            For i = 1 To Len(s)
                ch1 = Mid(s, i, 1)
                ch2 = Mid(Value, i, 1)
                tmp = tmp & Hex(Val("&H" & ch1) And Val("&H" & ch2))
            Next i
        Else
            tmp = ""
        End If
        LogicAnd = tmp
    End Function

    ''' <summary>
    ''' Same digit-by-digit scheme as LogicAnd, using OR: F0 with 3C gives FC.
    ''' </summary>
    Public Function LogicOr(s As String) As String
        Dim i As Integer
        Dim tmp As String
        Dim ch1, ch2 As String
        If Len(s) = Len(Value) Then
            For i = 1 To Len(s)
                ch1 = Mid(s, i, 1)
                ch2 = Mid(Value, i, 1)
                tmp = tmp & Hex(Val("&H" & ch1) Or Val("&H" & ch2))
            Next i
        Else
            tmp = ""
        End If
        LogicOr = tmp
    End Function


    ''' <summary>
    ''' Keeps only the text before the first occurrence of car and discards the rest. The default
    ''' null character cuts text at a terminating null. If car is absent, Value is reassigned
    ''' unchanged, which still raises ValueChanged.
    ''' </summary>
    Public Function TrimChar(Optional car As String = vbNullChar)
        Dim l, r As String
        Separate(car, l, r)
        Value = l
    End Function

    ''' <summary>
    ''' Keeps the first pos characters: 0 empties the value, a length larger than the string keeps
    ''' it all, and a negative pos keeps everything (see Cut).
    ''' </summary>
    Public Function TrimPos(pos As Integer)
        Dim l, r As String
        Cut(pos, l, r)
        Value = l
    End Function

    ''' <summary>
    ''' Scans forward one character past each hit, so overlapping matches count: in abab, ab is last
    ''' found at 3, and in aaa, aa is last found at 2. An empty s, or no match, returns 0.
    ''' </summary>
    Public Function LastPosition(s As String, Optional Compare As CompareMethod = CompareMethod.Binary) As Integer
        Dim i As Integer
        Dim tmp As Integer
        If s <> "" Then
            Do
                i = InStr(i + 1, Value, s, Compare)
                If i <> 0 Then
                    tmp = i
                End If
            Loop While i <> 0
        End If
        LastPosition = tmp
    End Function


    ''' <summary>
    ''' Returns the position of the n-th occurrence, with overlapping hits counted as in
    ''' LastPosition, e.g. ab in abab with n = 2 gives 3. If there are fewer than n hits, or n is
    ''' not positive, it returns 0.
    ''' </summary>
    Public Function Position(s As String, n As Integer, Optional Compare As CompareMethod = CompareMethod.Binary) As Integer
        Dim i As Integer
        Dim count As Short
        Dim tmp As Integer
        If s <> "" And n > 0 Then
            Do
                i = InStr(i + 1, Value, s, Compare)
                If i <> 0 Then
                    tmp = i
                    count = count + 1
                End If
            Loop Until (i = 0 Or count = n)
        End If
        Position = IIf(count = n, tmp, 0)
    End Function

    '*************************************************************************************
    '* Remplace toutes les occurrences d'une chaine de caractères par une autre
    '*************************************************************************************
    Public Sub Replace(oldValue As String, newValue As String)
        ' Ordinal replacement through String.Replace, which rejects an empty oldValue. The guard
        ' turns that case into no change.
        If oldValue <> "" Then Value = Value.Replace(oldValue, newValue)
    End Sub

    ''' <summary>
    ''' Replaces matches under the given comparison mode, so CompareMethod.Text also catches matches
    ''' that differ in case. After each hit it resumes after the matched text, so matches never
    ''' overlap: aaa with aa replaced by b gives ba.
    ''' </summary>
    Public Sub Replace(Search As String, Replacement As String, Compare As CompareMethod)
        Dim i, k As Integer
        Dim tmp As String
        If Search <> "" Then
            tmp = ""
            i = 1
            k = 1
            Do While (i > 0)
                i = InStr(k, Value, Search, Compare)
                If i > 0 Then
                    ' Appends the text between the end of the previous match (k) and this match
                    ' (i), then the replacement.
                    tmp = tmp & Mid(Value, k, i - k) & Replacement
                    k = i + Len(Search)
                End If
            Loop
            ' Adds the tail after the last match. When nothing matched, k is still 1 and this is
            ' the whole value.
            tmp = tmp + Mid(Value, k)
            Value = tmp
        End If
    End Sub

    ''' <summary>
    ''' Splits at the first separator and drops the separator itself: key=val=x split on = gives
    ''' Head key and Tail val=x. If it is not found, Head gets the whole value and Tail is empty.
    ''' Value itself is never changed.
    ''' </summary>
    Public Sub Separate(separator As String, ByRef Head As String, ByRef Tail As String, Optional Compare As CompareMethod = CompareMethod.Binary)
        Dim k As Integer
        k = InStr(1, Value, separator, Compare)
        If k = 0 Then
            Head = Value
            Tail = ""
        Else
            Head = Left(Value, k - 1)
            Tail = Mid(Value, k + Len(separator))
        End If
    End Sub

    ''' <summary>
    ''' Splits after pos characters: abcdef with pos 2 gives ab and cdef. A negative pos puts
    ''' everything in Head.
    ''' </summary>
    Public Sub Cut(pos As Integer, ByRef Head As String, ByRef Tail As String)
        If pos < 0 Then
            Head = Value
            Tail = ""
        Else
            Head = Left(Value, pos)
            Tail = Mid(Value, pos + 1)
        End If
    End Sub

    '*************************************************************************************
    '* Compte combien de fois la sous-chaine Substring apparait dans Value
    '*************************************************************************************
    Public Function CountSubstring(Substring As String, Optional Compare As CompareMethod = CompareMethod.Binary) As Integer
        Dim i As Integer
        Dim count As Integer
        Dim tmp As String
        count = 0
        tmp = Substring
        If tmp <> "" Then
            i = InStr(1, Value, tmp, Compare)
            Do While i <> 0
                count = count + 1
                ' Advances by the substring's length, so these counts do not overlap, unlike
                ' LastPosition and Position: aa occurs twice in aaaa here.
                i = InStr(i + Len(tmp), Value, tmp, Compare)
            Loop
        End If
        CountSubstring = count
    End Function

    '*************************************************************************************
    '* converts the string to upper case characters
    '*************************************************************************************
    Public Function ConvertToUpperChar()
        ' The > format character upper-cases the whole string. The assignment raises ValueChanged.
        Value = VB6.Format(Value, ">")
    End Function

    '*************************************************************************************
    '* converts the string to lower case characters
    '*************************************************************************************
    Public Function ConvertToLowerChar()
        ' The < format character lower-cases the whole string.
        Value = VB6.Format(Value, "<")
    End Function


    ''' <summary>
    ''' Wraps the value in double quotes for writing to a file. It reads the field directly, so
    ''' nothing is trimmed or escaped.
    ''' </summary>
    Public Function ToStringFile() As String
        ToStringFile = ControlChars.Quote & mvarValue & ControlChars.Quote
    End Function

    Public Overrides Function ToString() As String
        Return mvarValue
    End Function

    '*************************************************************************************
    '* Value is public for compatibility with VB6 GBString formatting. It is now
    '* a property. To keep the compatibility, a ValueChaged Event is created and raised
    '* by the Mutator
    '*************************************************************************************
    Public Property Value As String
        Get
            Return mvarValue
        End Get
        Set(value As String)
            ' Stores first and then notifies, so handlers reading Value see the new text.
            mvarValue = value
            RaiseEvent ValueChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Dim mvarValue As String
End Class

''' <summary>
''' Pairs a start and an end GBDate. The parameterless constructor leaves the two fresh GBDate
''' instances from the field initializers.
''' </summary>
<Serializable()> Public Class GBTimePeriod
    Public StartDate As New GBDate()
    Public EndDate As New GBDate()

    Public Sub New()

    End Sub

    Public Sub New(startDate As GBDate, endDate As GBDate)
        ' Replaces the field-initialized defaults with the values passed in.
        Me.StartDate = startDate
        Me.EndDate = endDate
    End Sub

End Class


''' <summary>
''' Named list type used for both attributes and children of a GBXMLNode.
''' </summary>
Public Class GCollectionGBXMLNode
    Inherits List(Of GBXMLNode)
End Class

''' <summary>
''' In-memory XML element. Attributes are stored as GBXMLNode entries that use only Name and Value,
''' children as nested nodes, and an element's text as Value.
''' </summary>
Public Class GBXMLNode

    Private mvarName As String
    Private mvarValue As String
    Private ReadOnly mvarAttributes As New GCollectionGBXMLNode
    Private ReadOnly mvarChildren As New GCollectionGBXMLNode
    ''' <summary>
    ''' Cursor shared by GetFirstAttribute and GetNextAttribute. Each node has one such cursor, so
    ''' two loops over the same node interfere.
    ''' </summary>
    Private IndexAttribute As Integer
    ''' <summary>
    ''' Cursor for GetFirstChild and GetNextChild, with the same one-per-node sharing.
    ''' </summary>
    Private IndexChild As Integer


    '*************************************************************************************
    '* Access to the documents Attributes
    '*************************************************************************************
    Public ReadOnly Property Attributes As GCollectionGBXMLNode
        Get
            Return mvarAttributes
        End Get
    End Property


    '*************************************************************************************
    '* Access to the node children
    '*************************************************************************************
    Public ReadOnly Property Children As GCollectionGBXMLNode
        Get
            Return mvarChildren
        End Get
    End Property


    '*************************************************************************************
    '* Add a Field
    '*************************************************************************************
    Public Function AddAttribute(XMLField As GBXMLNode) As Boolean
        ' Appends without checking names, so duplicates are kept. Always returns True.
        mvarAttributes.Add(XMLField)
        Return True
    End Function

    '*************************************************************************************
    '* Add a Child
    '*************************************************************************************
    Public Function AddChild(XMLChild As GBXMLNode) As Boolean
        mvarChildren.Add(XMLChild)
        Return True
    End Function


    '*************************************************************************************
    '* Convert XML doc to RootNode
    '*************************************************************************************
    Private Sub ConvertFromXML(RootNode As XmlNode)
        ' Recursively copies a DOM element into this node. Existing attributes and children are
        ' not cleared, so loading into a used node adds to what is there.
        Name = RootNode.Name
        If (RootNode.Attributes IsNot Nothing) Then
            Dim saveattr As XmlAttribute
            For Each saveattr In RootNode.Attributes
                Dim XMLatt As New GBXMLNode()
                XMLatt.Name = saveattr.Name
                XMLatt.Value = saveattr.Value
                AddAttribute(XMLatt)
            Next saveattr
        End If
        If (RootNode.ChildNodes IsNot Nothing) Then
            Dim mynode As XmlNode
            For Each mynode In RootNode.ChildNodes
                If TypeOf (mynode) Is XmlText Then
                    ' Text children become this node's Value. If several text pieces sit between
                    ' child elements, the last one wins. Other node kinds, such as CDATA or
                    ' comments, fall to the Else branch and become child nodes.
                    Value = CType(mynode, XmlText).Value
                Else
                    Dim XMLChild As New GBXMLNode()
                    XMLChild.ConvertFromXML(mynode)
                    AddChild(XMLChild)
                End If
            Next mynode
        End If

    End Sub

    '*************************************************************************************
    '* loads XML document from a xmlstring
    '*************************************************************************************
    Public Function ConvertFromXMLString(XMLString As String) As Boolean

        Dim MyDOM As New XmlDocument
        ' With no resolver, the DOM does not fetch external DTDs or entities while parsing.
        MyDOM.XmlResolver = Nothing

        Try
            MyDOM.LoadXml(XMLString)
        Catch ex As Exception
            ' A parse failure is reported as False, and the node is left as it was.
            Return False
        End Try

        ' The root element is converted, past any leading declaration or comment.
        ConvertFromXML(MyDOM.DocumentElement)
        Return True

    End Function
    '*************************************************************************************
    '* Convert NODE to XML
    '*************************************************************************************
    Private Function ConvertToXml() As XmlDocument

        ' Starts an empty document. Passing Nothing as the parent makes this node the document
        ' element.
        Dim xdoc As New XmlDocument

        ConvertNodeToXML(xdoc, Nothing)
        Return xdoc
    End Function

    '*************************************************************************************
    '* Convert NODE to XML
    '**************************************************************************************
    Private Sub ConvertNodeToXML(xdoc As XmlDocument, rootnode As XmlNode)


        Dim xelem As XmlElement

        xelem = xdoc.CreateElement(Name)
        ' Sets the text before any children are appended, so after a save and reload the text
        ' comes before the child elements.
        xelem.InnerText = Value

        If rootnode Is Nothing Then
            xdoc.AppendChild(xelem)
        Else
            rootnode.AppendChild(xelem)
        End If

        For Each XMLatt As GBXMLNode In mvarAttributes
            ' SetAttribute overwrites, so two stored attributes with the same name come out as
            ' one, holding the later value.
            xelem.SetAttribute(XMLatt.Name, XMLatt.Value)
        Next XMLatt

        For Each XMLnode As GBXMLNode In mvarChildren
            XMLnode.ConvertNodeToXML(xdoc, xelem)
        Next XMLnode

    End Sub

    Public Function ConvertToXMLString() As String

        Dim MyDOM As XmlDocument = ConvertToXml()

        Return MyDOM.OuterXml

    End Function
    '*************************************************************************************
    '* Returns the Number of Attributes
    '*************************************************************************************
    Public Function GetNumberOfAttributes() As Integer
        ' Counts stored attribute entries, duplicates included.
        GetNumberOfAttributes = mvarAttributes.Count
    End Function

    '*************************************************************************************
    '* Returns the Field info for attribute name Name
    '*************************************************************************************
    Public Function GetAttribute(Name As String) As GBXMLNode
        ' Returns the first attribute whose name matches, or Nothing when there is none.
        For Each XMLatt As GBXMLNode In mvarAttributes
            If (XMLatt.Name = Name) Then
                Return XMLatt
            End If
        Next XMLatt
        Return Nothing
    End Function

    '*************************************************************************************
    '* return the first field info
    '*************************************************************************************
    Public Function GetFirstAttribute() As GBXMLNode
        ' Resets the shared cursor. Call this before GetNextAttribute, because a fresh cursor
        ' starts at 0 and GetNextAttribute alone would skip the first entry.
        IndexAttribute = 0
        If mvarAttributes.Count > 0 Then
            Return mvarAttributes(IndexAttribute)
        Else
            Return Nothing
        End If
    End Function


    '*************************************************************************************
    '* return the next field info
    '*************************************************************************************
    Public Function GetNextAttribute() As GBXMLNode
        ' Moves the cursor on and returns Nothing once it passes the end. Later calls keep
        ' returning Nothing until GetFirstAttribute resets it.
        IndexAttribute += 1
        If (IndexAttribute < mvarAttributes.Count) Then
            Return mvarAttributes(IndexAttribute)
        Else
            Return Nothing
        End If
    End Function

    '*************************************************************************************
    '* Returns the Number of Children
    '*************************************************************************************
    Public Function GetNumberOfChildren() As Integer
        Return mvarChildren.Count
    End Function

    '*************************************************************************************
    '* return the first Child
    '*************************************************************************************
    Public Function GetFirstChild() As GBXMLNode
        ' Resets the child cursor, as GetFirstAttribute does for attributes.
        IndexChild = 0
        If (mvarChildren.Count > 0) Then
            Return mvarChildren(IndexChild)
        Else
            Return Nothing
        End If

    End Function


    '*************************************************************************************
    '* return the next field info
    '*************************************************************************************
    Public Function GetNextChild() As GBXMLNode
        ' Returns Nothing once the cursor passes the last child.
        IndexChild += 1
        If (IndexChild < mvarChildren.Count) Then
            Return mvarChildren(IndexChild)
        Else
            Return Nothing
        End If
    End Function

    '*************************************************************************************
    '* return the first Child matching name
    '*************************************************************************************
    Public Function GetChildFromName(Name As String) As GBXMLNode
        ' Returns the first direct child with this name, without searching deeper levels.
        For Each XMLnode As GBXMLNode In mvarChildren
            If (XMLnode.Name = Name) Then
                Return XMLnode
            End If
        Next XMLnode
        Return Nothing
    End Function

    '*************************************************************************************
    '* loads XML document from a file.
    '*************************************************************************************
    Public Function Load(FileName As String) As Boolean

        ' Same load path as ConvertFromXMLString, but reading from a file. An unreadable or
        ' malformed file returns False.
        Dim MyDOM As New XmlDocument
        MyDOM.XmlResolver = Nothing

        Try
            MyDOM.Load(FileName)
        Catch ex As Exception
            Return False
        End Try
        ' The root element is converted, past any declaration or comment around it.
        ConvertFromXML(MyDOM.DocumentElement)
        Return True

    End Function

    '*************************************************************************************
    '* Saves XML document in a file
    '*************************************************************************************
    Public Function Save(FileName As String) As Boolean
        ' Writes the tree in one line with an XML declaration, no indentation, and the text
        ' encoded in the code page passed to GetEncoding.
        Dim XMLdoc As XmlDocument = ConvertToXml()
        Dim NewFile As XmlWriter = Nothing
        Dim Settings As New XmlWriterSettings()
        Settings.Encoding = System.Text.Encoding.GetEncoding(1252)
        ' None writes line breaks inside text exactly as stored, with no normalisation.
        Settings.NewLineHandling = NewLineHandling.None
        Settings.NewLineOnAttributes = False
        Settings.OmitXmlDeclaration = False
        Settings.Indent = False
        Try
            NewFile = XmlWriter.Create(FileName, Settings)
            XMLdoc.Save(NewFile)
        Catch ex As Exception
            ' Reports failure as False. The Finally block below still runs first.
            Return False
        Finally
            ' The file is closed on failure too, so it is not left locked.
            If NewFile IsNot Nothing Then NewFile.Close()
        End Try
        Return True
    End Function

    Public Property Name As String
        Get
            Return mvarName
        End Get
        Set(value As String)
            mvarName = value
        End Set
    End Property

    Public Property Value As String
        Get
            Return mvarValue
        End Get
        Set(value As String)
            mvarValue = value
        End Set
    End Property

End Class


''' <summary>
''' Builds SQL filter fragments that match a list of code and company pairs, grouping the codes by
''' company.
''' </summary>
Public Class GCollectionGCodeAndCompany
    Inherits GGenericCollection(Of GCodeAndCompany)

    ''' <summary>
    ''' Returns a fragment to append to a WHERE clause that already has a condition. One call
    ''' handles the first item's company as CompanyField=... AND CodeField IN(...), then recurses
    ''' with recurs True on the other companies, each of which adds an OR group. Example:
    ''' (A,1),(B,1),(C,2) with fields CODE and CIE gives  AND ((CIE='1' AND CODE IN('A','B')) OR
    ''' (CODE='C'  AND CIE='2')). An empty list gives an empty string, so no filter is added.
    ''' </summary>
    Public Function MakeSQLLimitEgal(CodeFieldName As String, CompanyFieldName As String, recurs As Boolean) As String
        If Count = 0 Then
            MakeSQLLimitEgal = ""
        ElseIf Count = 1 Then
            Dim ret As String
            ' Only the outermost call opens with AND and an extra parenthesis. Recursive calls
            ' open with OR and leave the final closing parenthesis to the outermost call.
            If recurs Then
                ret = " OR ("
            Else
                ret = " AND (("
            End If
            ' A single pair becomes a direct code and company test. The indexer is 1-based here,
            ' as the 1 To Count loops elsewhere show.
            ret &= CodeFieldName & New GBString(Me(1).Code).VBtoSQLEgal & "  AND " & CompanyFieldName & New GBString(Me(1).CompanyCode).VBtoSQLEgal & ")"
            If Not recurs Then
                ret += ")"
            End If
            MakeSQLLimitEgal = ret
        Else
            Dim col As New GCollectionGCodeAndCompany
            ' The first item picks which company this level handles. Each recursion removes one
            ' company, so the depth equals the number of distinct companies.
            Dim cie As String = Me.Item(1).CompanyCode
            For Each C As GCodeAndCompany In Me
                If (C.CompanyCode = cie) Then
                    col.Add(C, Nothing, Nothing, Nothing)
                End If
            Next C
            Dim tmp As String
            If recurs Then
                tmp = " OR ("
            Else
                tmp = " AND (("
            End If
            tmp &= CompanyFieldName & New GBString(cie).VBtoSQLEgal()
            tmp &= " AND " & CodeFieldName & " IN("
            For i As Integer = 1 To col.Count
                tmp &= New GBString(col(i).Code).VBtoSQL()
                If i < col.Count Then
                    tmp &= ","
                End If
            Next i
            tmp &= "))"
            ' When every item shares this company there is no OR tail, so the outermost call
            ' closes its extra parenthesis here.
            If Not recurs And col.Count = Count Then
                tmp &= ")"
            End If
            If col.Count = Count Then
                MakeSQLLimitEgal = tmp
            Else
                Dim col2 As New GCollectionGCodeAndCompany
                For Each C As GCodeAndCompany In Me
                    If (C.CompanyCode <> cie) Then
                        col2.Add(C, Nothing, Nothing, Nothing)
                    End If
                Next C
                ' The rest of the companies add OR groups. Any remaining single pair takes the
                ' Count = 1 branch.
                tmp &= col2.MakeSQLLimitEgal(CodeFieldName, CompanyFieldName, True)
                If Not recurs Then
                    tmp &= ")"
                End If

                MakeSQLLimitEgal = tmp
            End If

        End If
    End Function


    ''' <summary>
    ''' Same grouping as MakeSQLLimitEgal, but the outermost call opens with AND NOT, so the whole
    ''' OR chain is negated and rows matching any pair are excluded.
    ''' </summary>
    Public Function MakeSQLLimitDiff(CodeFieldName As String, CompanyFieldName As String, recurs As Boolean) As String
        If Count = 0 Then
            MakeSQLLimitDiff = ""
        ElseIf Count = 1 Then
            Dim ret As String
            If recurs Then
                ret = " OR ("
            Else
                ret = " AND NOT (("
            End If
            ret &= CodeFieldName & New GBString(Me(1).Code).VBtoSQLEgal & "  AND " & CompanyFieldName & New GBString(Me(1).CompanyCode).VBtoSQLEgal & ")"
            If Not recurs Then
                ret += ")"
            End If
            MakeSQLLimitDiff = ret
        Else
            Dim col As New GCollectionGCodeAndCompany
            Dim cie As String = Me.Item(1).CompanyCode
            For Each C As GCodeAndCompany In Me
                If (C.CompanyCode = cie) Then
                    col.Add(C, Nothing, Nothing, Nothing)
                End If
            Next C
            Dim tmp As String
            If recurs Then
                tmp = " OR ("
            Else
                tmp = " AND NOT (("
            End If
            tmp &= CompanyFieldName & New GBString(cie).VBtoSQLEgal()
            tmp &= " AND " & CodeFieldName & " IN("
            For i As Integer = 1 To col.Count
                tmp &= New GBString(col(i).Code).VBtoSQL()
                If i < col.Count Then
                    tmp &= ","
                End If
            Next i
            tmp &= "))"
            If Not recurs And col.Count = Count Then
                tmp &= ")"
            End If
            If col.Count = Count Then
                MakeSQLLimitDiff = tmp
            Else
                Dim col2 As New GCollectionGCodeAndCompany
                For Each C As GCodeAndCompany In Me
                    If (C.CompanyCode <> cie) Then
                        col2.Add(C, Nothing, Nothing, Nothing)
                    End If
                Next C
                ' With recurs True, this method and MakeSQLLimitEgal build identical text, so the
                ' OR tail comes out the same whichever one builds it.
                tmp &= col2.MakeSQLLimitEgal(CodeFieldName, CompanyFieldName, True)
                If Not recurs Then
                    tmp &= ")"
                End If

                MakeSQLLimitDiff = tmp
            End If
        End If
    End Function

End Class

''' <summary>
''' A code qualified by the company it belongs to. Two pairs are equal when both fields match.
''' </summary>
Public Class GCodeAndCompany

    Public Code As String
    Public CompanyCode As String

    Public Sub New()
    End Sub

    Public Sub New(Code As String, CompanyCode As String)
        Me.Code = Code
        Me.CompanyCode = CompanyCode
    End Sub

    Public Overloads Overrides Function Equals(obj As Object) As Boolean
        If Not (TypeOf obj Is GCodeAndCompany) Then
            Return False
        End If
        Return Equals(DirectCast(obj, GCodeAndCompany))
    End Function

    Public Overloads Function Equals(value As GCodeAndCompany) As Boolean
        Return Me.Code = value.Code AndAlso Me.CompanyCode = value.CompanyCode
    End Function

    Public Overloads Overrides Function GetHashCode() As Integer
        ' Derived from the same two fields Equals compares, so equal pairs always get equal hash
        ' codes.
        Return (CompanyCode + Code).GetHashCode()
    End Function

    Public Overloads Overrides Function ToString() As String
        ' Shows the pair as code-company, e.g. A12-01.
        Return Code & "-" & CompanyCode
    End Function

End Class

''' <summary>
''' Pairs any payload with a string key. The key can only be set through Init, either from the
''' constructor or by a later call that re-keys the item.
''' </summary>
Public Class GColItem
    Private mvarKey As String
    Public Info As Object

    Public Sub New()
    End Sub

    Public Sub New(Info As Object, Key As String)
        Init(Info, Key)
    End Sub

    Public ReadOnly Property Key As String
        Get
            Return mvarKey
        End Get
    End Property


    Public Sub Init(Info As Object, Key As String)
        Me.Info = Info
        mvarKey = Key
    End Sub

End Class
