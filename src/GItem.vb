''' <summary>
''' Holds one list entry as a code, an optional suffix and a display label, and orders entries by
''' code then suffix so a sorted list can be binary-searched.
''' </summary>
<Serializable()>
Public Class GItem
  Implements IComparable(Of GItem), IComparable

  Public Code As String
  Public Suffix As String
  Public Label As String

  Public Sub New()
  End Sub

  Public Sub New(Code As String, Suffix As String, Label As String)
    Me.Code = Code
    Me.Suffix = Suffix
    Me.Label = Label
  End Sub

  Public Overrides Function ToString() As String
    Return Label
  End Function

  Public Function GetLabelWithoutCode() As String
    ' Returns the label text after its first space with leading spaces removed, so "AB    Sales"
    ' gives "Sales"; a label with no space comes back whole.
    Dim pos As Integer = Label.IndexOf(" "c)
    If pos >= 0 Then
      Return Label.Substring(pos).TrimStart()
    Else
      Return Label
    End If
  End Function

  Public Function CompareGItemTo(other As GItem) As Integer Implements IComparable(Of GItem).CompareTo
    Return Compare(Me, other)
  End Function

  Private Function Compare(x As GItem, y As GItem) As Integer
    Dim result As Integer = x.Code.CompareTo(y.Code)
    If result = 0 Then
      ' A missing suffix on either side counts as equal, so an item built without a suffix matches
      ' on code alone.
      If x.Suffix IsNot Nothing And y.Suffix IsNot Nothing Then
        Return x.Suffix.CompareTo(y.Suffix)
      Else
        Return 0
      End If
    Else
      Return result
    End If
  End Function

  Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
    If TypeOf obj Is GItem Then
      Return Compare(Me, CType(obj, GItem))
    Else
      Return 1
    End If
  End Function
End Class
