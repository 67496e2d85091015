''' <summary>
''' Wraps an Integer with a separate null flag, so zero stays a real value. Assigning Value clears
''' the flag, while SetNull sets it without changing the stored number.
''' </summary>
<Serializable()> _
Public Class GBLong
	Private nvarValue As Integer
	Private nvarNULL As Boolean
	<NonSerialized()> Public Event ValueChanged As EventHandler


	Public Property Value() As Integer
		Get
			Value = nvarValue
		End Get
		Set(ByVal Value As Integer)
			nvarValue = Value
			nvarNULL = False
			RaiseEvent ValueChanged(Me, System.EventArgs.Empty)
		End Set
	End Property

	Public Function SetNull() As Boolean
		nvarNULL = True
	End Function

	Public Function LongIsNull() As Boolean
		LongIsNull = nvarNULL
	End Function

	Public Function VBtoSQL() As String
		If LongIsNull() Then
			VBtoSQL = "NULL"
		Else
			VBtoSQL = Value
		End If
	End Function

	Public Sub SQLToVB(ByVal SQLValue As Object)
		Dim ourValue As Object
		ourValue = GGBasic.GetDBValue(SQLValue)

		If (ourValue Is Nothing) Then
			' A database null keeps the previous number in nvarValue and raises no ValueChanged;
			' only LongIsNull reports it.
			SetNull()
		Else
			Value = ourValue
		End If
	End Sub
End Class
