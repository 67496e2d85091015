''' <summary>
''' Wraps a Double for database round-tripping, with the sentinel -2000000000 as its null marker.
''' SQLToVB stores a database value or that sentinel, VBtoSQL writes it back as "NULL" or a number
''' literal, and every assignment through Value raises ValueChanged.
''' </summary>
<Serializable()> _
Public Class GBDouble
	Private mvarValue As Double
	''' <summary>
	''' Compared against Value, so a stored -2000000000 always reads as null.
	''' </summary>
	Private Const CDOUBLENULL As Integer = -2000000000
	<NonSerialized()> Public Event ValueChanged As EventHandler

	Public Sub New()
	End Sub

	Public Sub New(value As Double)
		Me.Value = value
	End Sub

	Public Property Value() As Double
		Get
			Value = mvarValue
		End Get
		Set(ByVal Value As Double)
			mvarValue = Value
			RaiseEvent ValueChanged(Me, System.EventArgs.Empty)
		End Set
	End Property

	Public Sub SQLToVB(ByVal SQLValue As Object)
		Dim ourValue As Object
		ourValue = GGBasic.GetDBValue(SQLValue)

		If (ourValue Is Nothing) Then
			SetNull()
		Else
			Value = ourValue
		End If
	End Sub

	Public Function VBtoSQL() As String
		If DoubleIsNull() Then
			Return "NULL"
		End If
		' The invariant culture keeps "." as the decimal separator, so 1,5 under fr-FR is written
		' as 1.5.
		Return mvarValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
	End Function

	Public Function DoubleIsNull() As Boolean
		If (Value = CDOUBLENULL) Then
			DoubleIsNull = True
		Else
			DoubleIsNull = False
		End If
	End Function

	Public Function SetNull() As Boolean
		Value = CDOUBLENULL
	End Function

	Public Shared Function StringToDouble(ByVal StrDouble As String, Optional ByVal Culture As String = "fr-FR") As Double
		Try
			' NumberStyles.Any with fr-FR reads "1,5" as 1.5; only a FormatException becomes 0.0,
			' and any other exception propagates.
			StringToDouble = Double.Parse(StrDouble, Globalization.NumberStyles.Any, New Globalization.CultureInfo(Culture, False))
		Catch format As FormatException
			StringToDouble = 0.0
		End Try
	End Function

	Shared Function TryParseCurrentThenInvariant(
			 s As String, ByRef result As Double) As Boolean

		' Use boolean returnCode to receive the value returned by TryParse.
		Dim returnCode As Boolean = Double.TryParse(s, result)

		If returnCode Then
			Return True
		Else
			' Try parsing again, with the invariant culture.
			returnCode = Double.TryParse(s,
				Globalization.NumberStyles.Any,
				Globalization.CultureInfo.InvariantCulture, result)
			If returnCode Then
				Return True
			Else
				Return False
			End If
		End If
	End Function
End Class
