'/**
' * Class GBasicFile. For file exploiting
' */
Public Class GBasicFile
    '//**** File attributes, also used with GetAttr, SetAttr, Dir, and Faattr.
    ' Constant      Value        Description
    ' Normal           0         (Default) Normal file-No attributes set
    ' ReadOnly         1         Read-only file-Attribute is read/write
    ' Hidden           2         Hidden file Attribute is read/write
    ' System           4         System file Attribute is read/write
    ' Volume           8         Disk drive volume label-Attribute is read-only
    ' Directory        16        Folder or directory
    ' Archive          32        File has changed since last backup Attribute is read/write
    Private mvarPath As String
    ''' <summary>
    ''' Error codes passed to GBI.Error.Init; all four attribute setters share EErrSetAttr.
    ''' </summary>
    Private Enum EBasicFile
        EErrRename = 0
        EErrMove = 1
        EErrDelete = 2
        EErrSetAttr = 3
    End Enum
    Public Sub New()
    End Sub
    ''' <summary>
    ''' The path is stored as given; nothing checks that the file exists.
    ''' </summary>
    Public Sub New(ByVal FullFilename As String)
        mvarPath = FullFilename
    End Sub
    Public Property Path() As String
        Get
            'Return path and file name
            Path = mvarPath
        End Get
        Set(ByVal Value As String)
            mvarPath = Value
        End Set
    End Property
    '/**
    ' * Copy
    ' * <para>This function copies the file to another path</para>
    ' * @param    CopyPath
    ' * @alter    withTimeOut: this optional parameter should be true if there are no users
    ' *           working with this environment, false otherwise
    ' */
    Public Function Copy(ByRef CopyPath As String, _
                    Optional ByRef withTimeOut As Boolean = True) As Boolean
        ' The copy does not change Path, which still names the source file.
        Copy = MCopy.CopyFile(mvarPath, CopyPath, withTimeOut)
    End Function

    '/**
    ' * Rename
    ' * <para>This function renames the file within its directory</para>
    ' * @param    Newname
    ' */
    Public Function Rename(ByRef Newname As String) As Boolean
        Dim mNewPath As String
        On Error GoTo L0
        ' Newname is a bare file name, joined to the current directory with a backslash, so the
        ' file stays in its folder.
        mNewPath = GetDirPath() & "\" & Newname
        Microsoft.VisualBasic.Rename(mvarPath, mNewPath)
        ' Path is updated only after the rename succeeds, so on failure the object still names the
        ' old file.
        mvarPath = mNewPath
        Rename = True
        Exit Function
L0:
        ' Failures are reported as warnings with the new name appended, and False is returned
        ' instead of raising.
        GBI.Error.Init(MMessage, EGBDomain.EGBDBasicFile, GBasicFile.EBasicFile.EErrRename, EErrorLevel.EELWarning, "GBasicFile", "Rename", mvarPath, Err.Description & vbCrLf & vbCrLf & Newname, Err.Number, "")
        Rename = False
    End Function
    '/**
    ' * Move
    ' * <para>This function moves the file to a new path</para>
    ' * @param    NewPath
    ' */
    Public Function Move(ByRef NewPath As String) As Boolean
        On Error GoTo L0
        ' Rename also moves across directories; on failure Path is left unchanged.
        Microsoft.VisualBasic.Rename(mvarPath, NewPath)
        mvarPath = NewPath
        Move = True
        Exit Function
L0:
        GBI.Error.Init(MMessage, EGBDomain.EGBDBasicFile, GBasicFile.EBasicFile.EErrMove, EErrorLevel.EELWarning, "GBasicFile", "Move", mvarPath, Err.Description & vbCrLf & vbCrLf & NewPath, Err.Number, "")
        Move = False
    End Function
    '/**
    ' * Delete
    ' * <para>This function deletes the file</para>
    ' */
    Public Function Delete() As Boolean
        Try
            ' File.Delete does not throw when the file is already missing, so that case returns
            ' True.
            System.IO.File.Delete(mvarPath)
            Delete = True
        Catch ex As Exception
            ' The exception carries no VB error number, so 0 is passed.
            GBI.Error.Init(MMessage, EGBDomain.EGBDBasicFile, GBasicFile.EBasicFile.EErrDelete, EErrorLevel.EELWarning, "GBasicFile", "Delete", mvarPath, ex.Message, 0, "")
            Delete = False
        End Try
    End Function
    '/**
    ' * GetName
    ' * <para>This function returns name with ext of a file</para>
    ' */
    Public Function GetName() As String
        Dim mDir As String
        Dim mName As String
        MCopy.AnalyzePath(mvarPath, mDir, mName)
        GetName = mName
    End Function
    '/**
    ' * GetPrefix
    ' * <para>This function returns prefix of a file name</para>
    ' */
    Public Function GetPrefix() As String
        Dim LB As GBString
        LB = New GBString
        LB.Value = GetName()
        Dim i As Integer
        ' A result of 0 means no dot. Otherwise i is the 1-based position of the last dot, e.g.
        ' "report.tar.gz" gives 11 and the prefix "report.tar".
        i = LB.LastPosition(".", CompareMethod.Binary)
        If i = 0 Then
            GetPrefix = LB.Value
        Else
            GetPrefix = Left(LB.Value, i - 1)
        End If
    End Function
    '/**
    ' * GetExtension
    ' * <para>This function returns extension of a file name</para>
    ' */
    Public Function GetExtension() As String
        Dim LB As GBString
        LB = New GBString
        LB.Value = GetName()
        Dim i As Integer
        i = LB.LastPosition(".", CompareMethod.Binary)
        ' A name with no dot has an empty extension, and a trailing dot also gives "". For
        ' "report.tar.gz" the result is "gz".
        If i = 0 Then
            GetExtension = ""
        Else
            GetExtension = Mid(LB.Value, i + 1)
        End If
    End Function
    '/**
    ' * GetDirPath
    ' * <para>This function returns directory of a file</para>
    ' */
    Public Function GetDirPath() As String
        Dim mDir As String
        Dim mName As String
        MCopy.AnalyzePath(mvarPath, mDir, mName)
        GetDirPath = mDir
    End Function
    '/**
    ' * GetSize
    ' * <para>This function returns size of a file</para>
    ' */
    Public Function GetSize() As Long
        GetSize = FileLen(mvarPath)
    End Function
    '/**
    ' * GetVersionNumber
    ' * <para>This function gets version number of a file</para>
    ' */
    Public Function GetVersionNumber() As String
        Dim mValue As String
        Dim mRS As DAO.Recordset
        Dim mCount As Integer
        Dim LBExtension As GBString
        LBExtension = New GBString
        Dim Config As GConfig
        Config = New GConfig
        LBExtension.Value = GetExtension()
        LBExtension.ConvertToLowerChar()
        ' Lowercasing makes the extension match case-insensitive. Any other extension returns
        ' Nothing.
        Select Case LBExtension.Value
            Case "exe", "dll", "ocx", "sys"
                mValue = GetBinaryFileVersion(Path)
            Case "mdb"
                Dim oDB As GMDBDAO
                oDB = New GMDBDAO
                If oDB.Init(Path, False) Then
                    ' The version is taken only when GESKI holds exactly one row.
                    If oDB.ExecuteQueryWithResult("SELECT VersionNumber FROM GESKI", mRS, mCount) And mCount = 1 Then
                        mValue = CStr(mRS.Fields("VersionNumber").Value)
                    End If
                End If
                ' The database object is disposed whether or not Init succeeded.
                oDB.Dispose()
            Case "ini"
                Config.Init(Path)
                Config.ReadString("Geski", "Version", "", mValue, False)
        End Select
        GetVersionNumber = mValue
    End Function
    '/**
    ' * GetBinaryFileVersion
    ' * <para>This function gets version number of a binary file: exe, dll</para>
    ' */
    Private Function GetBinaryFileVersion(ByVal FileName As String) As String
        Dim lngVerSize As Integer
        Dim lngDummy As Integer
        Dim aVerInfo() As Byte
        Dim lpBufferPointer As Integer

        'Get the Size of the Version Info Structure in Byte
        lngVerSize = GetFileVersionInfoSize(FileName, lngDummy)

        'Was there a Version Info Structure?
        If lngVerSize >= 1 Then

            Dim aBuff() As Byte

            'Create a buffer that holds the Version Information and get the Version Information
            ReDim aVerInfo(lngVerSize)
            If GetFileVersionInfo(FileName, 0, lngVerSize, aVerInfo(0)) Then

                'We take the first "Block Query"

                Dim lenVerInfo As Integer
                Dim strVersion As String
                'Retrieves a pointer to the translation value for translation table entries
                Dim strLangNSBotton As String
                'Lang-ID and Subblock to find correct version information
                Dim strLangCode As String
                Dim lngcode As Integer

                'Was Version Information available
                If VerQueryValue(aVerInfo(0), "\VarFileInfo\Translation", lpBufferPointer, lenVerInfo) Then
                    ' Each translation entry is a language word followed by a code page word; the
                    ' first entry is used.
                    ReDim aBuff(255)
                    Call MoveMemory(aBuff(0), lpBufferPointer, lenVerInfo)

                    'Create Hex String of Lang and charset code
                    lngcode = (aBuff(2) + (aBuff(3) * 256)) + (aBuff(0) * 65536) + (aBuff(1) * 16777216)

                    strLangCode = Hex(lngcode)
                    'Add '0' if strLangCode is less than 8 numbers long
                    While Len(strLangCode) < 8
                        strLangCode = "0" + strLangCode
                    End While

                    ' This is a 255-character buffer of nulls for lstrcpy to fill.
                    strVersion = New String(Chr(0), 255)
                    'Set Informatio to ask for...
                    strLangNSBotton = "\StringFileInfo\" + strLangCode + "\FileVersion"

                    'Ask for the information
                    If VerQueryValue(aVerInfo(0), strLangNSBotton, lpBufferPointer, lenVerInfo) Then
                        Call lstrcpy(strVersion, lpBufferPointer)
                        ' Only the text before the first null terminator is kept.
                        GetBinaryFileVersion = Mid(strVersion, 1, InStr(strVersion, vbNullChar) - 1)
                    End If
                End If
            End If
        End If
    End Function
    '/**
    ' * IsReadOnly
    ' * <para>This function returns if a file is readonly or not ?</para>
    ' */
    Public Function IsReadOnly() As Boolean
        ' The attribute bits are tested separately, using the values listed at the top of the
        ' class.
        IsReadOnly = (GetAttr(mvarPath) And vbReadOnly) <> 0
    End Function
    '/**
    ' * IsHidden
    ' * <para>This function returns if a file is hidden or not ?</para>
    ' */
    Public Function IsHidden() As Boolean
        IsHidden = (GetAttr(mvarPath) And vbHidden) <> 0
    End Function
    '/**
    ' * IsSystem
    ' * <para>This function returns if a file is system or not ?</para>
    ' */
    Public Function IsSystem() As Boolean
        IsSystem = (GetAttr(mvarPath) And vbSystem) <> 0
    End Function
    '/**
    ' * IsArchive
    ' * <para>This function returns if a file is archive ?</para>
    ' */
    Public Function IsArchive() As Boolean
        IsArchive = (GetAttr(mvarPath) And vbArchive) <> 0
    End Function
    '/**
    ' * IsAccessible
    ' * <para>This function checks this file is accessible or not ?</para>
    ' */
    Public Function IsAccessible(Optional ByRef withTimeOut As Boolean = False) As Boolean
        ' The default here is False, unlike Copy, whose withTimeOut defaults to True.
        IsAccessible = GBI.FileIsAccessible(mvarPath, withTimeOut)
    End Function
    '/**
    ' * SetReadOnly
    ' * <para>This function sets readonly for this file</para>
    ' */
    Public Function SetReadOnly(ByRef [ReadOnly] As Boolean) As Boolean
        On Error GoTo L0
        ' This clears the bit and then sets it only if requested, leaving other attributes intact.
        ' For example, 33 (ReadOnly + Archive) with False becomes 32.
        SetAttr(mvarPath, (GetAttr(mvarPath) And Not vbReadOnly) Or IIf([ReadOnly], vbReadOnly, 0))
        ' Returning here keeps a successful call from falling into the error handler.
        Return True
L0:
        GBI.Error.Init(MMessage, EGBDomain.EGBDBasicFile, GBasicFile.EBasicFile.EErrSetAttr, EErrorLevel.EELWarning, "GBasicFile", "SetReadOnly", mvarPath, Err.Description, Err.Number, "")
        SetReadOnly = False
    End Function
    '/**
    ' * SetHidden
    ' * <para>This function sets Hidden for this file</para>
    ' */
    Public Function SetHidden(ByRef Hidden As Boolean) As Boolean
        On Error GoTo L0
        SetAttr(mvarPath, (GetAttr(mvarPath) And Not vbHidden) Or IIf(Hidden, vbHidden, 0))
        Return True
L0:
        GBI.Error.Init(MMessage, EGBDomain.EGBDBasicFile, GBasicFile.EBasicFile.EErrSetAttr, EErrorLevel.EELWarning, "GBasicFile", "SetHidden", mvarPath, Err.Description, Err.Number, "")
        SetHidden = False
    End Function
    '/**
    ' * SetSystem
    ' * <para>This function sets System for this file</para>
    ' */
    Public Function SetSystem(ByRef System As Boolean) As Boolean
        On Error GoTo L0
        SetAttr(mvarPath, (GetAttr(mvarPath) And Not vbSystem) Or IIf(System, vbSystem, 0))
        Return True
L0:
        GBI.Error.Init(MMessage, EGBDomain.EGBDBasicFile, GBasicFile.EBasicFile.EErrSetAttr, EErrorLevel.EELWarning, "GBasicFile", "SetSystem", mvarPath, Err.Description, Err.Number, "")
        SetSystem = False
    End Function
    '/**
    ' * SetArchive
    ' * <para>This function sets Archive for this file</para>
    ' */
    Public Function SetArchive(ByRef Archive As Boolean) As Boolean
        On Error GoTo L0
        SetAttr(mvarPath, (GetAttr(mvarPath) And Not vbArchive) Or IIf(Archive, vbArchive, 0))
        Return True
L0:
        GBI.Error.Init(MMessage, EGBDomain.EGBDBasicFile, GBasicFile.EBasicFile.EErrSetAttr, EErrorLevel.EELWarning, "GBasicFile", "SetArchive", mvarPath, Err.Description, Err.Number, "")
        SetArchive = False
    End Function
    '/**
    ' * GetFileDateTime
    ' * <para>This function returns file date and time of the file.</para>
    ' */
    Public Function GetFileDateTime() As GBDate
        Dim mAnswer As GBDate
        mAnswer = New GBDate
        ' The date comes from FileDateTime and is wrapped in a new GBDate on every call.
        mAnswer.Value = FileDateTime(mvarPath)
        GetFileDateTime = mAnswer
    End Function

    '// ---------------------------------------------------------------------------------------------
    '// Static
    '// ---------------------------------------------------------------------------------------------
    '/**
    ' * DeleteFile
    ' * <para>This function deletes the file at the given path</para>
    ' */
    Public Shared Function DeleteFile(ByVal path As String) As Boolean
        ' This is a shared shortcut; failures are reported exactly as in Delete.
        Dim mFile As GBasicFile
        mFile = New GBasicFile(path)
        Return mFile.Delete()
    End Function
End Class
