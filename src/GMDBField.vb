''' <summary>
''' Wraps one value, set by a Friend constructor and read back through Value.
''' </summary>
Public Class GMDBField
    Friend Sub New(ByVal v As Object)
        Me.v = v
    End Sub

    Private v As Object

    Public ReadOnly Property Value() As Object
        Get
            Return v
        End Get
    End Property
End Class
