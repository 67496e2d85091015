''' <summary>
''' The texts of every class's messages, by domain (GDeclaration.EGBDomain) and code, in French and
''' English. They are read from GBasicMessages.ini beside GBasic.dll: one section per language, one
''' key "domain.code" per text.
''' </summary>
Public Class GMMessage
    Private Const FileName As String = "GBasicMessages.ini"
    Private ReadOnly _languages As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The text in GBI.Language, or in French when no language is set or no GBGlobal was made yet.
    ''' </summary>
    Public Function FindMessage(ByVal Domain As Integer, ByVal Code As Integer) As String
        Dim language As String = "French"
        If GBI IsNot Nothing AndAlso GBI.Language <> "" Then language = GBI.Language
        Return FindMessageObject(Domain, Code, language).Message
    End Function

    ''' <summary>
    ''' A new GMessage each call, so its text may be changed; an unknown code gives an empty text.
    ''' </summary>
    Public Function FindMessageObject(ByVal Domain As Integer, ByVal Code As Integer, ByVal Language As String) As GMessage
        Dim texts As Dictionary(Of String, String) = Nothing
        SyncLock _languages
            If Not _languages.TryGetValue(Language, texts) Then
                Dim folder As String = IO.Path.GetDirectoryName(New Uri(GetType(GMMessage).Assembly.CodeBase).LocalPath)
                texts = New GConfig().ReadSection(IO.Path.Combine(folder, FileName), Language)
                _languages(Language) = texts
            End If
        End SyncLock
        Dim text As String = Nothing
        texts.TryGetValue(Domain & "." & Code, text)
        Return New GMessage(Domain, Code, If(text, ""))
    End Function
End Class
