' Moves, copies and deletes files between directories. Move resolves both paths through GDirectory
' and does nothing when they name the same place. Otherwise it moves within one drive, or copies
' and then deletes across drives, using GBI file helpers. CopyFilesInDirectory and
' DeleteFilesInDirectory walk one directory with the VB Dir enumeration and act on each matching
' file.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO

Imports GBasicCS
Imports Skidata.Helpers

Public Class GFiles
    ''' <summary>
    ''' SourceDir and TargetDir are ByRef and may be rewritten to their resolved full names for the
    ''' caller. The result is True when nothing needs moving, and otherwise comes from the last
    ''' create or move step.
    ''' </summary>
    Public Function Move(ByRef SourceDir As String, _
                         ByRef TargetDir As String, _
                         Optional ByRef Pattern As String = "*.*", _
                         Optional ByRef Recursive As Boolean = False, _
                         Optional ByRef withTimeOut As Boolean = True) As Boolean
        Dim targetDirectory As GDirectory
        Dim sourceDirectory As GDirectory
        Dim drivedir As GDrive
        Dim tempDirectory As GDirectory
        Dim res As Boolean
        Dim sameDevice As Boolean
        Dim targetDirectoryName As String
        Dim sourceDirectoryName As String


        tempDirectory = New GDirectory
        sourceDirectory = New GDirectory
        targetDirectory = New GDirectory
        drivedir = New GDrive


        ' Each path is rebuilt as drive plus directories, and the given path is kept as the root
        ' when GetDrive yields nothing.
        sourceDirectory.Root = SourceDir
        sourceDirectoryName = sourceDirectory.GetDrive
        If sourceDirectoryName <> "" Then
            sourceDirectoryName = sourceDirectoryName & sourceDirectory.GetDirectories
        End If


        If sourceDirectoryName <> "" Then sourceDirectory.Root = sourceDirectoryName

        targetDirectory.Root = TargetDir
        targetDirectoryName = targetDirectory.GetDrive

        If targetDirectoryName <> "" Then
            targetDirectoryName = targetDirectoryName & targetDirectory.GetDirectories
        End If
        If targetDirectoryName <> "" Then targetDirectory.Root = targetDirectoryName

        ' When both drive and directories agree, source and target are one place, so Move succeeds
        ' without touching any files. Further down, sameDevice is reused for the drive comparison
        ' alone.
        sameDevice = (sourceDirectory.GetDrive(False) = targetDirectory.GetDrive(False)) And (sourceDirectory.GetDirectories = targetDirectory.GetDirectories) 'directories on the same device
        'which start at the same point of file system ?
        If sameDevice Then
            res = True
        Else
            'redefine the SourceDir and TargetDir with the fullname
            If sourceDirectoryName <> "" And sourceDirectoryName <> SourceDir Then SourceDir = sourceDirectoryName
            If targetDirectoryName <> "" And targetDirectoryName <> TargetDir Then TargetDir = targetDirectoryName

            'who is most complex? The one on the same device or not
            '-----------------------------------------------------------------------
            If sourceDirectory.IsEmpty Then
                If Not targetDirectory.IsAccessible Then
                    res = targetDirectory.Create
                Else
                    res = True
                End If
            Else
                'not empty
                '-----------------------------------------------------------------------
                sameDevice = sourceDirectory.GetDrive(False) = targetDirectory.GetDrive(False)

                sourceDirectoryName = sourceDirectory.GetDrive(False) & sourceDirectory.GetDirectories
                targetDirectoryName = targetDirectory.GetDrive(False) & targetDirectory.GetDirectories

                ' On one drive, a recursive move makes sure the target's root directory exists and
                ' moves the whole tree with MoveDir. A non-recursive move makes sure the target
                ' exists and moves only files matching Pattern.
                If sameDevice Then
                    If Recursive Then
                        tempDirectory.Root = targetDirectory.GetRootDirectory
                        If Not tempDirectory.IsAccessible Then
                            res = tempDirectory.Create
                        Else
                            res = True
                        End If

                        If res Then
                            res = GBI.MoveDir(sourceDirectoryName, targetDirectoryName)
                        End If
                    Else
                        tempDirectory.Root = targetDirectory.Root
                        If Not tempDirectory.IsAccessible Then
                            res = tempDirectory.Create
                        Else
                            res = True
                        End If
                        If res Then
                            res = GBI.MoveFilesInDirectory(sourceDirectoryName, targetDirectoryName, Pattern)
                        End If
                    End If
                Else 'not same device
                    tempDirectory.Root = targetDirectoryName
                    If Not tempDirectory.IsAccessible Then res = tempDirectory.Create        'Create directory


                    ' Across drives the copy comes first, and the source is deleted only after the
                    ' copy reports success, so a failed copy leaves the source in place. The
                    ' deletion results do not affect the return value.
                    res = GBI.CopyAllDirectory(sourceDirectoryName, targetDirectoryName, Pattern, Recursive)
                    If res Then
                        If Recursive Then
                            GBI.DeleteAllDirectory(sourceDirectoryName)
                        Else
                            GBI.DeleteFilesInDirectory(sourceDirectoryName, Pattern, Nothing)
                        End If
                    End If
                End If
            End If
        End If
        Move = res
    End Function

    ''' <summary>
    ''' Creates TargetDir when it is missing, then copies each file that Dir returns for Pattern.
    ''' With vbNormal, hidden and system files are not returned, and subdirectories are not entered.
    ''' </summary>
    Public Sub CopyFilesInDirectory(ByRef SourceDir As String,
                                    ByRef TargetDir As String,
                                    Optional ByRef Pattern As String = "*.*",
                                    Optional ByRef Recursive As Boolean = False)
        Dim file As String
        Dim path As String

        If Not Directory.Exists(TargetDir) Then MkDir(TargetDir)
        path = SourceDir & "\" & Pattern


        file = Dir(path, vbNormal)

        ' Dir() with no argument continues the search started above, so starting another Dir
        ' search inside this loop would break the walk.
        While file <> ""
            FileCopy(SourceDir & "\" & file, TargetDir & "\" & file)
            file = Dir()
        End While

    End Sub

    Public Sub DeleteFilesInDirectory(ByRef SourceDir As String,
                                      Optional ByRef Pattern As String = "*.*",
                                      Optional ByRef Recursive As Boolean = False)
        Dim sdir As String

        ' Errors are suppressed, so a file that cannot be deleted is skipped, the loop goes on and
        ' the caller gets no signal.
        On Error Resume Next

        sdir = Dir(SourceDir & "\" & Pattern, vbNormal)


        While sdir <> ""
            Kill(SourceDir & "\" & sdir)
            sdir = Dir()
        End While
    End Sub

End Class
