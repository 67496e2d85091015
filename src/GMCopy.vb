' Wraps file copying, zipping and unzipping, reporting failures through GBI.Error and returning
' False instead of raising. CopyFile retries a failed copy until a timeout taken from GBI or the
' configuration expires. ZIPFiles and the unzip methods delegate to GZip and turn a non-zero
' return code into an error. UnZIPInTemp unpacks into the temp folder, can check the season code
' in the extracted GSeason.ini against the active one, and then copies the extracted tree to the
' destination.
Option Strict On
Option Explicit On
Option Infer On


Public Class GMCopy
  #Region " Private DECLARATIONS "
  Private Enum ELabel
    ECopyFile
    EZIPFile
    EUnZIPFile
    EDriveOK
    EDriveTitle
    ENotEnoughSpace
    ESeasonNotValid
    EReadSection
  End Enum
  ''' <summary>
  ''' Used by ZIPFiles, UnZIPInTemp and GetZipComment; UnZIPFiles creates its own instance.
  ''' </summary>
  Dim Compress As New GZip

#End Region


#Region " Public METHODS "
  Public Function CopyFile(ByRef SourceFile As String, ByRef DestinationFile As String, Optional ByRef withTimeOut As Boolean = True) As Boolean
    Dim StartDateAndTime As Date
    Dim Timeout As Short

    If withTimeOut Then
      Timeout = GBI.Timeout
      If Timeout = 0 Then
        ' A zero timeout in GBI falls back to the Copy/Timeout setting, which defaults to 0
        ' seconds.
        GBI.Config.ReadInteger("Copy", "Timeout", 0, Timeout)
      End If
      ' Deadline for retries; a timeout of 30 gives now plus 30 seconds.
      StartDateAndTime = DateAdd(DateInterval.Second, Timeout, Now)
    End If

    On Error GoTo ErrorHandler
    FileCopy(SourceFile, DestinationFile)
    On Error GoTo 0

    Return True

ErrorHandler:
    ' Without a timeout the deadline keeps its default date, which is always earlier than Now, so
    ' the first failure is reported at once.
    If Now() < StartDateAndTime And withTimeOut Then
      ' Resume runs FileCopy again, so the copy is retried until the deadline passes.
      Resume

    Else
      Dim Path As String
      Dim section As String
      Dim IsAccessible As Boolean

      Select Case Err.Number
        Case 61 'Disk pleine
          GBI.Error.Init(MMessage, EGBDomain.EGBDGMCopy, ELabel.ENotEnoughSpace,
                         GDeclaration.EErrorLevel.EELWARNING, "GMCopy", "CopyFile", section, "", 0, "")
        Case 53, 76 ' File or Directory NOT FOUND
          ' For not-found errors, checks that the source exists and then that the destination
          ' folder is reachable; only the error's class and method are set here.
          IsAccessible = GBI.FileIsAccessible(SourceFile, False)
          If IsAccessible Then
            GBI.AnalyzePath(DestinationFile, Path, section)
            IsAccessible = GBI.DirIsAccessible(Path, False) 'Peut-etre le destinatin file ne peut etre cree car pas assez de rights
          End If
          GBI.Error.Class = "GMCopy"
          GBI.Error.Method = "CopyFile"

        Case Else
          ' Only the source file name, split from its folder, is passed as the message detail.
          GBI.AnalyzePath(SourceFile, Path, section)
          GBI.Error.Init(MMessage, EGBDomain.EGBDGMCopy, ELabel.ECopyFile,
                         GDeclaration.EErrorLevel.EELWARNING, "GMCopy", "CopyFile", section, Err.Description, Err.Number, "")
      End Select
      Return False
    End If
  End Function

  Public Function ZIPFiles(Root As String, SourceFiles As GCollectionString, DestinationFile As String,
                           multiVolume As Boolean, Recurse As Boolean, withRelativePath As Boolean,
                           includeFollowing As String, excludeFollowing As String,
                           compressionFactor As GDeclaration.EZipFactor, bBatch As Boolean) As Boolean
    Dim RetCode As Short
    Dim l As Integer
    Dim Fileset As String
    ZIPFiles = True

    ' Builds a space-separated list of quoted names, so a.txt and b c.txt become "a.txt" "b c.txt"
    ' and names with spaces stay whole; Fileset starts as Nothing, which VB compares equal to "",
    ' so the first name gets no leading space.
    For l = 1 To SourceFiles.Count
      If Fileset = "" Then
        Fileset = Chr(34) & SourceFiles.Item(l) & Chr(34)
      Else
        Fileset = Fileset & " " & Chr(34) & SourceFiles.Item(l) & Chr(34)
      End If
    Next l

    RetCode = Compress.ZIPFiles(Root, Fileset, DestinationFile, Recurse, multiVolume, withRelativePath, includeFollowing,
                                excludeFollowing, compressionFactor, bBatch)

    If Not RetCode = 0 Then
      GBI.Error.Init(MMessage, EGBDomain.EGBDGMCopy, ELabel.EZIPFile,
                     GDeclaration.EErrorLevel.EELWARNING, "GMCopy", "ZIPFiles", CStr(RetCode), "", 0, "")
      ZIPFiles = False
    End If

    Return ZIPFiles
  End Function

  Public Function UnZIPInTemp(ByRef SourceFile As String, ByRef DestinationPath As String, ByRef listFile As String,
                              ByRef CopyOk As Boolean, ByRef Origine As String,
                              Optional ByRef TestSeason As Boolean = False) As Boolean
    Dim UnZipPath As String
    Dim SeasonPath As String
    Dim section As String
    Dim RetCode As Short
    Dim IsOk As Boolean
    ' The season file is read in the mode the caller chose for GBI.Config.
    Dim Config As New GConfig With {.bUseOpenFile = GBI.Config.bUseOpenFile}

    UnZIPInTemp = True
    ' The temp folder is emptied first so leftovers from earlier extractions are not copied along.
    GBI.DeleteAllDirectory(GBI.Temp)

    RetCode = Compress.UnZIPFiles(SourceFile, GBI.Temp, listFile, False, True, Origine, False)

    If Not RetCode = 0 Then
      GBI.Error.Init(MMessage, EGBDomain.EGBDGMCopy, ELabel.EUnZipFile,
                     GDeclaration.EErrorLevel.EELWARNING, "GMCopy", "UnZIPInTemp", CStr(RetCode), "", 0, "")
      UnZIPInTemp = False
    Else
      If CopyOk Then 'on travaille en temporaire
        ' Rebuilds the source folder below temp: for \\srv\share\dir the two InStr calls find
        ' positions 6 and 12, leaving "dir"; a drive path such as C:\dir loses its first three
        ' characters.
        If Microsoft.VisualBasic.Left(Origine, 2) = "\\" Then 'Chemin UNC
          Dim pos As Integer = InStr(3, Origine, "\")
          pos = InStr(pos + 1, Origine, "\") 'Pos debut du nom du root
          If pos > 0 Then
            UnZipPath = Microsoft.VisualBasic.Mid(Origine, pos + 1)
          Else
            UnZipPath = ""
          End If
        Else
          UnZipPath = Microsoft.VisualBasic.Mid(Origine, 4)
        End If
        SeasonPath = GBI.Temp()

        If Not UnZipPath = "" Then SeasonPath = SeasonPath & "\" & UnZipPath
        If TestSeason Then
          Config.Init(SeasonPath & "\INI\GSeason.ini")
          UnZIPInTemp = Config.ReadString("Season", "Code", "", section, False)
          ' Passes when no season is active or the file's Season/Code matches the active code.
          UnZIPInTemp = GBI.ActiveSeasonCode = "" Or section = GBI.ActiveSeasonCode
          If Not UnZIPInTemp Then GBI.Error.Init(MMessage, EGBDomain.EGBDGMCopy,
                                                 ELabel.ESeasonNotValid,
                                                 GDeclaration.EErrorLevel.EELWARNING, "GMCopy", "UnZIPInTemp", "", "", 0, "")
        End If

        If UnZIPInTemp Then
          ' When the destination already has a GSeason.ini, the extracted copy is deleted so the
          ' copy below leaves the destination's own file in place.
          IsOk = Not Dir$(DestinationPath & "\INI\GSeason.ini") = "" ' So we can now copy it back

          If IsOk Then
            On Error Resume Next
            Kill(SeasonPath & "\INI\GSeason.ini")
            On Error GoTo 0

          End If
          GBI.CopyAllDirectory(SeasonPath, DestinationPath, "*.*", True)
        End If
      End If
    End If
    Return UnZIPInTemp
  End Function

  Public Function GetZipComment(FileName As String, ByRef Comment As String) As Boolean
    GetZipComment = Compress.GetComment(FileName, Comment)
  End Function

  Public Function UnZIPFiles(ByRef SourceFile As String, ByRef DestinationPath As String, ByRef listFile As String, ByRef Origine As String) As Boolean
    Dim Compress As New GZip
    Dim RetCode As Short
    UnZIPFiles = True

    RetCode = Compress.UnZIPFiles(SourceFile, DestinationPath, listFile, False, True, Origine, False)
    If Not RetCode = 0 Then
      GBI.Error.Init(MMessage, EGBDomain.EGBDGMCopy, ELabel.EUnZipFile,
                     GDeclaration.EErrorLevel.EELWARNING, "GMCopy", "UnZIPFiles", CStr(RetCode), "", 0, "")
      UnZIPFiles = False
    End If
    Return UnZIPFiles
  End Function

  Public Function IsDestinationOK(Root As String, DestinationPath As String) As Boolean
    ' The root must already exist; CreateDirectory then creates the destination and any missing
    ' parents, and any exception gives False.
    If Not GBI.ExistDirectory(Root, True) Then
      Return False
    End If

    Try
      IO.Directory.CreateDirectory(DestinationPath)
      Return True
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Splits at the last backslash, so C:\a\b.txt gives Path "C:\a" and file "b.txt"; with no
  ''' backslash Path is empty and file is the whole input.
  ''' </summary>
  Public Sub AnalyzePath(ByRef SourcePath As String, ByRef Path As String, ByRef file As String)
    Dim pos As Integer
    Dim temp As String

    Path = ""
    file = SourcePath
    temp = SourcePath
    ' Each pass drops everything up to the next backslash; once none is left InStr gives 0 and
    ' Mid(temp, 1) keeps the tail unchanged.
    Do
      pos = InStr(temp, "\")
      temp = Mid(temp, pos + 1)
    Loop While pos <> 0

    If SourcePath <> temp Then
      Path = Mid(SourcePath, 1, Len(SourcePath) - Len(temp) - 1) 'Sans le chemin
      file = temp
    End If
  End Sub

#End Region
End Class
