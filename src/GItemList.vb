Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Cette classe est suceptible de remplacer la combinaison
''' d'une List(of String) avec un tableau synchronisé (celui qui contient le "code" par
''' exemple).
''' </summary>
''' <remarks>
''' Elle est maintenant plus simple : il n'y a plus qu'une seule liste à trier
''' par Code et éventuellement CodeSociété. la recherche linéaire de position du code
''' dans la liste devient inutile (on sait qu'il est là où il est). Les manipulations de
''' données grâce au lambda simplifient considérablement le code exécuté à l'affichage
''' du contrôle ListBox.
''' De plus, il est maintenant possible de définir une liste de contrôle qui n'est pas forcément
''' triée par ordre alphabétique ni numérique (exemple la liste des mois : mars, avril, mai...
''' ou encore une liste de "status" comme "on", "off")
''' </remarks>
Public Class GItemList
  Inherits List(Of GItem)
  ''' <summary>
  ''' When True, SearchItem relies on BinarySearch, so the list must already be in the order
  ''' GItem.CompareTo defines: Code, then Suffix.
  ''' </summary>
  Private m_IsSortedByCodeAndCompanyCode As Boolean
  Private m_WithCompanyCode As Boolean

  'Peut contenir une dimension même si le masque n'est pas activée (la dimension est alors %)
  Public ReadOnly Property WithCompanyCode As Boolean
    Get
      Return m_WithCompanyCode
    End Get
  End Property

  Public ReadOnly Property IsSortedByCodeAndCompanyCode As Boolean
    Get
      Return m_IsSortedByCodeAndCompanyCode
    End Get
  End Property

  Public Sub New(WithCompanyCode As Boolean, IsSortedByCodeAndCompanyCode As Boolean)
    m_WithCompanyCode = WithCompanyCode
    m_IsSortedByCodeAndCompanyCode = IsSortedByCodeAndCompanyCode
  End Sub

  ''' <summary>
  ''' Shows the code padded to 5 characters. WhereClause is inserted verbatim between the table name
  ''' and ORDER BY, so it must be empty or a complete WHERE clause.
  ''' </summary>
  Public Shared Function MakeDefaultListCodeAndCompany(MDB As GMDBAbstractAdo, bDisplayCompanyCode As Boolean,
                                                   TableName As String, WhereClause As String) As GItemList
    Return MakeListCodeAndCompany(MDB, True, bDisplayCompanyCode,
                                  "SELECT Code, CompanyCode, Label FROM " & TableName & " " & WhereClause &
                                  " ORDER BY " & "Code, CompanyCode", "Code", "CompanyCode", "Label", True, 5)
  End Function

  Public Shared Function MakeDefaultListCodeAndCompany(MDB As GMDBAbstractAdo, bDisplayCompanyCode As Boolean,
                                                   TableName As String, WhereClause As String, DisplayCode As Boolean,
                                                   CodeLength As Integer) As GItemList
    Return MakeListCodeAndCompany(MDB, True, bDisplayCompanyCode,
                                  "SELECT Code, CompanyCode, Label FROM " & TableName & " " & WhereClause &
                                  " ORDER BY " & "Code, CompanyCode", "Code", "CompanyCode", "Label", DisplayCode,
                                  CodeLength)
  End Function

  ''' <summary>
  ''' Shows the code padded to 5 characters. The query must return rows in the order given by
  ''' IsSortedByCodeAndCompanyCode.
  ''' </summary>
  Public Shared Function MakeListCodeAndCompany(MDB As GMDBAbstractAdo, IsSortedByCodeAndCompanyCode As Boolean,
                                            bDisplayCompanyCode As Boolean, query As String, CodeField As String,
                                            CompanyCodeField As String, LabelField As String) As GItemList
    Return MakeListCodeAndCompany(MDB, IsSortedByCodeAndCompanyCode, bDisplayCompanyCode, query, CodeField,
                                  CompanyCodeField, LabelField, True, 5)
  End Function

  Public Shared Function MakeListCodeAndCompany(MDB As GMDBAbstractAdo, IsSortedByCodeAndCompanyCode As Boolean,
                                            bDisplayCompanyCode As Boolean, query As String, CodeField As String,
                                            CompanyCodeField As String, LabelField As String, displayCode As Boolean,
                                            CodeLength As Integer) As GItemList
    Dim hRs As IDataReader = Nothing
    Dim NewItemList As New GItemList(True, IsSortedByCodeAndCompanyCode) 'The list to be returned by the function

    ' A failed query gives an empty list, not Nothing, so callers cannot tell a failure from a
    ' query with no rows.
    If Not (MDB.ExecuteQueryWithResultNoNbr(query, hRs)) Then Return NewItemList
    ' The reader is closed on errors too, not only after the last row.
    Try
      Do Until Not (hRs.Read)
        Dim strCode As String = ObjectToString(hRs(CodeField))
        Dim strCompanyCode As String = ObjectToString(hRs(CompanyCodeField))
        Dim strLabel As String = ObjectToString(hRs(LabelField))
        Dim s As String
        If displayCode Then
          If bDisplayCompanyCode Then
            ' The extra 4 leave room for the "-" and a short company code. With CodeLength 5, code
            ' "AB" and company "01", "AB-01" is padded to 9 characters before the label.
            Dim size As Integer = CodeLength + 4
            s = (strCode.Trim & "-" & strCompanyCode.Trim).PadRight(size) & strLabel
          Else
            ' A code longer than CodeLength is not cut, so its label is pushed right.
            s = strCode.PadRight(CodeLength) & " " & strLabel
          End If
        Else
          s = strLabel
        End If
        ' Code and Suffix are stored trimmed, so searches must pass trimmed values. Label keeps the
        ' padded display text.
        NewItemList.Add(New GItem(strCode.Trim, strCompanyCode.Trim, s))
      Loop
    Finally
      hRs.Close()
      hRs.Dispose()
    End Try
    Return NewItemList
  End Function

  Public Shared Function MakeListCodeOnly(MDB As GMDBAbstractAdo, query As String, CodeField As String,
                                          LabelField As String, CodeLength As Integer) As GItemList
    Dim hRs As IDataReader = Nothing
    ' Suffix is Nothing for every item, so a binary search compares codes only. The query must be
    ' ordered by code.
    Dim newItemList As New GItemList(True, True) 'The list to be returned by the function

    If Not (MDB.ExecuteQueryWithResultNoNbr(query, hRs)) Then Return newItemList
    ' The reader is closed on errors too, not only after the last row.
    Try
      Do Until Not (hRs.Read)
        Dim strCode As String = ObjectToString(hRs(CodeField))
        Dim strLabel As String = ObjectToString(hRs(LabelField))
        Dim s As String = strCode.PadRight(CodeLength) & " " & strLabel

        newItemList.Add(New GItem(strCode.Trim, Nothing, s))
      Loop
    Finally
      hRs.Close()
      hRs.Dispose()
    End Try
    Return newItemList
  End Function

  ''' <summary>
  ''' Recherche efficace du CODE ou du "DOUBLET" suivant qu'il y a une clé composée ou non
  ''' </summary>
  ''' <param name="Code"></param>
  ''' <param name="Suffix"></param>
  ''' <returns> Rend la position dans la liste  </returns>
  ''' <remarks> </remarks>
  Public Function SearchItem(Code As String, Suffix As String) As Integer
    ' BinarySearch returns a negative complement, not always -1, when nothing matches. On the
    ' sorted path a Nothing Suffix matches any item with the same code.
    If m_IsSortedByCodeAndCompanyCode Then
      ' Label is left empty because comparison never looks at it.
      Dim item As New GItem(Code, Suffix, Nothing)
      Return BinarySearch(item)
    Else
      ' On an unsorted list the first match in list order wins. With VB string "=", Nothing and ""
      ' count as equal here.
      For Each i As GItem In Me
        If i.Code = Code And i.Suffix = Suffix Then Return IndexOf(i)
      Next
    End If
    Return -1
  End Function

  Public Function GetItemsWithCodeLike(pattern As String) As GItemList
    ' The result holds the same GItem objects, not copies, and keeps this list's flags.
    Dim newList As New GItemList(Me.WithCompanyCode, Me.IsSortedByCodeAndCompanyCode)
    For Each item As GItem In Me
      ' Uppercasing both sides makes the Like match case-insensitive. The pattern uses VB Like
      ' syntax (* ? # [..]).
      If item.Code.ToUpper() Like pattern.ToUpper() Then
        newList.Add(item)
      End If
    Next
    Return newList
  End Function

  Private Shared Function ObjectToString(value As Object) As String
    ' A NULL column becomes "", so a NULL code yields an item with an empty Code.
    If IsDBNull(value) Then Return String.Empty
    Return CType(value, String)
  End Function
End Class
