' Wraps a hardware key reached through haspvb32.dll, and a drive path reached through Windows
' calls. GDongle keeps a four-word header at address 0 of the key's memory: the company code is in
' word 2 and a sale flag is in the top bit of word 3. Every service request and its status check
' go through HaspFct, which turns any failing status into a fatal GBI.Error entry.
' CheckDongleMsgBox retries CheckDongle until it passes or the user cancels. GDrive holds a path
' in Value and caches volume data and disk space until Value is set again; IsAccessible prompts
' for removable media, and PathUNC maps a drive letter to its network name.
Option Strict Off
Option Explicit On

Public Class GDongle
    ''' <summary>
    ''' Service numbers passed as the first argument of hasp; of these, GET_ID_NUM, READ_MEMO_BLOCK
    ''' and WRITE_MEMO_BLOCK are used here.
    ''' </summary>
    Private Enum HaspService
        IS_HASP = 1
        GET_HASP_CODE = 2
        READ_MEMO = 3
        WRITE_MEMO = 4
        GET_HASP_STATUS = 5
        GET_ID_NUM = 6
        HASP_GENERATION = 8
        HASP_NET_STATUS = 9
        READ_MEMO_BLOCK = 50
        WRITE_MEMO_BLOCK = 51
        ENCODE_DATA = 60
        DECODE_DATA = 61
    End Enum

    ''' <summary>
    ''' Codes the key returns in the third result slot of hasp; HaspFct maps each one onto an ELabel
    ''' message.
    ''' </summary>
    Private Enum HaspStatus
        HASP_OK = 0
        HASP_TIMEOUT = -1
        HASP_WRONG_ADDRESS = -2
        HASP_NOT_FOUND = -3
        HASP_WRONG_TYPE = -4
        HASP_ERR_WRITE = -5
        HASP_PARALLEL_BUSY = -6
        HASP_BUFFER_TOO_SMALL = -7
        HASP_OLD_DONGLE = -8
        HASP_INVALID_POINTER = -9
        HASP_REMOTE_TERMINAL1 = -10
        HASP_REMOTE_TERMINAL2 = -11
        HASP_INVALID_PARAMETER = -12
        HASP_OPEN_DRIVER = -100
        HASP_READ_DRIVER = -101
        HASP_CLOSE_DRIVER = -102
        HASP_INVALID_SERVICE = -999
    End Enum

    ''' <summary>
    ''' Message numbers looked up in domain 21 of MMessage; values follow declaration order from 0,
    ''' so inserting a member shifts every later message.
    ''' </summary>
    Private Enum ELabel
        EHASP_DRIVER_NOT_INSTALLED
        EHASP_NOT_FOUND
        EHASP_WRONG_TYPE
        EHASP_TIMEOUT
        EHASP_ERR_WRITE
        EHASP_REMOTE_TERMINAL
        EHASP_PB_DRIVER
        EHASP_OTHER_ERROR
        EWrongCompany
        ENoSale
        ETitlePbDongle
    End Enum

    ''' <summary>
    ''' HaspFct passes its ret1 and ret2 through retcode1 and retcode2 both ways: address and length
    ''' go in for block services, and the ID halves come out for GET_ID_NUM.
    ''' </summary>
    Private Declare Sub hasp Lib "haspvb32.dll" (ByVal Service As Integer, ByVal seed As Integer, ByVal lpt As Integer, ByVal pass1 As Integer, ByVal pass2 As Integer, ByRef retcode1 As Integer, ByRef retcode2 As Integer, ByRef retcode3 As Integer, ByRef retcode4 As Integer)
    ''' <summary>
    ''' The buffer is passed as its first element ByRef, so the DLL works on the array's storage
    ''' from that element on; Length counts Short words.
    ''' </summary>
    Private Declare Sub WriteHaspBlock Lib "haspvb32.dll" (ByVal Service As Integer, ByRef buff As Short, ByVal Length As Integer)
    Private Declare Sub ReadHaspBlock Lib "haspvb32.dll" (ByVal Service As Integer, ByRef buff As Short, ByVal Length As Integer)

    Private Const PASSWD1 As Short = 32513
    Private Const PASSWD2 As Short = 32585
    ''' <summary>
    ''' Size in words of the block ProgramDongle writes; words 4 to 55 are left at zero, so
    ''' programming clears them every time.
    ''' </summary>
    Private Const MEM_SIZE As Short = 56

    'Check Efficiency in the interval
    Public Function CheckDongleMsgBox(ByVal CompanyCode As Short, ByVal bWithSale As Boolean, Optional ByVal TestPeriod As Short = 0) As Boolean
        Static gstartTest As Date
        Dim ErrMess As String


        ' Static locals are kept per instance and start at Date.MinValue, so the first call with a
        ' TestPeriod always checks the key; only a check that passed starts the period, and calls
        ' less than TestPeriod seconds after it return True without touching the key.
        If (TestPeriod = 0 Or (TestPeriod > 0 And DateDiff(DateInterval.Second, gstartTest, Now) >= TestPeriod)) Then
            ' The key is checked below.
        Else
            CheckDongleMsgBox = True
            Exit Function
        End If

        ' After each failure the reason is shown and the user is asked again; any answer other
        ' than Cancel retries the key.
        Do
            If CheckDongle(CompanyCode, bWithSale) Then
                gstartTest = Now
                CheckDongleMsgBox = True
                Exit Function
            End If

            ' The message comes from whatever CheckDongle or HaspFct last recorded; a non-empty
            ' Info is appended, e.g. message "X" with Info "-3" shows "X (-3)".
            ErrMess = GBI.Error.Message.Message
            If GBI.Error.Info <> "" Then ErrMess = ErrMess & " (" & GBI.Error.Info & ")"
        Loop While (MsgBox(ErrMess, MsgBoxStyle.YesNo Or MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, MMessage.FindMessage(21, ELabel.ETitlePbDongle)) <> MsgBoxResult.Cancel)

        ' Reached only after Cancel; gstartTest is left unchanged, so the next call checks the key
        ' again.
        CheckDongleMsgBox = False
    End Function

    ''' <summary>
    ''' True only when the header is read, its company word equals CompanyCode and, if bWithSale,
    ''' the sale bit is set; when ReadDongle fails the result stays False and the error recorded by
    ''' HaspFct stands.
    ''' </summary>
    Public Function CheckDongle(ByVal CompanyCode As Short, ByVal bWithSale As Boolean) As Boolean
        Dim CompanyDongle As Short, SaleDongle As Boolean

        If ReadDongle(CompanyDongle, SaleDongle) Then
            If CompanyDongle <> CompanyCode Then
                CheckDongle = False
                GBI.Error.Init(MMessage, 21, ELabel.EWrongCompany, GDeclaration.EErrorLevel.EELFATAL, "GDongle", "CheckDongle", CStr(CompanyDongle))
            ElseIf (bWithSale And Not SaleDongle) Then
                CheckDongle = False
                GBI.Error.Init(MMessage, 21, ELabel.ENoSale, GDeclaration.EErrorLevel.EELFATAL, "GDongle", "CheckDongle")
            Else
                CheckDongle = True
            End If
        End If
    End Function

    Public Function GetDongleId(ByRef DongleID As Double) As Boolean
        Dim nRet1 As Integer, nRet2 As Integer


        ' DongleID is written even when this call fails, so callers should test the return value
        ' first.
        GetDongleId = HaspFct(HaspService.GET_ID_NUM, nRet1, nRet2)
        ' The ID comes back as two halves combined as high * 65536 + low; e.g. nRet2 = 2 and nRet1
        ' = 5 give 131077, and Double holds products beyond the Integer range.
        DongleID = (nRet2 * 65536#) + nRet1
    End Function

    Public Function ReadDongle(ByRef CompanyCode As Short, ByRef bWithSale As Boolean) As Boolean
        Dim buff(3) As Short

        ' Reads only words 0 to 3; the outputs are left untouched when the read fails.
        ReadDongle = ReadBlock(0, buff)
        If ReadDongle Then
            CompanyCode = buff(2)
            ' &H8000 is the sign bit of a Short, so the And is -32768 (True) when the bit is set
            ' and 0 (False) otherwise, whatever the other bits hold.
            bWithSale = (buff(3) And &H8000S)
        End If
    End Function

    Public Function ProgramDongle(ByVal CompanyCode As Short, ByVal bWithSale As Boolean) As Boolean
        Dim buff(MEM_SIZE - 1) As Short

        buff(0) = 0
        buff(1) = 0
        buff(2) = CompanyCode
        ' IIf returns Object; with Option Strict Off it is converted back to Short.
        buff(3) = IIf(bWithSale, &H8000S, 0)
        ProgramDongle = WriteBlock(0, buff)
    End Function

    ''' <summary>
    ''' Asks the key for Length words from StartAddress, and copies them into buff only when that
    ''' request succeeds; Length comes from the bounds, e.g. buff(3) gives 4.
    ''' </summary>
    Private Function ReadBlock(ByVal StartAddress As Integer, ByRef buff() As Short) As Boolean
        Dim Length As Integer

        Length = (UBound(buff) - LBound(buff)) + 1
        If HaspFct(HaspService.READ_MEMO_BLOCK, StartAddress, Length) Then
            ReadHaspBlock(&H32, buff(LBound(buff)), Length)
            ReadBlock = True
        End If
    End Function

    ''' <summary>
    ''' Unlike ReadBlock, the words are handed to the DLL first and the WRITE_MEMO_BLOCK request is
    ''' made afterwards; only that request's status decides the result.
    ''' </summary>
    Private Function WriteBlock(ByVal StartAddress As Integer, ByRef buff() As Short) As Boolean
        Dim Length As Integer

        Length = (UBound(buff) - LBound(buff)) + 1
        WriteHaspBlock(&H33, buff(LBound(buff)), Length)
        WriteBlock = HaspFct(HaspService.WRITE_MEMO_BLOCK, StartAddress, Length)
    End Function

    ''' <summary>
    ''' Calls hasp with the fixed passwords and port 0; any status other than HASP_OK picks a
    ''' message label and records a fatal error, with the status number as text.
    ''' </summary>
    Private Function HaspFct(ByVal nService As HaspService, ByRef ret1 As Integer, ByRef ret2 As Integer) As Boolean
        Dim haspRet As HaspStatus, ret3 As Integer, ret4 As Short

        hasp(nService, 0, 0, PASSWD1, PASSWD2, ret1, ret2, haspRet, ret3)
        If haspRet <> HaspStatus.HASP_OK Then
            HaspFct = False

            Select Case haspRet
                Case HaspStatus.HASP_OPEN_DRIVER
                    ret4 = ELabel.EHASP_DRIVER_NOT_INSTALLED

                Case HaspStatus.HASP_NOT_FOUND
                    ret4 = ELabel.EHASP_NOT_FOUND

                Case HaspStatus.HASP_WRONG_TYPE
                    ret4 = ELabel.EHASP_WRONG_TYPE

                Case HaspStatus.HASP_TIMEOUT
                    ret4 = ELabel.EHASP_TIMEOUT

                Case HaspStatus.HASP_ERR_WRITE
                    ret4 = ELabel.EHASP_ERR_WRITE

                ' Both remote-terminal codes share one message, and two driver failures share
                ' EHASP_PB_DRIVER; codes not listed, such as HASP_WRONG_ADDRESS, fall to
                ' EHASP_OTHER_ERROR.
                Case HaspStatus.HASP_REMOTE_TERMINAL1, HaspStatus.HASP_REMOTE_TERMINAL2
                    ret4 = ELabel.EHASP_REMOTE_TERMINAL

                Case HaspStatus.HASP_CLOSE_DRIVER, HaspStatus.HASP_READ_DRIVER
                    ret4 = ELabel.EHASP_PB_DRIVER

                Case Else
                    ret4 = ELabel.EHASP_OTHER_ERROR
            End Select

            GBI.Error.Init(MMessage, 21, ret4, GDeclaration.EErrorLevel.EELFATAL, "GDongle", "Hasp", CStr(haspRet))
        Else
            HaspFct = True
        End If
    End Function
End Class

Public Class GDrive

    ''' <summary>
    ''' String fields are Integer pointers into the buffer the system fills; PathUNC reads them
    ''' through lstrlen and lstrcpy, and each entry is eight 4-byte fields.
    ''' </summary>
    Private Structure NETRESOURCE
        Public dwScope As Integer
        Public dwType As Integer
        Public dwDisplayType As Integer
        Public dwUsage As Integer
        Public lpLocalName As Integer
        Public lpRemoteName As Integer
        Public lpComment As Integer
        Public lpProvider As Integer
    End Structure

    Private Declare Function WNetOpenEnum Lib "mpr.dll" Alias "WNetOpenEnumA" (ByVal dwScope As Integer, ByVal dwType As Integer, ByVal dwUsage As Integer, ByRef lpNetResource As Integer, ByRef lphEnum As Integer) As Integer
    Private Declare Function WNetEnumResource Lib "mpr.dll" Alias "WNetEnumResourceA" (ByVal hEnum As Integer, ByRef lpcCount As Integer, ByVal lpBuffer As IntPtr, ByRef lpBufferSize As Integer) As Integer
    Private Declare Function WNetCloseEnum Lib "mpr.dll" (ByVal hEnum As Integer) As Integer
    Private Declare Function lstrlen Lib "kernel32" Alias "lstrlenA" (ByVal lpString As Integer) As Integer
    ''' <summary>
    ''' A ByVal String in a Declare is marshaled as a writable ANSI buffer and copied back, so a
    ''' Space-filled string receives the characters.
    ''' </summary>
    Private Declare Function lstrcpy Lib "kernel32" Alias "lstrcpyA" (ByVal lpString1 As String, ByVal lpString2 As Integer) As Integer

    ''' <summary>
    ''' Message numbers in domain EGBDGDrive; as with ELabel, declaration order sets each value.
    ''' </summary>
    Private Enum Errors
        EmsgInsertDiskTitle
        EmsgInsertDisk
        EmsgDriveWriteProtected
        EmsgDriveNotReady
        EmsgCanceled
    End Enum

    Private mvarValue As String
    ''' <summary>
    ''' infoUpdated guards the volume name and serial; spaceUpdated guards the byte counts; setting
    ''' Value clears both.
    ''' </summary>
    Private infoUpdated As Boolean
    Private mvarVolumeName As String
    Private mvarSerialNumber As String
    Private spaceUpdated As Boolean
    Private mvarBytesFree As Long
    Private mvarSize As Long


    Private Const RESOURCETYPE_ANY As Short = 0 '&H0
    Private Const RESOURCE_CONNECTED As Short = 1 '&H1


    Public Sub New()
    End Sub

    Public Sub New(ByVal value As String)
        Me.Value = value
    End Sub

    ''' <summary>
    ''' Setting Value, even to the same text, drops both caches, so the next query reads the drive
    ''' again.
    ''' </summary>
    Public Property Value() As String
        Get
            Return Me.mvarValue
        End Get
        Set(ByVal Value As String)
            mvarValue = Value
            infoUpdated = False
            spaceUpdated = False
        End Set
    End Property

    Public Function VolumeName() As String
        Dim sValue As New GBString()


        ' Volume data is read once per Value; the padding left by the fixed-size buffer is then
        ' trimmed away.
        If Not infoUpdated Then GetVolumeInfo()

        With sValue
            .Value = Trim(mvarVolumeName)
            .TrimChar(Chr(0))

            VolumeName = .Value
        End With
    End Function

    Public Function SerialNumber() As String
        Dim sValue As New GBString()


        If Not infoUpdated Then GetVolumeInfo()

        With sValue
            .Value = Trim(mvarSerialNumber)
            .TrimChar(Chr(0))

            SerialNumber = .Value
        End With
    End Function

    Private Function GetVolumeInfo()
        Dim nVol As Integer, nRet As Integer, sysNameBuff As String

        ' Fixed buffers of 15 and 32 characters receive the volume and file-system names; nRet
        ' receives two outputs and is never read.
        mvarVolumeName = Space(15)

        sysNameBuff = Space(32)

        GetVolumeInformation(mvarValue, mvarVolumeName, Len(mvarVolumeName), nVol, nRet, nRet, sysNameBuff, Len(sysNameBuff))

        'Take Hex encoding
        mvarSerialNumber = Right$((New String("0", 8)) & Hex(nVol), 8)

        'Insert a dash after the 4th position
        mvarSerialNumber = Left(mvarSerialNumber, 4) & "-" & _
            Right(mvarSerialNumber, 4)

        mvarVolumeName = Trim(mvarVolumeName)

        infoUpdated = True
    End Function

    Public Function DriveType() As GDeclaration.EDriveType
        Dim drive As String

        ' Call the Drive Type API to see if the drive's
        ' DRIVE_RAMDISK using GetDriveType in KERNEL.DLL

        On Error GoTo ErrHandler

        drive = Value
        DriveType = GetDriveType(drive)
        ' Assigning Value back clears both caches, so a later VolumeName or BytesFree call queries
        ' the drive again.
        Value = drive
        Exit Function

ErrHandler:
        ' Any error while asking for the type gives UNDETERMINED rather than raising.
        DriveType = GDeclaration.EDriveType.UNDETERMINED
    End Function

    Public Function IsRemote() As Boolean
        Dim remote As Boolean

        ' Paths starting with "\\", e.g. "\\srv\share", count as remote without asking for the
        ' drive type.
        remote = (Left(Value, 2) = "\\")
        If Not remote Then remote = (DriveType() = GDeclaration.EDriveType.remote)

        IsRemote = remote
    End Function

    Public Function BytesFree() As Long
        If Not spaceUpdated Then GetDiskSpace()

        BytesFree = mvarBytesFree
    End Function

    Public Function Size() As Long
        If Not spaceUpdated Then GetDiskSpace()

        Size = mvarSize
    End Function

    Public Function BytesUsed() As Long
        ' Both values come from the same cached query unless Value changes in between.
        BytesUsed = Size() - BytesFree()
    End Function

    ''' <summary>
    ''' Sets spaceUpdated whatever the call returns; IsAccessible reads a Size of 0 as no disk
    ''' present.
    ''' </summary>
    Private Sub GetDiskSpace()
        Dim SectorsPerCluster, BytesPerSector, FreeClusters, TotalClusters As Integer

        Call GetDiskFreeSpace(mvarValue, _
            SectorsPerCluster, _
            BytesPerSector, _
            FreeClusters, _
            TotalClusters)

        ' The first product is an Integer, and it is widened once it meets the Long field: e.g.
        ' 512 * 8 = 4096, then * 1,000,000 clusters gives 4,096,000,000.
        mvarBytesFree = (BytesPerSector * SectorsPerCluster)
        mvarBytesFree = (mvarBytesFree * FreeClusters)

        mvarSize = (BytesPerSector * SectorsPerCluster)
        mvarSize = (mvarSize * TotalClusters)

        spaceUpdated = True
    End Sub

    Function GetTempFile() As String
        Dim dir As New GDirectory()

        dir.Root = Value

        ' The file name comes from a GDirectory rooted at this drive's Value.
        GetTempFile = dir.GetTempFile()
    End Function

    Function IsWriteProtected() As Boolean
        Dim tempFile As String

        tempFile = GetTempFile()

        If Not String.IsNullOrEmpty(tempFile) Then

            ' Creating and deleting a real file is the test; an exception at any step, or an empty
            ' name, counts as write-protected.
            Try ' Creation of the file 
                Dim sw As New System.IO.StreamWriter(tempFile, False)
                sw.Close()
                Kill(tempFile)

                Return False
            Catch ex As Exception
                Return True
            End Try

        Else
            'Write Access Denied
            Return True

        End If

    End Function

    ''' <summary>
    ''' Only removable drives are tested; other types return True, set no error and leave canceled
    ''' untouched.
    ''' </summary>
    Function IsAccessible(Optional ByRef testWriteAccess As Boolean = False, Optional ByRef alwaysAskDisk As Boolean = True, Optional ByRef canceled As Boolean = False) As Boolean
        Dim bRet As Boolean, r As Short


        bRet = True
        If DriveType() = GDeclaration.EDriveType.REMOVABLE Then
            If alwaysAskDisk Then
                ' Without this prompt r stays 0, so canceled ends False unless the retry prompt
                ' below is cancelled.
                r = MsgBox(MMessage.FindMessage(EGBDomain.EGBDGDrive, Errors.EmsgInsertDisk) & " " & UCase(Left(mvarValue, 1)), MsgBoxStyle.OkCancel, MMessage.FindMessage(EGBDomain.EGBDGDrive, Errors.EmsgInsertDiskTitle))
                bRet = (r <> MsgBoxResult.Cancel)
            End If

            If bRet Then
                Do
                    ' Calls GetDiskSpace directly, bypassing the cache, so each retry reads the
                    ' drive afresh.
                    GetDiskSpace()
                    bRet = (mvarSize <> 0)
                    If Not bRet Then r = MsgBox(MMessage.FindMessage(EGBDomain.EGBDGDrive, Errors.EmsgInsertDisk) & " " & UCase(Left(mvarValue, 1)), MsgBoxStyle.RetryCancel, MMessage.FindMessage(EGBDomain.EGBDGDrive, Errors.EmsgInsertDiskTitle))
                Loop Until (r = MsgBoxResult.Cancel) Or bRet
            End If

            canceled = (r = MsgBoxResult.Cancel)

            If bRet And testWriteAccess Then
                bRet = Not IsWriteProtected()
                If Not bRet Then
                    GBI.Error.Init(MMessage, EGBDomain.EGBDGDrive, Errors.EmsgDriveWriteProtected, GDeclaration.EErrorLevel.EELWarning, "GDrive", "IsAccessible")
                    GBI.Error.Info = mvarValue
                    IsAccessible = False
                    Exit Function
                End If
            End If
        End If

        ' A cancel is recorded as EmsgCanceled; any other failure is recorded as not ready, with
        ' the path in Info.
        If Not bRet Then
            If canceled Then
                GBI.Error.Init(MMessage, EGBDomain.EGBDGDrive, Errors.EmsgCanceled, GDeclaration.EErrorLevel.EELWarning, "GDrive", "IsAccessible")
            Else
                GBI.Error.Init(MMessage, EGBDomain.EGBDGDrive, Errors.EmsgDriveNotReady, GDeclaration.EErrorLevel.EELWarning, "GDrive", "IsAccessible")
                GBI.Error.Info = mvarValue
            End If
        End If

        IsAccessible = bRet
    End Function

    'Convert drive in UNC path
    Function PathUNC() As String
        Dim tBuff() As NETRESOURCE
        Dim nBuff As Integer, hEnum As Integer, Result As Integer, i As Integer, buffEntries As Integer, posit As Integer
        Dim lpString As Integer, drive As String, unc As String

        ' Implementation for Windows NT
        ' **** obsolete for Windows 95 ******

        ReDim tBuff(1023)
        ' Enumerates connected network resources of any type.
        Result = WNetOpenEnum(RESOURCE_CONNECTED, RESOURCETYPE_ANY, 0, 0, hEnum)
        ' Pinned and passed by address, so the system fills the whole array in place and the names
        ' it writes into it stay where the pointers say until the handle is freed.
        Dim hBuff As Runtime.InteropServices.GCHandle = Runtime.InteropServices.GCHandle.Alloc(tBuff, Runtime.InteropServices.GCHandleType.Pinned)

        PathUNC = ""

        If Result = 0 And hEnum Then
            nBuff = 1024
            ' Buffer size in bytes: the length of one entry times the 1024 entries of tBuff.
            buffEntries = Len(tBuff(0)) * 1024

            ' nBuff goes in as the entry limit and comes back as the count filled; only the
            ' entries from this single call are searched.
            If WNetEnumResource(hEnum, nBuff, hBuff.AddrOfPinnedObject(), buffEntries) = 0 Then
                For i = 0 To nBuff - 1
                    drive = ""
                    If tBuff(i).lpLocalName Then
                        lpString = tBuff(i).lpLocalName
                        ' One extra character makes room for the terminator lstrcpy writes, and it
                        ' is cut off again below; e.g. "Z:" has length 2, a buffer of 3, and ends
                        ' as "Z:".
                        drive = Space(lstrlen(lpString) + 1)
                        lpString = tBuff(i).lpLocalName
                        posit = lstrcpy(drive, lpString)
                    End If
                    If Len(drive) Then drive = Left(drive, Len(drive) - 1)

                    ' Case-insensitive match on the first letter of Value plus a colon, e.g. Value
                    ' "z:\data" matches "Z:"; the first match wins.
                    If UCase(drive) = UCase(Left(mvarValue, 1) & ":") Then
                        unc = ""
                        If tBuff(i).lpRemoteName Then
                            lpString = tBuff(i).lpRemoteName
                            unc = Space(lstrlen(lpString) + 1)
                            lpString = tBuff(i).lpRemoteName
                            posit = lstrcpy(unc, lpString)
                        End If

                        If Len(unc) Then unc = Left(unc, Len(unc) - 1)
                        PathUNC = unc
                        Exit For
                    End If

                Next
            End If
        End If

        ' Reached on every path after the names are copied out; the result stays "" when nothing
        ' matched.
        Result = WNetCloseEnum(hEnum)
        hBuff.Free()
    End Function
End Class
