' Common class
''' <summary>
''' Generic collection
''' </summary>
Public Class GGenericCollection(Of GenericType)
    Implements IEnumerable
    Implements ICollection

    ''' <summary>
    ''' Microsoft.VisualBasic.Collection underneath, so positions are 1-based and keys are
    ''' matched without regard to case.
    ''' </summary>
    Private coll As Collection
    ''' <summary>
    ''' Returns the wrapped instance itself, not a copy, so changes made through it show up in
    ''' this collection.
    ''' </summary>
    Public ReadOnly Property Collection() As Collection
        Get
            Return coll
        End Get
    End Property

    ReadOnly Property ToArray() As GenericType()
        Get
            ' Count - 1 is the upper bound, so an empty collection gives arr(-1), a
            ' zero-length array.
            Dim arr(coll.Count - 1) As GenericType
            If coll.Count > 0 Then CopyTo(arr, 0)
            Return arr
        End Get
    End Property

    ''' <summary>
    ''' Create a new collection
    ''' </summary>
    Public Sub New()
        coll = New Collection()
    End Sub

    ''' <summary>
    ''' Create a new collection as a copy of an existing one
    ''' </summary>
    ''' <param name="IEnum">The collection where get objects for the new collection</param>
    Public Sub New(ByVal IEnum As System.Collections.IEnumerable)
        coll = New Collection()
        For Each O In IEnum
            ' Only an exact type match passes, so an instance of a class derived from
            ' GenericType is rejected. A Nothing element throws from GetType.
            If O.GetType Is GetType(GenericType) Then
                coll.Add(O)
            Else
                Throw New ArgumentException("Cannot add object to collection (" & Me.GetType.FullName & ") : Wrong object type " & O.GetType.FullName)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Add an object to the collection
    ''' </summary>
    ''' <param name="Value">The object to add</param>
    ''' <param name="Key">The identifier to associate with the object</param>
    ''' <param name="Before">The object will be insert before this parameter identifier</param>
    ''' <param name="After">The object will be insert after this parameter identifier</param>
    Public Overloads Sub Add(ByVal Value As GenericType, Optional ByVal Key As String = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal After As Object = Nothing)
        ' A Key of Nothing adds the item without a key. A duplicate key throws, and Before and
        ' After cannot both be given.
        coll.Add(Value, Key, Before, After)
    End Sub
    ''' <summary>
    ''' Alternate method to add objects
    ''' </summary>
    ''' <param name="list"></param>
    ''' <remarks></remarks>
    Public Overloads Sub AddRange(ByVal list As IList(Of GenericType))
        If list Is Nothing Then
            Exit Sub
        End If
        ' Items go in without keys, so Item(String), FindItem and ExistItem cannot reach them.
        For Each item As GenericType In list
            coll.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Delete an object from the collection
    ''' </summary>
    ''' <param name="Key">The identifier of the object</param>
    Public Overloads Sub Remove(ByVal Key As String)
        coll.Remove(Key)
    End Sub

    ''' <summary>
    ''' Delete an object from the collection
    ''' </summary>
    ''' <param name="Index">The index of the object</param>
    Public Overloads Sub Remove(ByVal Index As Integer)
        ' Index is 1-based, the same as for Item(Integer).
        coll.Remove(Index)
    End Sub

    ''' <summary>
    ''' Get an object from it's index in the collection
    ''' </summary>
    ''' <param name="Index">The index of the object</param>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As GenericType
        Get
            ' 1 is the first item; 0 or a value above Count throws.
            Return coll.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Get an object from it's key
    ''' </summary>
    ''' <param name="Key">The key of the object</param>
    Default Public ReadOnly Property Item(ByVal Key As String) As GenericType
        Get
            ' A key that is not present throws; FindItem returns Nothing instead.
            Return coll.Item(Key)
        End Get
    End Property

    ''' <summary>
    ''' Gets an enumerator that contains this collection.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return coll.GetEnumerator
    End Function

    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        ' index is a 0-based offset into array, unlike the 1-based positions of this
        ' collection.
        CType(coll, ICollection).CopyTo(array, index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return coll.Count
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return CType(coll, ICollection).IsSynchronized
        End Get
    End Property

    ''' <summary>
    ''' Gets an object that can be used to synchronize access to this collection.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return CType(coll, ICollection).SyncRoot
        End Get
    End Property

    'Additional methods
    Public Function Contains(ByVal value As GenericType) As Boolean
        Return CType(coll, IList).Contains(value)
    End Function
    Public Function IndexOf(ByVal value As GenericType) As Integer
        ' Turns the 0-based IList position into the 1-based one Item(Integer) takes; a value
        ' that is not found gives -1 + 1 = 0.
        Return CType(coll, IList).IndexOf(value) + 1
    End Function
    ''' <summary>
    ''' Returns Nothing, or the default of a value type, when the key is not present, instead of
    ''' throwing.
    ''' </summary>
    Public Function FindItem(ByVal key As String) As GenericType
        Dim ret As GenericType
        Try
            ret = CType(coll.Item(key), GenericType)
        Catch
            ret = Nothing
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Also True for a key whose stored value is Nothing.
    ''' </summary>
    Public Function ExistItem(ByVal key As String) As Boolean
        Try
            Dim obj As Object = coll.Item(key)
            Return True
        Catch
            Return False
        End Try
    End Function

End Class
