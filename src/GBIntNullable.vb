''' <summary>
''' Converts between Integer? and database values: an empty Integer? is written as "NULL", and a
''' Nothing from GGBasic.GetDBValue reads back as an empty Integer?.
''' </summary>
Public Class GBIntNullable
#Region "Proprietes Publiques"
	Public Shared Function VBtoSQL(ByVal value As Integer?) As String
		If value.HasValue Then
			Return value.ToString
		Else
			Return "NULL"
		End If
	End Function


	Public Shared Function SQLToVB(ByVal SQLValue As Object) As Integer?
		Dim ourValue As Object
		ourValue = GGBasic.GetDBValue(SQLValue)

		If (ourValue Is Nothing) Then
			Return Nothing
		Else
			Return CType(ourValue, Integer)
		End If
	End Function
#End Region
End Class
