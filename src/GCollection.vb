''' <summary>
''' Keeps GColItem entries in a keyed VB Collection, using each entry's Key as the collection key so
''' that keys behave as a set. Inclusion, equality, difference, intersection and union compare
''' entries by key alone and build new GCollection results from the same items. Entries can also be
''' sorted in place by Info or Key, copied out as plain collections, or walked with FindFirstItem
''' and then FindNextItem, which share the curItem cursor.
''' </summary>
Public Class GCollection
    Private List As New Collection
    ''' <summary>
    ''' 1-based position last returned by the cursor methods; it starts at 0, so FindNextItem on a
    ''' fresh instance yields the first item.
    ''' </summary>
    Private curItem As Integer

    Public Sub New()

    End Sub

    Public Sub New(ByVal lst As GCollectionGBString)
        Dim strItem As GBString
        List = New Collection
        For Each strItem In lst
            Dim colItem As New GColItem(strItem, strItem.Value)
            Add(colItem)
        Next
    End Sub

    Public Function CloneTo(ByRef List As GCollection)
        ' A new collection holding the same items under the same keys.
        List = New GCollection
        For Each Item As GColItem In Me.List
            List.Add(Item)
        Next
    End Function

    Public Function IsEqualTo(ByRef List2 As GCollection) As Boolean
        ' Equal when both key sets match, whatever the Info values or order.
        IsEqualTo = IsIncludedIn(List2) And List2.IsIncludedIn(Me)
    End Function

    ''' <summary>
    ''' An empty collection counts as included in any other.
    ''' </summary>
    Public Function IsIncludedIn(ByRef List2 As GCollection) As Boolean
        Dim Item As GColItem
        Dim Incl As Boolean

        Incl = True

        For Each Item In List
            If Not List2.ExistColItem(Item.Key) Then
                Incl = False
                Exit For
            End If
        Next

        IsIncludedIn = Incl
    End Function

    Public Sub MakeSubtractionWith(ByRef List2 As GCollection, ByRef DifferenceList As GCollection)
        Dim Item As GColItem
        DifferenceList = New GCollection
        ' Only keys are compared, so a List2 item with different Info still excludes the entry;
        ' this collection's order is kept.
        For Each Item In List
            If Not List2.ExistColItem(Item.Key) Then
                DifferenceList.Add(Item)
            End If
        Next
    End Sub

    Public Sub MakeIntersectionWith(ByRef List2 As GCollection, ByRef IntersectionList As GCollection)
        Dim Item As GColItem
        IntersectionList = New GCollection
        For Each Item In List
            If List2.ExistColItem(Item.Key) Then
                IntersectionList.Add(Item)
            End If
        Next
    End Sub

    Public Sub MakeUnionWith(ByRef List2 As GCollection, ByRef UnionList As GCollection)
        Dim Item As GColItem
        Dim i As Short

        UnionList = New GCollection
        For Each Item In List
            UnionList.Add(Item)
        Next
        ' List2 is read by 1-based position and only its new keys are appended after all of ours;
        ' for example, keys a,b with b,c give a,b,c, keeping our b.
        For i = 1 To List2.Count
            If Not Me.ExistColItem(List2.Item(i).Key) Then
                UnionList.Add(List2.Item(i))
            End If
        Next
    End Sub

    Public Sub GetCollection(ByRef C As Collection)
        Dim i As Short

        C = New Collection
        For i = 1 To List.Count
            C.Add(CType(List(i), GColItem).Info, CType(List(i), GColItem).Key)
        Next
    End Sub

    Public Sub GetCollection(ByRef C As GCollectionGBString)
        Dim i As Short

        C = New GCollectionGBString
        For i = 1 To List.Count
            ' Every Info must be a GBString or this cast raises.
            C.Add(CType(CType(List(i), GColItem).Info, GBString), CType(List(i), GColItem).Key, Nothing, Nothing)
        Next
    End Sub

    Public Sub SortByValue(Optional ByRef Ascending As Boolean = True)
        Dim i, j As Short
        Dim Maxindex As Integer
        Dim ajIt As GColItem
        ' Selection sort: the chosen item is removed and re-added before position i under its own
        ' key. Only a strictly better Info replaces the pick, so equal values keep their order.
        ' Example Info 3,1,2: i=1 gives 1,3,2, then i=2 gives 1,2,3.
        For i = 1 To List.Count - 1
            ' trova il minimo tra i e List.Count
            Maxindex = i
            For j = i + 1 To List.Count
                If Ascending Then
                    If CType(List(j), GColItem).Info < CType(List(Maxindex), GColItem).Info Then
                        Maxindex = j
                    End If
                Else
                    If CType(List(j), GColItem).Info > CType(List(Maxindex), GColItem).Info Then
                        Maxindex = j
                    End If
                End If
            Next
            ajIt = CType(List(Maxindex), GColItem)
            List.Remove(Maxindex)
            List.Add(ajIt, ajIt.Key, i)
        Next
    End Sub

    Public Sub SortByKey(Optional ByRef Ascending As Boolean = True)
        Dim i, j As Short
        Dim Maxindex As Integer
        Dim ajIt As GColItem
        For i = 1 To List.Count - 1
            ' trova il minimo tra i e List.Count
            Maxindex = i
            For j = i + 1 To List.Count
                If Ascending Then
                    If CType(List(j), GColItem).Key < CType(List(Maxindex), GColItem).Key Then
                        Maxindex = j
                    End If
                Else
                    If CType(List(j), GColItem).Key > CType(List(Maxindex), GColItem).Key Then
                        Maxindex = j
                    End If
                End If
            Next
            ajIt = CType(List(Maxindex), GColItem)
            List.Remove(Maxindex)
            List.Add(ajIt, ajIt.Key, i)
        Next
    End Sub

    Public Sub Remove(ByRef Key As String)
        If ExistColItem(Key) Then
            List.Remove(Key)
        End If
    End Sub

    Public Function Add(ByRef Item As GColItem) As Boolean
        On Error GoTo err_Add
        ' Collection.Add raises on a duplicate key; the handler turns that, or any other error,
        ' into False.
        List.Add(Item, Item.Key)
        Add = True
        Exit Function
err_Add:
        Add = False
    End Function

    Public Function Count() As Integer
        Count = List.Count
    End Function

    Public Sub Clear()
        ' curItem is not reset, so restart iteration with FindFirstItem.
        List = New Collection
    End Sub

    Public Function ExistColItem(ByRef Key As String) As Boolean
        ExistColItem = GBI.ExistColItem(List, Key)
    End Function

    Public Function Item(ByRef Key As Object) As GColItem
        On Error GoTo err_Item
        ' Key may be a string key or a 1-based position; a missing one gives Nothing.
        Item = List.Item(Key)
        Exit Function
err_Item:
        Item = Nothing
    End Function

    Public Function FindFirstItem(ByRef Item As GColItem) As Boolean
        On Error GoTo err_FindFirstItem
        FindFirstItem = List.Count > 0
        If FindFirstItem Then
            curItem = 1
            Item = CType(List.Item(curItem), GColItem)
        End If
        Exit Function
err_FindFirstItem:
        FindFirstItem = False
    End Function

    Public Function FindNextItem(ByRef Item As GColItem) As Boolean
        On Error GoTo err_FindNextItem
        ' Removing items between calls shifts positions, so an item may be skipped; on False, Item
        ' keeps its previous value.
        FindNextItem = List.Count > curItem
        If FindNextItem Then
            curItem = curItem + 1
            Item = CType(List.Item(curItem), GColItem)
        End If
        Exit Function
err_FindNextItem:
        FindNextItem = False
    End Function

End Class
