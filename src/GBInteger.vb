''' <summary>
''' Wraps a Short for database round-tripping with 0 as its null marker, raising ValueChanged on
''' each assignment.
''' </summary>
<Serializable()> _
Public Class GBInteger
	Private mvarValue As Short
	<NonSerialized()> Public Event ValueChanged As EventHandler


	Public Property Value() As Short
		Get
			Return mvarValue
		End Get
		Set(value As Short)
			mvarValue = value
			RaiseEvent ValueChanged(Me, System.EventArgs.Empty)
		End Set
	End Property

	Public Function VBtoSQL() As String
		' A genuine zero is also written as NULL, so it comes back as 0 through SQLToVB.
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
