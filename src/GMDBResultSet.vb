''' <summary>
''' The rows of a query held in memory, read like GMDBDataReader: the cursor starts on the first row.
''' </summary>
Public Class GMDBResultSet
    Private dt As DataTable
    ''' <summary>
    ''' Index of the current row, starting at 0 (the first row); EOF compares it with the row count,
    ''' so an empty table is at EOF from the start.
    ''' </summary>
    Private position As Integer

    Friend Sub New(ByVal dt As DataTable)
        Me.dt = dt
    End Sub

    Public ReadOnly Property RowCount() As Integer
        Get
            Return dt.Rows.Count
        End Get
    End Property

    Public ReadOnly Property EOF() As Boolean
        Get
            Return position >= dt.Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' After the last row, this makes EOF True.
    ''' </summary>
    Public Sub MoveNext()
        position += 1
    End Sub

    Public Function FieldCount() As Integer
        Return dt.Columns.Count
    End Function

    Public Sub Close()
        dt.Dispose()
    End Sub

    Default Public ReadOnly Property rdoColumns(ByVal fieldName As String) As GMDBField
        Get
            ' Each read wraps the current row's value in a new GMDBField.
            Return New GMDBField(dt.Rows(position)(fieldName))
        End Get
    End Property

    Default Public ReadOnly Property rdoColumns(ByVal index As Integer) As GMDBField
        Get
            Return New GMDBField(dt.Rows(position)(index))
        End Get
    End Property
End Class
