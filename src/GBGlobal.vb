''' <summary>
''' Creates the shared GGBasic on first construction, clearing GGlobal.InitOK, and exposes it
''' through GB.
''' </summary>
Public Class GBGlobal
Public ReadOnly Property GB() As GGBasic
	Get
		Return GGlobal.GBI
	End Get
End Property

	Public Sub New()
		MyBase.New()
		If GGlobal.GBI Is Nothing Then
			GGlobal.GBI = New GGBasic
			GGlobal.InitOK = False
		End If
	End Sub
End Class
