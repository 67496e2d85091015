Imports System.IO

''' <summary>
''' The library's start: GBGlobal makes the one shared GGBasic (GGlobal.GBI) and every class reads its
''' settings and fills its Error through it.
''' </summary>
Public Class GGBasic
    Private Enum ELabel
        EFileNotAccessible
        EDirNotAccessible
    End Enum

    ''' <summary>
    ''' The one error record every class fills.
    ''' </summary>
    Public [Error] As New GError
    Public FSystem As New GSystem
    ''' <summary>
    ''' Callers choose its file and mode.
    ''' </summary>
    Public Config As New GConfig

    Public UserName As String = G7LOGIN_USERNAME
    Public Password As String = G7LOGIN_PASSWORD
    Public SystemDB As String = ""
    ''' <summary>
    ''' "French" (the default, also when empty) or "English".
    ''' </summary>
    Public Language As String = ""
    ''' <summary>
    ''' In seconds: how long the calls made with withTimeOut keep trying.
    ''' </summary>
    Public Timeout As Short
    Public Property Temp As String = ""
    Public GLocalPath As String = ""
    Public ActiveSeasonCode As String = ""

    Public Sub New()
        DAODBEngine = New DAO.DBEngine
    End Sub

    ''' <summary>
    ''' Nothing for Nothing and DBNull, else the value.
    ''' </summary>
    Public Shared Function GetDBValue(ByVal value As Object) As Object
        If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
        Return value
    End Function

    ''' <summary>
    ''' This module's instance handle.
    ''' </summary>
    Public Shared Function GetHInstance() As IntPtr
        Return Runtime.InteropServices.Marshal.GetHINSTANCE(GetType(GGBasic).Module)
    End Function

    ''' <summary>
    ''' Sets the lock owner's name, the running application's name, into key.
    ''' </summary>
    Public Sub LockKey(ByRef key As GBString)
        key.Value = Diagnostics.Process.GetCurrentProcess().ProcessName
    End Sub

    Public Function GetVersionNumber() As String
        Return GetType(GGBasic).Assembly.GetName().Version.ToString()
    End Function

    ''' <summary>
    ''' Calls test once, or with withTimeOut until it succeeds or Timeout seconds have passed.
    ''' </summary>
    Private Function KeepTrying(ByVal test As Func(Of Boolean), ByVal withTimeOut As Boolean) As Boolean
        Dim limit As Date = Now.AddSeconds(Timeout)
        Do
            Try
                If test() Then Return True
            Catch ex As Exception
            End Try
            If Not withTimeOut OrElse Now >= limit Then Return False
            Threading.Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>
    ''' True when the file exists and can be opened for reading; else Error tells which file.
    ''' </summary>
    Public Function FileIsAccessible(ByVal Path As String, Optional ByVal withTimeOut As Boolean = False) As Boolean
        Return Reported(KeepTrying(Function()
                                       Using f As New FileStream(Path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                       End Using
                                       Return True
                                   End Function, withTimeOut), ELabel.EFileNotAccessible, "FileIsAccessible", Path)
    End Function

    ''' <summary>
    ''' True when the folder exists and its content can be listed; else Error tells which folder.
    ''' </summary>
    Public Function DirIsAccessible(ByVal Path As String, Optional ByVal withTimeOut As Boolean = False) As Boolean
        Return Reported(KeepTrying(Function()
                                       Directory.GetFileSystemEntries(Path)
                                       Return True
                                   End Function, withTimeOut), ELabel.EDirNotAccessible, "DirIsAccessible", Path)
    End Function

    ''' <summary>
    ''' Fills Error with the label and the path when ok is False; returns ok.
    ''' </summary>
    Private Function Reported(ByVal ok As Boolean, ByVal label As ELabel, ByVal method As String, ByVal path As String) As Boolean
        If Not ok Then [Error].Init(MMessage, GDeclaration.EGBDomain.EGBDGGBasic, label, GDeclaration.EErrorLevel.EELWarning, "GGBasic", method, path)
        Return ok
    End Function

    Public Function ExistDirectory(ByVal Path As String, Optional ByVal withTimeOut As Boolean = False) As Boolean
        Return KeepTrying(Function() Directory.Exists(Path), withTimeOut)
    End Function

    ''' <summary>
    ''' Creates the folder and the folders above it that are missing.
    ''' </summary>
    Public Function MakePath(ByVal Path As String, Optional ByVal withTimeOut As Boolean = False) As Boolean
        Return KeepTrying(Function() Directory.CreateDirectory(Path).Exists, withTimeOut)
    End Function

    Public Sub AnalyzePath(ByRef SourcePath As String, ByRef Path As String, ByRef file As String)
        MCopy.AnalyzePath(SourcePath, Path, file)
    End Sub

    ''' <summary>
    ''' Joins with one backslash between: "C:\Temp\" or "C:\Temp" with "a.txt" give "C:\Temp\a.txt",
    ''' and with "" give "C:\Temp\".
    ''' </summary>
    Public Function ConcatDirectoryFile(ByVal Dir As String, ByVal File As String) As String
        Return Dir.TrimEnd("\"c) & "\" & File.TrimStart("\"c)
    End Function

    Public Function MoveDir(ByVal SourceDir As String, ByVal TargetDir As String) As Boolean
        Try
            Directory.Move(SourceDir, TargetDir)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function MoveFilesInDirectory(ByVal SourceDir As String, ByVal TargetDir As String, Optional ByVal Pattern As String = "*.*") As Boolean
        Try
            For Each f As String In Directory.GetFiles(SourceDir, Pattern)
                IO.File.Move(f, ConcatDirectoryFile(TargetDir, IO.Path.GetFileName(f)))
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the files matching Pattern, and with Recursive the subfolders' too, over what the
    ''' target holds; True on success.
    ''' </summary>
    Public Function CopyAllDirectory(ByVal SourceDir As String, ByVal TargetDir As String, Optional ByVal Pattern As String = "*.*", Optional ByVal Recursive As Boolean = False) As Boolean
        Try
            Directory.CreateDirectory(TargetDir)
            For Each f As String In Directory.GetFiles(SourceDir, Pattern)
                IO.File.Copy(f, ConcatDirectoryFile(TargetDir, IO.Path.GetFileName(f)), True)
            Next
            If Recursive Then
                For Each d As String In Directory.GetDirectories(SourceDir)
                    If Not CopyAllDirectory(d, ConcatDirectoryFile(TargetDir, IO.Path.GetFileName(d)), Pattern, True) Then Return False
                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the folder and all in it; a missing folder counts as deleted.
    ''' </summary>
    Public Function DeleteAllDirectory(ByVal Dir As String) As Boolean
        Try
            If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub DeleteFilesInDirectory(ByVal SourceDir As String, Optional ByVal Pattern As String = "*.*", Optional ByVal Recursive As Boolean = False)
        Call New GFiles().DeleteFilesInDirectory(SourceDir, Pattern, Recursive)
    End Sub

    Public Function ExistColItem(ByVal List As Collection, ByVal Key As String) As Boolean
        Return List.Contains(Key)
    End Function

    ''' <summary>
    ''' Compacts an Access-style database through the DAO engine. With WithSave the original is kept
    ''' beside it as a backup (".bak").
    ''' </summary>
    Public Function CompactDatabase(ByVal DBPath As String, Optional ByVal WithSave As Boolean = False) As Boolean
        Dim compacted As String = DBPath & ".compact"
        Try
            If IO.File.Exists(compacted) Then IO.File.Delete(compacted)
            DAODBEngine.CompactDatabase(DBPath, compacted)
            If WithSave Then
                IO.File.Copy(DBPath, IO.Path.ChangeExtension(DBPath, ".bak"), True)
            End If
            IO.File.Copy(compacted, DBPath, True)
            IO.File.Delete(compacted)
            Return True
        Catch ex As Exception
            [Error].Init(MMessage, Error_Class.EGDBErrors, GMDBDAO.ELabel.ERepairFailed, GDeclaration.EErrorLevel.EELFATAL, "GGBasic", "CompactDatabase", DBPath, ex.Message)
            Return False
        End Try
    End Function
End Class
