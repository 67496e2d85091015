''' <summary>
''' Keeps the lines the GBasicSourceError trace writes (app.config adds it as a listener).
''' </summary>
Public Class TraceLines
    Inherits Diagnostics.TraceListener

    ''' <summary>
    ''' Shared by every instance, so entries pile up across tests until a test calls Clear, as
    ''' TheTraceLineReachesAListener does before each check.
    ''' </summary>
    Public Shared ReadOnly Lines As New List(Of String)

    ''' <summary>
    ''' Write and WriteLine both add the raw message as its own entry, so a line traced in several
    ''' parts shows up as several entries.
    ''' </summary>
    Public Overrides Sub Write(ByVal message As String)
        Lines.Add(message)
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String)
        Lines.Add(message)
    End Sub
End Class

Public Class ErrorTests
    Inherits GBasicTest

    <Fact>
    Public Sub ARealErrorCarriesItsClassMethodLevelAndText()
        ' The file does not exist, so Rename fails, and GB.Error is expected to hold the class,
        ' method, warning level, the path as Info and the message in the default French.
        Dim f As New GBasicFile(Folder & "\missing.txt")
        Assert.False(f.Rename("other.txt"))
        Assert.Equal("GBasicFile", GB.Error.Class)
        Assert.Equal("Rename", GB.Error.Method)
        Assert.Equal(EErrorLevel.EELWarning, GB.Error.Level)
        Assert.Equal(Folder & "\missing.txt", GB.Error.Info)
        Assert.Equal("Impossible de renommer le fichier", GB.Error.message.Message)
        Assert.Equal(EGBDomain.EGBDBasicFile, CType(GB.Error.message.Domain, EGBDomain))

        ' Changing GB.Language changes the text of errors raised afterwards, so the next failure
        ' is expected in English.
        GB.Language = "English"
        Dim s As String = Nothing
        Assert.False(New GConfig(Folder & "\none.ini", True).ReadString("S", "k", "", s))
        Assert.Equal("Value not found in the configuration file", GB.Error.message.Message)
        Assert.Equal("GConfig", GB.Error.Class)
    End Sub

    <Fact>
    Public Sub CloneIsIndependent()
        GB.Error.InitWithString("first", EErrorLevel.EELFATAL, "C", "M", "I", "sys", 4)
        ' The copy keeps the first message, fatal level, flag and System after GB.Error is filled
        ' again, while GB.Error itself shows the second text.
        Dim copy As GError = GB.Error.Clone()
        GB.Error.InitWithString("second", EErrorLevel.EELWarning, "C2", "M2", "I2")
        Assert.Equal("first", copy.message.Message)
        Assert.Equal(EErrorLevel.EELFATAL, copy.Level)
        Assert.True(copy.IsForeignKeyViolationError)
        Assert.Equal("sys", copy.System)
        Assert.Equal("second", GB.Error.message.Message)
    End Sub

    <Fact>
    Public Sub TheTraceLineReachesAListener()
        TraceLines.Lines.Clear()
        ' A Critical trace level maps to EELFATAL. The listener line ends with the text as
        ' written, braces included, then (0) and the info, class and method, each in angle
        ' brackets.
        GB.Error.InitWithStringAndLog(GBasicCS.TraceLevel.Critical, "Save {failed}", "GDsn", "Delete", "X")
        Assert.Equal(EErrorLevel.EELFATAL, GB.Error.Level)
        Assert.Contains(TraceLines.Lines, Function(l) l.EndsWith(": Save {failed} (0) <X> <GDsn> <Delete> "))
        TraceLines.Lines.Clear()
        ' Info maps to EELWarning and writes nothing to the trace, so the list stays empty.
        GB.Error.InitWithStringAndLog(GBasicCS.TraceLevel.Info, "quiet", "C", "M", "")
        Assert.Equal(EErrorLevel.EELWarning, GB.Error.Level)
        Assert.Empty(TraceLines.Lines)
    End Sub

    <Fact>
    Public Sub MessagesAreFoundByDomainAndCodeInEachLanguage()
        ' The same domain and code give text that depends on language: without a language argument
        ' the default text comes back, and naming English gives the English text.
        Assert.Equal("Ko", MMessageOf().FindMessage(EGBDomain.EGBDGInfo, 1))
        Assert.Equal("KB", MMessageOf().FindMessageObject(EGBDomain.EGBDGInfo, 1, "English").Message)
        ' A domain with no messages gives an empty GMessage rather than Nothing, and NotSame shows
        ' that each call builds a new object.
        Dim m As GMessage = MMessageOf().FindMessageObject(99, 1, "French")
        Assert.Equal("", m.Message)
        Assert.NotSame(m, MMessageOf().FindMessageObject(99, 1, "French"))
    End Sub

    Private Shared Function MMessageOf() As GMMessage
        Return New GMMessage()
    End Function
End Class
