<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What every test starts from: the shared GGBasic as a caller gets it, in French, and a new
''' folder of its own under the temp folder, named with backslashes (MONO_IOMAP=all), in the
''' invariant culture, with GB.Config in direct mode on a file of its own.
''' </summary>
Public MustInherit Class GBasicTest
    Implements IDisposable

    Protected ReadOnly GB As GGBasic = New GBGlobal().GB
    ''' <summary>
    ''' This test's folder, with backslashes.
    ''' </summary>
    Protected ReadOnly Folder As String

    Protected Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Folder = (Path.GetTempPath() & "gbasic-tests/" & Guid.NewGuid().ToString("N")).Replace("/", "\")
        Directory.CreateDirectory(Folder)
        GB.Language = ""
        GB.Timeout = 0
        GB.Temp = Folder & "\Temp"
        GB.GLocalPath = Folder
        GB.ActiveSeasonCode = ""
        GB.Config = New GConfig(Folder & "\GBasic.ini", True)
    End Sub

    ''' <summary>
    ''' A file under the test's folder holding text.
    ''' </summary>
    Protected Function MakeFile(ByVal name As String, Optional ByVal text As String = "data") As String
        Dim fileName As String = Folder & "\" & name
        Directory.CreateDirectory(Path.GetDirectoryName(fileName.Replace("\", "/")))
        File.WriteAllText(fileName, text)
        Return fileName
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
