' Holds a ticket code and usage number under a company code, with a serializable list type;
' equality and hashing cover all three fields, so List lookups and dictionary keys match by value.
Option Explicit On
Option Strict On


<Serializable()> _
Public Class GTicketCodeUsageCollection
    Inherits List(Of GTicketCodeUsage)
End Class

<Serializable()> _
Public Class GTicketCodeUsage
    Public CompanyCode As String
    Public Code As String
    Public Usage As Short

    Public Sub New()

    End Sub

    Public Sub New(ByVal CompanyCode As String, ByVal Code As String, ByVal Usage As Short)
        Me.CompanyCode = CompanyCode
        Me.Code = Code
        Me.Usage = Usage
    End Sub

    ''' <summary>
    ''' Trailing digits give the usage: AB12 yields Code AB and Usage 12; AB7 fails on B7, then
    ''' takes 7; null or no trailing digit gives empty Code and 0.
    ''' </summary>
    Public Sub New(ByVal CompanyCode As String, ByVal CodeUsage As String)
        Me.CompanyCode = CompanyCode
        If (CodeUsage IsNot Nothing AndAlso CodeUsage.Length >= 2) AndAlso _
           (Short.TryParse(Microsoft.VisualBasic.Right(CodeUsage.Trim, 2), Usage)) Then
            Me.Code = CodeUsage.Trim.Substring(0, CodeUsage.Trim.Length - 2)
        ElseIf (CodeUsage IsNot Nothing AndAlso CodeUsage.Length >= 1 AndAlso _
                Short.TryParse(Microsoft.VisualBasic.Right(CodeUsage.Trim, 1), Usage)) Then
            Me.Code = CodeUsage.Trim.Substring(0, CodeUsage.Trim.Length - 1)
        Else
            Me.Code = ""
            Me.Usage = 0
        End If
    End Sub

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If (TypeOf obj IsNot GTicketCodeUsage) Then
            Return False
        End If
        Dim tcu As GTicketCodeUsage = CType(obj, GTicketCodeUsage)
        Return (Code = tcu.Code) AndAlso _
               (CompanyCode = tcu.CompanyCode) AndAlso _
               (Usage = tcu.Usage)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Fields join without separators, so distinct triples may share a hash, but equal
        ' instances always hash alike.
        Return String.Concat(CompanyCode, Code, Usage.ToString()).GetHashCode()
    End Function

    Public Overrides Function ToString() As String
        ' Company, a dash, then code and usage joined, as X-AB12.
        Return CompanyCode & "-" & Code & Usage
    End Function
End Class
