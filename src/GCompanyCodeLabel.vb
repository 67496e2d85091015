''' <summary>
''' Holds a company code, a code and a label as a serializable value compared field by field, plus a
''' list type to carry them.
''' </summary>
<Serializable()> _
Public Class GCompanyCodeLabelCollection
    Inherits System.Collections.Generic.List(Of GCompanyCodeLabel)

End Class

<Serializable()> _
Public Class GCompanyCodeLabel
    Public CompanyCode As String
    Public Code As String
    Public Label As String

    Public Sub New()
    End Sub

    Public Sub New(CompanyCode As String, Code As String, Label As String)
        Me.CompanyCode = CompanyCode
        Me.Code = Code
        Me.Label = Label
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim o As GCompanyCodeLabel

        If TypeOf obj Is GCompanyCodeLabel Then
            o = CType(obj, GCompanyCodeLabel)
            Return (Me.CompanyCode = o.CompanyCode) AndAlso (Me.Code = o.Code) AndAlso (Me.Label = o.Label)
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Int32
        ' Equal objects concatenate to the same string, so their hashes match, as hashed sets and
        ' dictionaries require.
        Return (Me.CompanyCode + Me.Code + Me.Label).GetHashCode()
    End Function
End Class
