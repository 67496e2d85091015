''' <summary>
''' What a caller of GBasic does: take the shared GGBasic, set it up, and run a few jobs on files
''' under a folder of the temp folder.
''' </summary>
Module Program
    Sub Main()
        Dim GB As GGBasic = New GBGlobal().GB
        Dim folder As String = (IO.Path.GetTempPath() & "gbasic-example").Replace("/", "\")
        GB.Language = "English"
        GB.GLocalPath = folder
        GB.Temp = folder & "\Temp"
        GB.MakePath(folder)

        Dim ini As New GConfig(folder & "\settings.ini", True)
        Dim value As String = Nothing
        Console.WriteLine("WriteString: " & ini.WriteString("Example", "Greeting", "Hello"))
        Console.WriteLine("ReadString: " & ini.ReadString("Example", "Greeting", "", value) & " " & value)

        Dim log As New GLogFile()
        Console.WriteLine("Log: " & (log.Init("example.log") AndAlso log.Log("Example run")) & " " & log.GetFilePath())

        Dim d As New GBDate(#3/5/2024 14:07:09#)
        Console.WriteLine("ISO 8601: " & d.ConvertToISO8601DateTime())
        Console.WriteLine("SQL Server literal: " & d.DateTimeVBtoSQL(GDeclaration.EDBDriverType.EDBDTSQLServer))

        Console.WriteLine("Rename a missing file: " & New GBasicFile(folder & "\missing.txt").Rename("other.txt"))
        Console.WriteLine("Error: " & GB.Error.message.Message & " (" & GB.Error.Class & "." & GB.Error.Method & ")")
    End Sub
End Module
