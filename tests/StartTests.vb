Public Class StartTests
    Inherits GBasicTest

    <Fact>
    Public Sub EveryGBGlobalGivesTheSameGGBasic()
        Assert.Same(GB, New GBGlobal().GB)
        GB.Language = "English"
        Assert.Equal("KB", New GSystem().ConvertDriveSize(2048).Split(" "c)(1))
    End Sub
End Class
