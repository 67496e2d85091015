''' <summary>
''' Checks drive sizes as text with a unit, and that GRegistry, HashSign, GDongle and GMHelp fail as
''' expected on a machine without registry setup, signing key, dongle library or HTML Help. Failures
''' are read back through GB.Error: Class, Method, message and Info.
''' </summary>
Public Class SystemTests
    Inherits GBasicTest

    <Fact>
    Public Sub DriveSizeTextWithItsUnit()
        Dim sys As New GSystem()
        Assert.Equal("1.5 Ko", sys.ConvertDriveSize(1536))
        ' Exactly 1024 stays in bytes, so a larger unit starts only above 1024.
        Assert.Equal("1024 octets", sys.ConvertDriveSize(1024))
        ' 2048 × 1024^4 stays at 2048 To, so To is the last unit and is not divided further.
        Assert.Equal("2048 To", sys.ConvertDriveSize(2048.0 * 1024 ^ 4))
        GB.Language = "English"
        Assert.Equal("2.25 MB", sys.ConvertDriveSize(2.25 * 1024 * 1024))
    End Sub

    <Fact>
    Public Sub RegistryNotInitialisedFailsIntoError()
        Dim reg As New GRegistry()
        Dim s As String = Nothing, n As Integer
        Assert.False(reg.ReadString("k", s))
        Assert.Equal("Lecture du registre impossible", GB.Error.message.Message)
        ' Info records the key path tried, which here holds only the key behind a backslash.
        Assert.Equal("\k", GB.Error.Info)
        Assert.False(reg.ReadLong("k", n))
        Assert.False(reg.ReadBinary("k", s))
        ' Each failing read puts its own method name in Error.Method.
        Assert.Equal("ReadBinary", GB.Error.Method)
        Assert.False(reg.WriteString("k", "v"))
        Assert.Equal("Écriture dans le registre impossible", GB.Error.message.Message)
        Assert.False(reg.Delete("k"))
        Assert.Equal("Suppression dans le registre impossible", GB.Error.message.Message)
    End Sub

    <Fact>
    Public Sub HashSignFailsCleanlyWithoutItsKey()
        Dim data As Byte() = {1, 2, 3}
        ' Sign returns Nothing instead of throwing, and the exception type is named in the
        ' message.
        Assert.Null(HashSign.Sign(data))
        Assert.Equal("HashSign", GB.Error.Class)
        Assert.Equal("Sign", GB.Error.Method)
        Assert.Contains("NotSupportedException", GB.Error.message.Message)
        Assert.False(HashSign.Verify(data, "AAAA"))
        Assert.Equal("Verify", GB.Error.Method)
    End Sub

    <Fact>
    Public Sub DongleCheckDoesNotPassWithoutTheKey()
        Dim dongle As New GDongle()
        Assert.Throws(Of DllNotFoundException)(Function() dongle.CheckDongleMsgBox(12, False, 60))
        ' The second call must throw too, so the first failure cannot leave the check passing.
        Assert.Throws(Of DllNotFoundException)(Function() dongle.CheckDongleMsgBox(12, False, 60))
    End Sub

    <Fact>
    Public Sub HtmlHelpNeedsWindows()
        Dim help As New GMHelp With {.FileName = Folder & "\help.chm"}
        Assert.Throws(Of DllNotFoundException)(Sub() help.Display(0))
    End Sub
End Class
