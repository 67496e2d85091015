''' <summary>
''' Wraps an IDataReader as a cursor with EOF and MoveNext: the constructor reads the first row, so
''' EOF is already True for an empty result, and MoveNext advances. The indexers wrap the current
''' row's value, by column name or position, in a new GMDBField. Close closes and disposes the
''' reader and clears it.
''' </summary>
Public Class GMDBDataReader
    Private dr As IDataReader
    Private myEOF As Boolean

    Friend Sub New(ByVal dr As IDataReader)
        Me.dr = dr
        Me.myEOF = Not dr.Read
    End Sub

    Public ReadOnly Property EOF() As Boolean
        Get
            Return myEOF
        End Get
    End Property

    Public Sub MoveNext()
        myEOF = Not dr.Read
    End Sub

    Public Function FieldCount() As Integer
        Return dr.FieldCount
    End Function

    Public Sub Close()
        dr.Close()
        dr.Dispose()
        dr = Nothing
    End Sub

    Default Public ReadOnly Property rdoColumns(ByVal fieldName As String) As GMDBField
        Get
            Return New GMDBField(dr(fieldName))
        End Get
    End Property

    Default Public ReadOnly Property rdoColumns(ByVal index As Integer) As GMDBField
        Get
            Return New GMDBField(dr(index))
        End Get
    End Property

End Class
