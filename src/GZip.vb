Option Explicit On 

''' <summary>
''' Wraps one zip control and one unzip control. Each is created on first use and then reused by
''' every later call, so each call must reset any option it relies on.
''' </summary>
Public Class GZip
    ''' <summary>
    ''' Raised from inside a zip run for each item. Handlers may change the ByRef arguments, and
    ''' those changes go back to the control.
    ''' </summary>
    Event ZipRenameCallback(ByRef ItemName As String, ByRef iDate As Integer, ByRef iTime As Integer, ByRef lAttrib As Integer, ByRef OrigItemName As String, ByRef rc As Integer)
    Event UnZipRenameCallback(ByRef ItemName As String, ByRef iDate As Integer, ByRef iTime As Integer, ByRef lAttrib As Integer, ByRef OrigItemName As String, ByRef rc As Integer)

    ''' <summary>
    ''' Each member's value is passed as the message index within EGBDGUnZip, so reordering or
    ''' inserting members changes which localized text is shown.
    ''' </summary>
    Private Enum EUnZipMessage
        EUnZMError
        EUnZMError_9
        EUnZMNoValidZipFile
        EUnZMVLastDisk
        EUnZMRequest
        EUnZMVNextDisk
        EUnZMError_49
        EUnZMMVFirstDisk
        EUnZMVDiskOfDisk
        EUnZMDiskFull
    End Enum

    ''' <summary>
    ''' Each member's value is the message index within EGBDGZip, so the member order must stay
    ''' aligned with that group.
    ''' </summary>
    Private Enum EZipMessage
        EZMRequest
        EZMError
        EZMMVFirstDisk
        EZMError_9
        EZMError_3
        EZMError_15
        EZMDisk
        EZMOfDisk
        EZMError_14
    End Enum


    Private WithEvents dZip As DZACTXLib.dzactxctrl
    Private WithEvents dUnZip As DUZACTXLib.duzactxctrl
    Private bZipBatchMode As Boolean

    ''' <summary>
    ''' Resets every zip option because the control keeps values from the previous run.
    ''' </summary>
    Private Sub initZIPCmdStruct()

        If dZip Is Nothing Then dZip = New DZACTXLib.dzactxctrlClass
        dZip.ActionDZ = NO_ACTION         'ZIP no action
        dZip.AddCommentFlag = False           'Do not add comment 
        dZip.AfterDateFlag = False              'Ignore the After Date stuff
        dZip.AllQuiet = False                    'Do not suppress "No File"
        dZip.BackgroundProcessFlag = False    'Essentially ignore the showstopper
        dZip.Comment = ""                       'no comment
        dZip.ConvertLFtoCRLFFlag = False             'do not convert LF to CRLF
        dZip.Date = ""                    'The beginning of time
        dZip.DeleteOriginalFlag = False          'do not delete the original files
        dZip.DiagnosticFlag = False                          'do not cough up diagnostic message
        dZip.DontCompressTheseSuffixesFlag = False  'take everything
        dZip.DosifyFlag = False               'don't dosify the names
        dZip.EncryptCode = ""                                'no encryption code
        dZip.EncryptFlag = False                    'do not encrypt
        dZip.FixFlag = False              'do not try to fix a partial zipfile
        dZip.FixHarderFlag = False
        dZip.GrowExistingFlag = False           'do not add to a zipfile in progress
        dZip.IncludeSysandHiddenFlag = False
        dZip.IncludeVolumeFlag = False
        dZip.ItemList = ""                               'All files in ./
        dZip.MajorStatusFlag = False           'Do not show status
        dZip.MessageCallbackFlag = False          'Do not send messages
        dZip.MinorStatusFlag = False          'Do not show status
        dZip.MultiVolumeControl = 0                  'Do not allow multivol archive
        dZip.NoDirectoryEntriesFlag = True           'do not make directory entries
        dZip.NoDirectoryNamesFlag = False
        dZip.OldAsLatestFlag = False
        dZip.QuietFlag = False              'no stdout quiet
        dZip.RecurseFlag = False                    'Do not recurse
        dZip.StoreSuffixes = ""                         'Allow everything to be zipped (blank is ignore)
        dZip.TempPath = GGlobal.GBI.ConcatDirectoryFile(GGlobal.GBI.FSystem.GetTempDir, "")
        dZip.ZIPFile = ""                   'Name of the ZIPFile
        dZip.RenameCallbackFlag = True          'Do rename callbacks
        dZip.ExtProgTitle = ""         'Title on progress window
        dZip.ZIPString = ""             'DO NOT USE
    End Sub

    ''' <summary>
    ''' Resets every unzip option because the control keeps values from the previous run. GetComment
    ''' does not call this.
    ''' </summary>
    Private Sub initUNZIPCmdStruct()
        If dUnZip Is Nothing Then dUnZip = New DUZACTXLib.duzactxctrlClass
        dUnZip.ActionDZ = NO_ACTION         'UNZIP No Action
        dUnZip.BackgroundProcessFlag = False          'Essentially ignore the showstopper
        dUnZip.ConvertLFtoCRLFFlag = False               'do not convert LF to CRLF
        dUnZip.DecryptCode = ""                                  'no decryption code
        dUnZip.DecryptFlag = False                      'do not decrypt
        dUnZip.Destination = ""                              'destination directory
        dUnZip.DiagnosticFlag = False                            'do not cough up diagnostic message
        dUnZip.ErrorCode = 0                           'no errors
        dUnZip.Filespec = ""                  'everything in the zipfile
        dUnZip.FreshenFlag = False        'do not freshen files
        dUnZip.MajorStatusFlag = False            'do not show status
        dUnZip.MessageCallbackFlag = False    'Do not send messages
        dUnZip.MinorStatusFlag = False             'do not show status
        dUnZip.NoDirectoryItemsFlag = True          'do not add directory entries
        dUnZip.NoDirectoryNamesFlag = True         'ignore all directory information
        dUnZip.OverwriteFlag = False             'do not overwrite files
        dUnZip.QuietFlag = False                  'No stdout quiet
        dUnZip.RecurseFlag = True
        dUnZip.ReturnCount = 0           'no size
        dUnZip.ReturnString = ""           'no string to modify in memory
        dUnZip.TestFlag = False              'do no test mode
        dUnZip.UnZIPIndex = -1
        dUnZip.UnZipSubOptions = 0
        dUnZip.UpdateFlag = False            'do not update
        dUnZip.zi_attr = 0                        'long... Win32 file attributes
        dUnZip.zi_cMethod = 0                               'unsigned short filetype code
        dUnZip.zi_cPathType = 0                             'unsigned short pathname type
        dUnZip.zi_crc_32 = 0                                'unsigned long  CRC
        dUnZip.zi_cSize = 0                        'long... compressed size
        dUnZip.zi_DateTime = ""
        dUnZip.zi_FileName = ""                              'filename to extract
        dUnZip.zi_index = 0                                'short - Extended Data index
        dUnZip.zi_oSize = 0                        'long... original size
        dUnZip.ZipFile = ""                            'file to use
        dUnZip.RenameCallbackFlag = True    'do rename callbacks
        dUnZip.ExtProgTitle = ""      'Extended title on progress window
        dUnZip.UnZIPStringSize = 0
        dUnZip.UnZIPStringOffset = 0

    End Sub

    ''' <summary>
    ''' Root is stored as the archive comment, so UnZIPFiles and GetComment can hand it back later.
    ''' Returns the control's ErrorCode after the run.
    ''' </summary>
    Function ZIPFiles(ByRef Root As String, ByRef szItems As String, ByRef szZIP As String, ByRef Recurse As Boolean, ByRef multiVolume As Boolean, _
                      ByRef withRelativePath As Boolean, ByRef includeFollowing As String, ByRef excludeFollowing As String, _
                      ByRef compressionFactor As GDeclaration.EZipFactor, ByVal bBatch As Boolean) As Short
        Dim folderDriveStr As String
        Dim zipDriveStr As String
        Dim zipfolder As GDirectory
        Dim folder As GDirectory

        zipfolder = New GDirectory
        folder = New GDirectory

        Call initZIPCmdStruct()

        zipfolder.Root = dZip.TempPath
        folder.Root = szZIP

        zipDriveStr = zipfolder.GetDrive()
        folderDriveStr = folder.GetDrive()
        ' Use the temp path only when it is on a different drive than the target zip.
        dZip.PathForTempFlag = (zipDriveStr <> folderDriveStr)

        dZip.IncludeSysandHiddenFlag = True
        dZip.CompressionFactor = compressionFactor

        ' ZSO_RELATIVEPATHFLAG stores paths relative to the item list, 0 stores them without.
        dZip.ZipSubOptions = IIf(withRelativePath = True, ZSO_RELATIVEPATHFLAG, 0)

        dZip.IncludeFollowing = includeFollowing
        ' An empty filter string turns the filter off, not into "match nothing".
        dZip.IncludeOnlyFollowingFlag = (includeFollowing <> "")
        dZip.ExcludeFollowing = excludeFollowing
        dZip.ExcludeFollowingFlag = (excludeFollowing <> "")

        'set message callback
        dZip.MessageCallbackFlag = 1

        ' MV_USEMULTI enables multi-volume archives, and 0 keeps them off as in the reset.
        dZip.MultiVolumeControl = IIf(multiVolume = True, MV_USEMULTI, 0)
        ' In batch mode prompts and "No File" messages are suppressed.
        dZip.AllQuiet = bBatch
        dZip.AddCommentFlag = True
        dZip.Comment = Root
        dZip.ZIPFile = szZIP
        dZip.ItemList = szItems
        dZip.RecurseFlag = Recurse
        ' ActionDZ is set last, after every option. ErrorCode is read straight after it.
        dZip.ActionDZ = ZIP_ADD

        ZIPFiles = dZip.ErrorCode
    End Function

    ''' <summary>
    ''' Interactive overload with batch mode off.
    ''' </summary>
    Function UnZIPFiles(ByRef szUnZIP As String, ByRef szDestPath As String, ByRef szFileSpec As String, ByRef Recurse As Boolean, ByRef OverWrite As Boolean, ByRef Root As String) As Short
        UnZIPFiles = UnZIPFiles(szUnZIP, szDestPath, szFileSpec, Recurse, OverWrite, Root, False)
    End Function

    Function UnZIPFiles(ByRef szUnZIP As String, ByRef szDestPath As String, ByRef szFileSpec As String, ByRef Recurse As Boolean, ByRef OverWrite As Boolean, ByRef Root As String, ByVal bBatch As Boolean) As Short
        Call initUNZIPCmdStruct()
        dUnZip.MessageCallbackFlag = 1
        dUnZip.ZipFile = szUnZIP
        dUnZip.AllQuiet = bBatch
        dUnZip.ActionDZ = UNZIP_COUNTALLZIPMEMBERS
        ' Stop at the first step that reports an error. The error code returned is that step's
        ' code.
        If dUnZip.ErrorCode = 0 Then
            dUnZip.ZipFile = szUnZIP
            dUnZip.Destination = szDestPath
            dUnZip.Filespec = szFileSpec
            ' RecurseFlag is always on here, and the caller's Recurse value drives
            ' NoDirectoryNamesFlag instead.
            dUnZip.RecurseFlag = True
            dUnZip.NoDirectoryNamesFlag = Recurse
            dUnZip.OverwriteFlag = OverWrite
            dUnZip.ActionDZ = UNZIP_EXTRACT
            If dUnZip.ErrorCode = 0 Then
                ' UNZIP_GETCOMMENTSIZE yields ReturnCount. It must be copied to UnZIPStringSize
                ' before UNZIP_GETCOMMENT fills ReturnString, as in GetComment.
                dUnZip.ActionDZ = UNZIP_GETCOMMENTSIZE
                If dUnZip.ErrorCode = 0 Then
                    dUnZip.UnZIPStringSize = dUnZip.ReturnCount
                    dUnZip.ActionDZ = UNZIP_GETCOMMENT
                    ' Root receives the comment written by ZIPFiles. It is left unchanged if
                    ' a step failed.
                    If dUnZip.ErrorCode = 0 Then Root = dUnZip.ReturnString
                End If
            End If
        End If
        UnZIPFiles = dUnZip.ErrorCode
    End Function


    ''' <summary>
    ''' Only MSGID_CHANGE is handled, and all other messages keep the control's own text. For each
    ''' listed p1 code, sz1 is replaced with the localized text and rc is set to 0. Unlisted codes
    ''' keep the default text.
    ''' </summary>
    Private Sub dUnZip_UnZipMessageCallback(ByRef MsgID As Integer, ByRef mbType As Integer, ByRef p1 As Integer, ByRef p2 As Integer, ByRef sz1 As String, ByRef sz2 As String, ByRef rc As Integer) Handles dUnZip.UnZipMessageCallback
        Select Case MsgID
            Case MSGID_CHANGE
                Select Case p1
                    Case IDS_DYN_UNERROR
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGUnZip, EUnZipMessage.EUnZMError) + " :"
                        rc = 0
                    Case IDS_UNZIPERROR_9
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGUnZip, EUnZipMessage.EUnZMError_9)
                        rc = 0
                    Case IDS_NOVALIDZIPFILE
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGUnZip, EUnZipMessage.EUnZMNoValidZipFile)
                        rc = 0
                    Case IDS_UNMVLASTDISK
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGUnZip, EUnZipMessage.EUnZMVLastDisk)
                        rc = 0
                    ' Three codes share one localized request text.
                    Case IDS_DYN_UNALERT, IDS_DYN_UNWARN, IDS_DYN_UNREQUEST
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGUnZip, EUnZipMessage.EUnZMRequest)
                        rc = 0
                    Case IDS_UNMVNEXTDISK
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGUnZip, EUnZipMessage.EUnZMVNextDisk)
                        rc = 0
                    Case IDS_UNZIPERROR_49
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGUnZip, EUnZipMessage.EUnZMError_49)
                        rc = 0
                    Case IDS_UNMVFIRSTDISK
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGUnZip, EUnZipMessage.EUnZMMVFirstDisk)
                        rc = 0
                    Case IDS_UNMVDISKOFDISK
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGUnZip, EUnZipMessage.EUnZMVDiskOfDisk)
                        rc = 0
                    Case IDS_UNZIPERROR_50
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGUnZip, EUnZipMessage.EUnZMDiskFull)
                        rc = 0
                    Case IDS_UNMVWIPEERROR, IDS_UNMVBADFIRSTDISK, IDS_DYN_UNRESPONSE, IDS_OVERWRITE
                        'keep the default message
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Same scheme as the unzip handler, using message domain EGBDGZip. p1 codes not listed keep the
    ''' control's text.
    ''' </summary>
    Private Sub dZip_ZipMessageCallback(ByRef MsgID As Integer, ByRef mbType As Integer, ByRef p1 As Integer, ByRef p2 As Integer, ByRef sz1 As String, ByRef sz2 As String, ByRef rc As Integer) Handles dZip.ZipMessageCallback
        Select Case MsgID
            Case MSGID_CHANGE
                Select Case p1
                    Case IDS_DYN_REQUEST
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGZip, EZipMessage.EZMRequest)
                        rc = 0
                    Case IDS_DYN_ERROR
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGZip, EZipMessage.EZMError)
                        rc = 0
                    Case IDS_MVFIRSTDISK
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGZip, EZipMessage.EZMMVFirstDisk)
                        rc = 0
                    Case IDS_ZIPERROR_9
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGZip, EZipMessage.EZMError_9)
                        rc = 0
                    Case IDS_ZIPERROR_3
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGZip, EZipMessage.EZMError_3)
                        rc = 0
                    Case IDS_ZIPERROR_15
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGZip, EZipMessage.EZMError_15)
                        rc = 0
                    ' Both codes map to the same disk prompt text.
                    Case IDS_MVNEXTDISK, IDS_MVDISKOFDISK
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGZip, EZipMessage.EZMDisk)
                        rc = 0
                    Case IDS_ZIPERROR_14
                        sz1 = GGlobal.MMessage.FindMessage(EGBDomain.EGBDGZip, EZipMessage.EZMError_14)
                        rc = 0
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Returns True and sets Comment only when both steps succeed. On failure Comment is left
    ''' untouched. Options left over from an earlier call still apply because nothing is reset here.
    ''' </summary>
    Function GetComment(ByRef FileName As String, ByRef Comment As String) As Boolean
        If dUnZip Is Nothing Then dUnZip = New DUZACTXLib.duzactxctrlClass
        dUnZip.ZipFile = FileName
        dUnZip.ActionDZ = UNZIP_GETCOMMENTSIZE
        ' The size must be set before UNZIP_GETCOMMENT reads the string.
        dUnZip.UnZIPStringSize = dUnZip.ReturnCount
        GetComment = (dUnZip.ErrorCode = 0)
        If GetComment Then
            dUnZip.ActionDZ = UNZIP_GETCOMMENT
            GetComment = (dUnZip.ErrorCode = 0)
        End If
        If GetComment Then
            Comment = dUnZip.ReturnString
        End If
    End Function

    ''' <summary>
    ''' Forwarded ByRef so the caller can rename the item or set rc for the control. Rename
    ''' callbacks are enabled in initZIPCmdStruct.
    ''' </summary>
    Private Sub dZip_ZipRenameCallback(ByRef ItemName As String, ByRef iDate As Integer, ByRef iTime As Integer, ByRef lAttrib As Integer, ByRef OrigItemName As String, ByRef rc As Integer) Handles dZip.ZipRenameCallback
        RaiseEvent ZipRenameCallback(ItemName, iDate, iTime, lAttrib, OrigItemName, rc)
    End Sub

    ''' <summary>
    ''' Forwarded ByRef so the caller's changes to the name and rc reach the unzip control.
    ''' </summary>
    Private Sub dUnZip_UnZipRenameCallback(ByRef ItemName As String, ByRef iDate As Integer, ByRef iTime As Integer, ByRef lAttrib As Integer, ByRef OrigItemName As String, ByRef rc As Integer) Handles dUnZip.UnZipRenameCallback
        RaiseEvent UnZipRenameCallback(ItemName, iDate, iTime, lAttrib, OrigItemName, rc)
    End Sub

End Class
