' Stand-in for the two DynaZip ActiveX controls (zip: DZACTXLib, unzip: DUZACTXLib), which are not to
' be had here. Only the members GZip uses are here; the zip work is handed on to
' System.IO.Compression. Setting ActionDZ runs the action with the properties set so far and leaves
' its result in ErrorCode (0, or one of the ZE_/UE_ codes GBasic declares). System.IO.Compression of
' .NET 4.8 has no archive comment, so the comment is written and read in the end-of-central-directory
' record here. Options that GBasic only resets are kept and read back, and change nothing.
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Text.RegularExpressions

Namespace DZACTXLib

    ''' <summary>
    ''' What both controls share: setting ActionDZ runs the action (0 is none) and leaves its result
    ''' in ErrorCode; an error raises the message callback when MessageCallbackFlag is set and not
    ''' AllQuiet.
    ''' </summary>
    Public MustInherit Class DynaZipControl
        Public Property AllQuiet As Boolean
        ''' <summary>
        ''' Actions always run to completion inside the ActionDZ setter, whatever this flag holds.
        ''' </summary>
        Public Property BackgroundProcessFlag As Boolean
        Public Property ConvertLFtoCRLFFlag As Boolean
        Public Property DiagnosticFlag As Boolean
        Public Property ErrorCode As Integer
        Public Property ExtProgTitle As String = ""
        Public Property MajorStatusFlag As Boolean
        Public Property MessageCallbackFlag As Boolean
        Public Property MinorStatusFlag As Boolean
        Public Property NoDirectoryNamesFlag As Boolean
        Public Property QuietFlag As Boolean
        Public Property RecurseFlag As Boolean
        Public Property RenameCallbackFlag As Boolean

        Private _action As Integer

        Public Property ActionDZ As Integer
            Get
                Return _action
            End Get
            Set(ByVal value As Integer)
                _action = value
                If value = 0 Then Return
                ErrorCode = Run(value)
                If ErrorCode <> 0 And MessageCallbackFlag And Not AllQuiet Then OnError(ErrorCode)
            End Set
        End Property

        Protected MustOverride Function Run(ByVal action As Integer) As Integer
        Protected MustOverride Sub OnError(ByVal code As Integer)
    End Class

    Public Class dzactxctrl
        Inherits DynaZipControl

        Public Event ZipMessageCallback(ByRef MsgID As Integer, ByRef mbType As Integer, ByRef p1 As Integer, ByRef p2 As Integer, ByRef sz1 As String, ByRef sz2 As String, ByRef rc As Integer)
        Public Event ZipRenameCallback(ByRef ItemName As String, ByRef iDate As Integer, ByRef iTime As Integer, ByRef lAttrib As Integer, ByRef OrigItemName As String, ByRef rc As Integer)

        Private Const ZIP_ADD As Integer = 4
        Private Const ZE_NONE As Integer = 12
        Private Const ZE_CREAT As Integer = 15
        Private Const ZE_OPEN As Integer = 18

        Public Property AddCommentFlag As Boolean
        Public Property AfterDateFlag As Boolean
        Public Property Comment As String = ""
        Public Property CompressionFactor As Integer = 5
        Public Property [Date] As String = ""
        ''' <summary>
        ''' Originals are never deleted here, since Add never reads this flag. The DynaZip control
        ''' removes the source files once they are zipped when it is set.
        ''' </summary>
        Public Property DeleteOriginalFlag As Boolean
        Public Property DontCompressTheseSuffixesFlag As Boolean
        Public Property DosifyFlag As Boolean
        Public Property EncryptCode As String = ""
        ''' <summary>
        ''' Setting it encrypts nothing in this stub, since Add never reads it or EncryptCode. The
        ''' DynaZip control protects the entries it writes with EncryptCode when this flag is set.
        ''' </summary>
        Public Property EncryptFlag As Boolean
        Public Property ExcludeFollowing As String = ""
        Public Property ExcludeFollowingFlag As Boolean
        Public Property FixFlag As Boolean
        Public Property FixHarderFlag As Boolean
        Public Property GrowExistingFlag As Boolean
        Public Property IncludeFollowing As String = ""
        Public Property IncludeOnlyFollowingFlag As Boolean
        Public Property IncludeSysandHiddenFlag As Boolean
        Public Property IncludeVolumeFlag As Boolean
        Public Property ItemList As String = ""
        Public Property MultiVolumeControl As Integer
        Public Property NoDirectoryEntriesFlag As Boolean
        Public Property OldAsLatestFlag As Boolean
        Public Property PathForTempFlag As Boolean
        Public Property StoreSuffixes As String = ""
        Public Property TempPath As String = ""
        Public Property ZIPFile As String = ""
        Public Property ZIPString As String = ""
        Public Property ZipSubOptions As Integer

        Protected Overrides Function Run(ByVal action As Integer) As Integer
            ' Any action other than ZIP_ADD does nothing here and still reports 0, unlike the
            ' DynaZip zip control, which carries out its other actions, such as deleting items
            ' from an archive.
            Return If(action = ZIP_ADD, Add(), 0)
        End Function

        Protected Overrides Sub OnError(ByVal code As Integer)
            RaiseEvent ZipMessageCallback(13, 0, 256 + code, 0, "", "", 0)
        End Sub

        ''' <summary>
        ''' Each item names a file, a folder or a wildcard pattern. Entries are named relative to the
        ''' item's folder with ZipSubOptions 1, else by file name alone.
        ''' </summary>
        Private Function Add() As Integer
            Dim entries As New List(Of KeyValuePair(Of String, String))
            Try
                For Each item As String In Archive.SplitList(ItemList)
                    Dim folder As String = item
                    Dim pattern As String = "*"
                    If Not Directory.Exists(item) Then
                        Dim cut As Integer = item.LastIndexOfAny({"/"c, "\"c})
                        folder = If(cut < 0, ".", item.Substring(0, cut))
                        pattern = item.Substring(cut + 1)
                    End If
                    If Not Directory.Exists(folder) Then Continue For
                    For Each file As String In Directory.GetFiles(folder, pattern, If(RecurseFlag, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
                        Dim fileName As String = Path.GetFileName(file)
                        If IncludeOnlyFollowingFlag AndAlso Not Archive.Matches(fileName, IncludeFollowing) Then Continue For
                        If ExcludeFollowingFlag AndAlso Archive.Matches(fileName, ExcludeFollowing) Then Continue For
                        Dim name As String = If(ZipSubOptions = 1, file.Substring(folder.Length).TrimStart("/"c, "\"c), fileName)
                        If RenameCallbackFlag Then
                            Dim original As String = name
                            RaiseEvent ZipRenameCallback(name, 0, 0, CInt(System.IO.File.GetAttributes(file)), original, 0)
                        End If
                        entries.Add(New KeyValuePair(Of String, String)(file, name.Replace("\"c, "/"c)))
                    Next
                Next
            Catch ex As Exception
                Return ZE_OPEN
            End Try
            If entries.Count = 0 Then Return ZE_NONE

            Dim level As CompressionLevel = CompressionLevel.Optimal
            If CompressionFactor = 0 Then
                level = CompressionLevel.NoCompression
            ElseIf CompressionFactor < 5 Then
                level = CompressionLevel.Fastest
            End If
            Try
                ' An existing archive is deleted and built again from the listed items only,
                ' whatever GrowExistingFlag holds. The DynaZip add action instead adds the items
                ' to the archive already there.
                If System.IO.File.Exists(ZIPFile) Then System.IO.File.Delete(ZIPFile)
                Using zip As ZipArchive = Compression.ZipFile.Open(ZIPFile, ZipArchiveMode.Create)
                    For Each entry As KeyValuePair(Of String, String) In entries
                        zip.CreateEntryFromFile(entry.Key, entry.Value, level)
                    Next
                End Using
                If AddCommentFlag Then Archive.WriteComment(ZIPFile, Comment)
            Catch ex As Exception
                Return ZE_CREAT
            End Try
            Return 0
        End Function
    End Class

    Public Class dzactxctrlClass
        Inherits dzactxctrl
    End Class

    ''' <summary>
    ''' What both controls share: item lists, wildcards and the archive comment.
    ''' </summary>
    Friend Module Archive
        Friend ReadOnly CommentEncoding As Encoding = Encoding.UTF8

        ''' <summary>
        ''' Names in double quotes or without spaces, separated by spaces.
        ''' </summary>
        Friend Function SplitList(ByVal list As String) As List(Of String)
            Dim items As New List(Of String)
            For Each m As Match In Regex.Matches(If(list, ""), """([^""]*)""|(\S+)")
                items.Add(If(m.Groups(1).Success, m.Groups(1).Value, m.Groups(2).Value))
            Next
            Return items
        End Function

        ''' <summary>
        ''' True when name matches one of the wildcard patterns of the list, ignoring case.
        ''' </summary>
        Friend Function Matches(ByVal name As String, ByVal list As String) As Boolean
            For Each pattern As String In SplitList(list)
                If Regex.IsMatch(name, "^" & Regex.Escape(pattern).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Position of the end-of-central-directory record, -1 when the file has none.
        ''' </summary>
        Private Function FindEnd(ByVal data As Byte()) As Integer
            For i As Integer = data.Length - 22 To Math.Max(0, data.Length - 22 - 65535) Step -1
                If data(i) = &H50 AndAlso data(i + 1) = &H4B AndAlso data(i + 2) = 5 AndAlso data(i + 3) = 6 Then Return i
            Next
            Return -1
        End Function

        Friend Sub WriteComment(ByVal zipFile As String, ByVal comment As String)
            Dim data As Byte() = File.ReadAllBytes(zipFile)
            Dim pos As Integer = FindEnd(data)
            Dim text As Byte() = CommentEncoding.GetBytes(comment)
            Using stream As New FileStream(zipFile, FileMode.Open)
                stream.SetLength(pos + 22)
                stream.Position = pos + 20
                stream.Write(BitConverter.GetBytes(CUShort(text.Length)), 0, 2)
                stream.Position = pos + 22
                stream.Write(text, 0, text.Length)
            End Using
        End Sub

        ''' <summary>
        ''' The archive's comment; Nothing when the file holds no end-of-central-directory record.
        ''' </summary>
        Friend Function ReadComment(ByVal zipFile As String) As String
            Dim data As Byte() = File.ReadAllBytes(zipFile)
            Dim pos As Integer = FindEnd(data)
            If pos < 0 Then Return Nothing
            Dim length As Integer = Math.Min(BitConverter.ToUInt16(data, pos + 20), data.Length - pos - 22)
            Return CommentEncoding.GetString(data, pos + 22, length)
        End Function
    End Module

End Namespace

Namespace DUZACTXLib

    Public Class duzactxctrl
        Inherits DZACTXLib.DynaZipControl

        Public Event UnZipMessageCallback(ByRef MsgID As Integer, ByRef mbType As Integer, ByRef p1 As Integer, ByRef p2 As Integer, ByRef sz1 As String, ByRef sz2 As String, ByRef rc As Integer)
        Public Event UnZipRenameCallback(ByRef ItemName As String, ByRef iDate As Integer, ByRef iTime As Integer, ByRef lAttrib As Integer, ByRef OrigItemName As String, ByRef rc As Integer)

        Private Const UNZIP_COUNTALLZIPMEMBERS As Integer = 1
        Private Const UNZIP_GETCOMMENTSIZE As Integer = 5
        Private Const UNZIP_GETCOMMENT As Integer = 6
        Private Const UNZIP_EXTRACT As Integer = 8
        Private Const UE_STRUCT As Integer = 3
        Private Const UE_OUTPUT As Integer = 28
        Private Const UE_OPEN As Integer = 29

        Public Property DecryptCode As String = ""
        ''' <summary>
        ''' Setting it decrypts nothing in this stub; Extract reads neither it nor DecryptCode. The
        ''' DynaZip unzip control uses DecryptCode to open protected entries when it is set.
        ''' </summary>
        Public Property DecryptFlag As Boolean
        Public Property Destination As String = ""
        Public Property Filespec As String = ""
        Public Property FreshenFlag As Boolean
        Public Property NoDirectoryItemsFlag As Boolean
        Public Property OverwriteFlag As Boolean
        Public Property ReturnCount As Integer
        Public Property ReturnString As String = ""
        Public Property TestFlag As Boolean
        Public Property UnZIPIndex As Integer
        Public Property UnZIPStringOffset As Integer
        Public Property UnZIPStringSize As Integer
        Public Property UnZipSubOptions As Integer
        Public Property UpdateFlag As Boolean
        Public Property ZipFile As String = ""
        Public Property zi_attr As Integer
        Public Property zi_cMethod As Integer
        Public Property zi_cPathType As Integer
        Public Property zi_crc_32 As Integer
        Public Property zi_cSize As Integer
        Public Property zi_DateTime As String = ""
        Public Property zi_FileName As String = ""
        Public Property zi_index As Integer
        Public Property zi_oSize As Integer

        Protected Overrides Sub OnError(ByVal code As Integer)
            RaiseEvent UnZipMessageCallback(13, 0, 15 + code, 0, "", "", 0)
        End Sub

        Protected Overrides Function Run(ByVal action As Integer) As Integer
            If Not File.Exists(ZipFile) Then Return UE_OPEN
            Try
                Using zip As ZipArchive = Compression.ZipFile.OpenRead(ZipFile)
                    Select Case action
                        Case UNZIP_COUNTALLZIPMEMBERS
                            ReturnCount = zip.Entries.Count
                        Case UNZIP_EXTRACT
                            Return Extract(zip)
                        Case UNZIP_GETCOMMENTSIZE
                            ReturnCount = DZACTXLib.Archive.ReadComment(ZipFile).Length
                        Case UNZIP_GETCOMMENT
                            ReturnString = Left(DZACTXLib.Archive.ReadComment(ZipFile), UnZIPStringSize)
                    End Select
                End Using
            Catch ex As InvalidDataException
                Return UE_STRUCT
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Extracts the entries whose name or file name matches Filespec ("" is all) into
        ''' Destination.
        ''' </summary>
        Private Function Extract(ByVal zip As ZipArchive) As Integer
            Try
                Directory.CreateDirectory(Destination)
                For Each entry As ZipArchiveEntry In zip.Entries
                    Dim name As String = entry.FullName.Replace("\"c, "/"c)
                    If name.EndsWith("/") Then Continue For
                    If Filespec <> "" AndAlso Not DZACTXLib.Archive.Matches(name, Filespec) AndAlso Not DZACTXLib.Archive.Matches(entry.Name, Filespec) Then Continue For
                    If NoDirectoryNamesFlag Then name = name.Substring(name.LastIndexOf("/"c) + 1)
                    If RenameCallbackFlag Then
                        Dim original As String = name
                        RaiseEvent UnZipRenameCallback(name, 0, 0, 0, original, 0)
                    End If
                    Dim target As String = Path.Combine(Destination, name.Replace("/"c, Path.DirectorySeparatorChar))
                    If File.Exists(target) And Not OverwriteFlag Then Continue For
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    entry.ExtractToFile(target, True)
                Next
            Catch ex As InvalidDataException
                Return UE_STRUCT
            Catch ex As Exception
                Return UE_OUTPUT
            End Try
            Return 0
        End Function
    End Class

    Public Class duzactxctrlClass
        Inherits duzactxctrl
    End Class

End Namespace
