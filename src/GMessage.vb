''' <summary>
''' Holds a message text with its domain and code; Clone copies all three fields into a new
''' instance, and ToString returns only the text.
''' </summary>
Public Class GMessage
    Public Domain As Integer
    Public Code As Integer
    Public Message As String

    Sub New()
    End Sub

    Sub New(ByVal domain As Integer, ByVal code As Integer, ByVal message As String)
        Me.Domain = domain
        Me.Code = code
        Me.Message = message
    End Sub

    Public Function Clone() As GMessage
        Return New GMessage(Domain, Code, Message)
    End Function

    Public Overrides Function ToString() As String
        Return Message
    End Function
End Class
