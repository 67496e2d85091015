Public Class GMHelp
    'classe d'aide: ouvre de l'aide sur un fichier html, CHM plus tard

    'nom du fichier d'aide par defaut
    Public FileName As String

    'affiche l'ecran d'aide principal => page par defaut
    Public Sub Display(ByRef Hwnd As Integer)
        ' HH_DISPLAY_TOPIC without a topic opens the default page; FileName must be set first.
        HtmlHelp(Hwnd, FileName, HH_DISPLAY_TOPIC, 0)
    End Sub

    'affiche l'ecran d'aide sur un sujet precis
    Public Sub DisplayTopic(ByRef Hwnd As Integer, ByRef TopicName As String)
        'commande ouvrant de l'aide html sur un sujet precis
        htmlHelpTopic(Hwnd, FileName, HH_DISPLAY_TOPIC, TopicName)

    End Sub
End Class
