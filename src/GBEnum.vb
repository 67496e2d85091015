''' <summary>
''' Stores a Byte code in which 0 doubles as database NULL, both when writing with VBtoSQL and when
''' reading with SQLToVB.
''' </summary>
<Serializable()> _
Public Class GBEnum
	Public Value As Byte


	Public Function VBtoSQL() As String
		If (Value = 0) Then
			VBtoSQL = "NULL"
		Else
			VBtoSQL = Value
		End If
	End Function

	Public Sub SQLToVB(ByVal SQLValue As Object)
		Dim ourValue As Object
		ourValue = GGBasic.GetDBValue(SQLValue)
		If (ourValue Is Nothing) Then
			Value = 0
		Else
			Value = ourValue
		End If
	End Sub
End Class
