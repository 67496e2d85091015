''' <summary>
''' One folder, Root, split into its drive ("C:" or "\\server\share") and its directories.
''' </summary>
Public Class GDirectory
    Public Root As String = ""

    ''' <summary>
    ''' "C:" or "\\server\share", "" when Root has none. With UNC, a mapped network drive is given
    ''' as its UNC path.
    ''' </summary>
    Public Function GetDrive(Optional ByVal UNC As Boolean = True) As String
        Dim drive As String = ""
        If Left(Root, 2) = "\\" Then
            Dim pos As Integer = InStr(3, Root, "\")
            If pos > 0 Then pos = InStr(pos + 1, Root, "\")
            drive = If(pos > 0, Left(Root, pos - 1), Root)
        ElseIf Mid(Root, 2, 1) = ":" Then
            drive = Left(Root, 2)
            If UNC Then
                Dim d As New GDrive(drive)
                If d.IsRemote Then
                    Dim path As String = d.PathUNC()
                    If path <> "" Then drive = path
                End If
            End If
        End If
        Return drive
    End Function

    ''' <summary>
    ''' The rest of Root after its drive.
    ''' </summary>
    Public Function GetDirectories() As String
        Return Mid(Root, Len(GetDrive(False)) + 1)
    End Function

    ''' <summary>
    ''' The folder that holds Root.
    ''' </summary>
    Public Function GetRootDirectory() As String
        Dim path As String = ""
        Dim name As String = ""
        MCopy.AnalyzePath(Root.TrimEnd("\"c), path, name)
        Return path
    End Function

    ''' <summary>
    ''' True when Root holds no file and no folder, or does not exist.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        Return Not IO.Directory.Exists(Root) OrElse IO.Directory.GetFileSystemEntries(Root).Length = 0
    End Function

    Public Function IsAccessible() As Boolean
        Return GBI.DirIsAccessible(Root, False)
    End Function

    ''' <summary>
    ''' Creates Root with the folders above it.
    ''' </summary>
    Public Function Create() As Boolean
        Return GBI.MakePath(Root, False)
    End Function

    ''' <summary>
    ''' A new file name inside Root that no file has yet; "" when Root is not a folder.
    ''' </summary>
    Public Function GetTempFile() As String
        If Not IO.Directory.Exists(Root) Then Return ""
        Dim name As String
        Do
            name = GBI.ConcatDirectoryFile(Root, "~GB" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".tmp")
        Loop While IO.File.Exists(name)
        Return name
    End Function
End Class
