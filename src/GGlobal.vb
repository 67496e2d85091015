' Collects program-wide state and Win32 bindings in one module: two startup fields, shared
' GMMessage and GMCopy instances, a trace object for the DB source, and Declare statements for
' INI, volume, disk, HTML Help, registry and file-version calls. Most of the rest is numeric
' constants for archive actions, flag bits, message IDs, result codes and string IDs that callers
' pass to, or compare with, external routines. Because module members are shared, every part of
' the program sees the same InitOK, GBI, MMessage, MCopy and _DBTrace. Option Strict Off permits
' implicit narrowing and late binding here.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility
Imports VB = Microsoft.VisualBasic
Module GGlobal
    ''' <summary>
    ''' Starts False and changes only when some caller assigns it.
    ''' </summary>
    Public InitOK As Boolean
    ''' <summary>
    ''' Holds Nothing until assigned, so code that uses it depends on that assignment having
    ''' happened first.
    ''' </summary>
    Public GBI As GGBasic

    '**************************   API GLOBALS   ***************
    Public Structure MEMORYSTATUS
        ''' <summary>
        ''' Eight 32-bit Integers in the Win32 MEMORYSTATUS order; order and types must not change,
        ''' because the native side fills the structure by byte offset. By Win32 convention dwLength
        ''' holds the structure size, 8 × 4 = 32 bytes, set by the caller before the call.
        ''' </summary>
        Dim dwLength As Integer
        Dim dwMemoryLoad As Integer
        Dim dwTotalPhys As Integer
        Dim dwAvailPhys As Integer
        Dim dwTotalPageFile As Integer
        Dim dwAvailPageFile As Integer
        Dim dwTotalVirtual As Integer
        Dim dwAvailVirtual As Integer
    End Structure

    ''' <summary>
    ''' Declared Unicode with the W alias, unlike the ANSI declarations around it, so strings cross
    ''' as UTF-16. Section names come back separated by null characters and ended by a double null.
    ''' The return is the characters copied without the last null, or nSize minus 2 when the buffer
    ''' is too small, so callers split the result on Chr(0).
    ''' </summary>
    Declare Unicode Function GetPrivateProfileSectionNames Lib "kernel32" Alias "GetPrivateProfileSectionNamesW" (ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' Name buffers must be preallocated strings of the stated sizes; serial number, maximum
    ''' component length and file-system flags come back through the ByRef Integers, and a nonzero
    ''' return means success.
    ''' </summary>
    Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer
    ''' <summary>
    ''' Free bytes are sectors per cluster × bytes per sector × free clusters; with 8, 512 and
    ''' 1,000,000 that is 4,096,000,000, above Integer.MaxValue (2,147,483,647), so the product
    ''' overflows Integer arithmetic and needs Long.
    ''' </summary>
    Declare Function GetDiskFreeSpace Lib "kernel32" Alias "GetDiskFreeSpaceA" (ByVal lpRootPathName As String, ByRef lpSectorsPerCluster As Integer, ByRef lpBytesPerSector As Integer, ByRef lpNumberOfFreeClusters As Integer, ByRef lpTotalNumberOfClusters As Integer) As Integer

    ''' <summary>
    ''' Command codes for the uCommand argument of HtmlHelp, matching the values of the HTML Help
    ''' API.
    ''' </summary>
    Public Const HH_DISPLAY_TOPIC As Short = 0
    Public Const HH_SET_WIN_TYPE As Short = 4
    Public Const HH_GET_WIN_TYPE As Short = 5
    Public Const HH_GET_WIN_HANDLE As Short = 6
    Public Const HH_DISPLAY_TEXT_POPUP As Short = 14
    Public Const HH_HELP_CONTEXT As Short = 15
    Public Const HH_TP_HELP_CONTEXTMENU As Short = 16
    Public Const HH_TP_HELP_WM_HELP As Short = 17
    ''' <summary>
    ''' dwData is an Integer here, which suits commands such as HH_HELP_CONTEXT whose data is a
    ''' numeric context ID.
    ''' </summary>
    Declare Function HtmlHelp Lib "hhctrl.ocx" Alias "HtmlHelpA" (ByVal hwndCaller As Integer, ByVal pszFile As String, ByVal uCommand As Integer, ByVal dwData As Integer) As Integer

    ''' <summary>
    ''' Same HtmlHelpA entry point as HtmlHelp, but dwData is a String so a topic path can be
    ''' passed, as HH_DISPLAY_TOPIC accepts.
    ''' </summary>
    Declare Function htmlHelpTopic Lib "hhctrl.ocx" Alias "HtmlHelpA" (ByVal Hwnd As Integer, ByVal lpHelpFile As String, ByVal wCommand As Integer, ByVal dwData As String) As Integer
    ''' <summary>
    ''' Returns the length written into lpBuffer without the terminating null, 0 on failure, or the
    ''' size needed when nBufferLength is too small, so a return larger than the buffer means
    ''' lpBuffer holds no usable path.
    ''' </summary>
    Declare Function GetTempDirectory Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer

    'Registry call definitions




    Declare Function GetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Integer

    ''' <summary>
    ''' Access-right bits for samDesired in RegOpenKeyEx; they combine with Or, e.g. KEY_QUERY_VALUE
    ''' Or KEY_SET_VALUE = 3.
    ''' </summary>
    Public Const KEY_SET_VALUE As Short = 2
    Public Const KEY_ENUMERATE_SUB_KEYS As Short = 8
    Public Const KEY_QUERY_VALUE As Short = 1
    ''' <summary>
    ''' Value-type codes read back through lpType and passed as dwType; REG_DWORD_LITTLE_ENDIAN
    ''' equals REG_DWORD (4), so a test on the type code cannot tell them apart.
    ''' </summary>
    Public Const REG_NONE As Short = 0
    Public Const REG_SZ As Short = 1
    Public Const REG_EXPAND_SZ As Short = 2
    Public Const REG_BINARY As Short = 3
    Public Const REG_DWORD As Short = 4
    Public Const REG_DWORD_LITTLE_ENDIAN As Short = 4
    Public Const REG_DWORD_BIG_ENDIAN As Short = 5
    Public Const REG_LINK As Short = 6
    Public Const REG_MULTI_SZ As Short = 7

    ''' <summary>
    ''' Each registry call returns 0 on success and a Win32 error code otherwise; a handle returned
    ''' through phkResult by RegCreateKey or RegOpenKeyEx stays open until passed to RegCloseKey.
    ''' </summary>
    Declare Function RegCreateKey Lib "advapi32.dll" Alias "RegCreateKeyA" (ByVal Hkey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
    Declare Function RegDeleteKey Lib "advapi32.dll" Alias "RegDeleteKeyA" (ByVal Hkey As Integer, ByVal lpSubKey As String) As Integer
    Declare Function RegDeleteValue Lib "advapi32.dll" Alias "RegDeleteValueA" (ByVal Hkey As Integer, ByVal lpSubKey As String) As Integer
    ''' <summary>
    ''' Integer overload for REG_DWORD data; lpcbData goes in as the buffer size in bytes (4) and
    ''' comes back as the bytes written.
    ''' </summary>
    Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal Hkey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer
    ''' <summary>
    ''' String overload of the same entry point; lpData must be preallocated to lpcbData bytes, and
    ''' the returned count for string data includes the terminating null.
    ''' </summary>
    Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal Hkey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByVal lpData As String, ByRef lpcbData As Integer) As Integer


    ''' <summary>
    ''' Integer overload for writing a REG_DWORD, where cbData is 4.
    ''' </summary>
    Declare Function RegSetValueEx Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal Hkey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpData As Integer, ByVal cbData As Integer) As Integer
    ''' <summary>
    ''' String overload; for REG_SZ, cbData is normally the length plus one so the terminating null
    ''' is stored, e.g. 5 for "ABCD".
    ''' </summary>
    Declare Function RegSetValueEx Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal Hkey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpData As String, ByVal cbData As Integer) As Integer

    ''' <summary>
    ''' ulOptions is reserved and passed as 0; samDesired takes the KEY_ bits above.
    ''' </summary>
    Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal Hkey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    ''' <summary>
    ''' No Alias is needed because RegCloseKey has no ANSI and Unicode variants.
    ''' </summary>
    Declare Function RegCloseKey Lib "advapi32.dll" (ByVal Hkey As Integer) As Integer


    '
    ' Flag parameter for mszOpen...
    Public Const ATTR_ENCRYPT As Short = &H8000s
    ''' <summary>
    ''' Typed Integer because &amp;H10000 does not fit in a Short. By contrast ATTR_ENCRYPT's
    ''' &amp;H8000S is the Short value -32768, which widens to &amp;HFFFF8000, not &amp;H8000, when
    ''' placed in an Integer.
    ''' </summary>
    Public Const ATTR_LFNAME As Integer = &H10000  ' used internally only ever
    '
    'Flag parameter for the mvFirst member of VerInfoStruct...
    Public Const MV_FORMAT As Short = 1
    ''' <summary>
    ''' Each MV_ value is a single bit ORed into one Short, e.g. MV_FORMAT Or MV_SUBDIR = 513; Int16
    ''' is the same type as Short, and MV_USEMULTI occupies the sign bit, so it reads as -32768.
    ''' </summary>
    Public Const MV_LOWDENSE As Short = 2
    Public Const MV_WIPE As Int16 = 256S
    Public Const MV_SUBDIR As Short = 512
    Public Const MV_SYSHIDE As Short = 1024
    Public Const MV_CDFIRST As Short = 4096
    Public Const MV_USEMULTI As Int16 = &H8000S
    '
    Public Const ZSO_RELATIVEPATHFLAG As Short = 1
    ' Flag parameters for mszEvent...
    Public Const ZSO_MINORCANCEL As Short = 2
    ''' <summary>
    ''' Each ZSO_ value is a distinct bit from 1 to 128, so options combine with Or and are tested
    ''' with And, e.g. ZSO_MINORCANCEL Or ZSO_SKIPLOCKEDFILES = 66.
    ''' </summary>
    Public Const ZSO_EXTERNALPROG As Short = 4
    Public Const ZSO_EXTPROGCANCEL As Short = 8
    Public Const ZSO_IGNORELONGNAMES As Short = 16
    Public Const ZSO_MANGLELONGNAMES As Short = 32
    Public Const ZSO_SKIPLOCKEDFILES As Short = 64
    Public Const ZSO_FORCEREMOVEABLE As Short = 128
    '
    ' Flag parameters for muwOverwriteFlag & muwFreshenFlag...
    Public Const USO_OVERWRITE_RO As Short = 1
    ''' <summary>
    ''' USO_ bits share values with the matching ZSO_ options but have no 64 bit; e.g.
    ''' USO_OVERWRITE_RO Or USO_IGNORELONGNAMES = 17.
    ''' </summary>
    Public Const USO_MINORCANCEL As Short = 2
    Public Const USO_EXTERNALPROG As Short = 4
    Public Const USO_EXTPROGCANCEL As Short = 8
    Public Const USO_IGNORELONGNAMES As Short = 16
    Public Const USO_MANGLELONGNAMES As Short = 32
    Public Const USO_FORCEREMOVEABLE As Short = 128
    '
    '
    ' Values for msgid parameter in 'msgfunc' for messages...
    Public Const MSGID_DISK As Short = 0
    Public Const MSGID_DISKOFDISK As Short = 1
    Public Const MSGID_ZOPEN As Short = 2
    Public Const MSGID_ZREAD As Short = 3
    Public Const MSGID_ZWRITE As Short = 4
    Public Const MSGID_NOREMOVE As Short = 5
    Public Const MSGID_SAMEVOL As Short = 6
    Public Const MSGID_ZFORMAT As Short = 7
    Public Const MSGID_OVERWRT As Short = 8
    Public Const MSGID_CODEERR As Short = 9
    Public Const MSGID_MVBADFIRSTDISK As Short = 10
    ' Values for msgtype in 'msgfunc' for messages...
    Public Const MSGID_ERROR As Short = 11
    Public Const MSGID_WARN As Short = 12
    Public Const MSGID_CHANGE As Short = 13

    ''' <summary>
    ''' NO_ACTION (0) sits below both the UNZIP_ codes 1 through 9 and the ZIP_ codes 1 through 5;
    ''' the two families reuse the same numbers, so a value only has meaning alongside the call it
    ''' is passed to.
    ''' </summary>
    Public Const NO_ACTION As Short = 0
    Public Const UNZIP_COUNTALLZIPMEMBERS As Short = 1
    Public Const UNZIP_GETNEXTZIPINFO As Short = 2
    Public Const UNZIP_COUNTNAMEDZIPMEMBERS As Short = 3
    Public Const UNZIP_GETNEXTNAMEDZIPINFO As Short = 4
    Public Const UNZIP_GETCOMMENTSIZE As Short = 5
    Public Const UNZIP_GETCOMMENT As Short = 6
    Public Const UNZIP_GETINDEXEDZIPINFO As Short = 7
    Public Const UNZIP_EXTRACT As Short = 8
    Public Const UNZIP_FILETOMEM As Short = 9
    ''' <summary>
    ''' UE_ codes are sparse: 0, 2 to 5, 9, 11, 25, 28, 29, 39, 41, 42 and 46 to 50. They overlap
    ''' the ZE_ codes, for instance 11 is both UE_BORED and ZE_READ, so a code must be read against
    ''' the routine that returned it.
    ''' </summary>
    Public Const UE_OK As Short = 0
    Public Const UE_EOF As Short = 2
    Public Const UE_STRUCT As Short = 3
    Public Const UE_MEM1 As Short = 4
    Public Const UE_MEM2 As Short = 5
    Public Const UE_NOFILE As Short = 9
    Public Const UE_BORED As Short = 11
    Public Const UE_INDEX As Short = 25
    Public Const UE_OUTPUT As Short = 28
    Public Const UE_OPEN As Short = 29
    Public Const UE_BADCRC As Short = 39
    Public Const UE_ENCRYPT As Short = 41
    Public Const UE_UNKNOWN As Short = 42
    Public Const UE_NOVOL As Short = 46
    Public Const UE_CMDERR As Short = 47
    Public Const UE_CANCEL As Short = 48
    Public Const UE_SKIP As Short = 49
    Public Const UE_DISKFULL As Short = 50
    Public Const ZIP_FRESHEN As Short = 1
    Public Const ZIP_DELETE As Short = 2
    Public Const ZIP_UPDATE As Short = 3
    Public Const ZIP_ADD As Short = 4
    Public Const ZIP_MEMTOFILE As Short = 5
    ''' <summary>
    ''' ZE_MISS is the only negative code; the rest are 0 and 2 through 21.
    ''' </summary>
    Public Const ZE_MISS As Short = -1
    Public Const ZE_OK As Short = 0
    Public Const ZE_EOF As Short = 2
    Public Const ZE_FORM As Short = 3
    Public Const ZE_MEM As Short = 4
    Public Const ZE_LOGIC As Short = 5
    Public Const ZE_BIG As Short = 6
    Public Const ZE_NOTE As Short = 7
    Public Const ZE_TEST As Short = 8
    Public Const ZE_ABORT As Short = 9
    Public Const ZE_TEMP As Short = 10
    Public Const ZE_READ As Short = 11
    Public Const ZE_NONE As Short = 12
    Public Const ZE_NAME As Short = 13
    Public Const ZE_WRITE As Short = 14
    Public Const ZE_CREAT As Short = 15
    Public Const ZE_PARMS As Short = 16
    Public Const ZE_INCOMPLETE As Short = 17
    Public Const ZE_OPEN As Short = 18
    Public Const ZE_MEDIA As Short = 19
    Public Const ZE_MVPARMS As Short = 20
    Public Const ZE_MVUSAGE As Short = 21
    ''' <summary>
    ''' IDS_DYN_REQUEST and IDS_DYN_ERROR (106, 107) have the same values as IDS_NOUCS and
    ''' IDS_NOITEMS below, so a bare number cannot tell those names apart.
    ''' </summary>
    Public Const IDS_DYN_REQUEST As Short = 106
    Public Const IDS_DYN_ERROR As Short = 107
    ''' <summary>
    ''' These IDs run 512 to 517 with 515 absent from the set.
    ''' </summary>
    Public Const IDS_MVFIRSTDISK As Short = 512
    Public Const IDS_MVNEXTDISK As Short = 513
    Public Const IDS_MVDISKOFDISK As Short = 514
    Public Const IDS_MVBADFIRSTDISK As Short = 516
    Public Const IDS_MVLASTDISK As Short = 517
    Public Const DYNAZIP_DEFAULT_MSGBOX As Short = 0
    ''' <summary>
    ''' IDS_ZIPERROR_n equals 256 plus n, lining up with the ZE_ code of the same number: ZE_ABORT
    ''' (9) pairs with 265 and ZE_OPEN (18) with 274. Only 3, 9, 11, 14, 15 and 18 have entries,
    ''' with 3 defined further down.
    ''' </summary>
    Public Const IDS_ZIPERROR_9 As Short = 265
    Public Const IDS_ZIPERROR_11 As Short = 267
    Public Const IDS_ZIPERROR_14 As Short = 270
    Public Const IDS_ZIPERROR_15 As Short = 271
    Public Const IDS_ZIPERROR_18 As Short = 274
    ''' <summary>
    ''' These IDs start at 2 and so share numbers with unrelated constants above, e.g.
    ''' IDS_UNMVFIRSTDISK and UNZIP_GETNEXTZIPINFO are both 2.
    ''' </summary>
    Public Const IDS_UNMVFIRSTDISK As Short = 2
    Public Const IDS_UNMVNEXTDISK As Short = 3
    Public Const IDS_UNMVDISKOFDISK As Short = 4
    Public Const IDS_UNMVWIPEERROR As Short = 5
    Public Const IDS_UNMVBADFIRSTDISK As Short = 6
    Public Const IDS_UNMVLASTDISK As Short = 7
    Public Const IDS_UNMVNOREMOVE As Short = 8
    Public Const IDS_UNMVSAMEVOL As Short = 9
    Public Const IDS_ZIPOPENERR As Short = 10
    Public Const IDS_ZIPREADERR As Short = 11
    Public Const IDS_ZIPWRITEERR As Short = 12
    Public Const IDS_DYN_UNALERT As Short = 13
    Public Const IDS_DYN_UNWARN As Short = 14
    Public Const IDS_ZIPERROR_3 As Short = 259
    ''' <summary>
    ''' IDS_UNZIPERROR_n equals n plus 15 for n from 0 to 50, so IDS_UNZIPERROR_9 is 24; numbering
    ''' then continues without gaps up to 149.
    ''' </summary>
    Public Const IDS_UNZIPERROR_0 As Short = 15
    Public Const IDS_UNZIPERROR_1 As Short = 16
    Public Const IDS_UNZIPERROR_2 As Short = 17
    Public Const IDS_UNZIPERROR_3 As Short = 18
    Public Const IDS_UNZIPERROR_4 As Short = 19
    Public Const IDS_UNZIPERROR_5 As Short = 20
    Public Const IDS_UNZIPERROR_6 As Short = 21
    Public Const IDS_UNZIPERROR_7 As Short = 22
    Public Const IDS_UNZIPERROR_8 As Short = 23
    Public Const IDS_UNZIPERROR_9 As Short = 24
    Public Const IDS_UNZIPERROR_10 As Short = 25
    Public Const IDS_UNZIPERROR_11 As Short = 26
    Public Const IDS_UNZIPERROR_12 As Short = 27
    Public Const IDS_UNZIPERROR_13 As Short = 28
    Public Const IDS_UNZIPERROR_14 As Short = 29
    Public Const IDS_UNZIPERROR_15 As Short = 30
    Public Const IDS_UNZIPERROR_16 As Short = 31
    Public Const IDS_UNZIPERROR_17 As Short = 32
    Public Const IDS_UNZIPERROR_18 As Short = 33
    Public Const IDS_UNZIPERROR_19 As Short = 34
    Public Const IDS_UNZIPERROR_20 As Short = 35
    Public Const IDS_UNZIPERROR_21 As Short = 36
    Public Const IDS_UNZIPERROR_22 As Short = 37
    Public Const IDS_UNZIPERROR_23 As Short = 38
    Public Const IDS_UNZIPERROR_24 As Short = 39
    Public Const IDS_UNZIPERROR_25 As Short = 40
    Public Const IDS_UNZIPERROR_26 As Short = 41
    Public Const IDS_UNZIPERROR_27 As Short = 42
    Public Const IDS_UNZIPERROR_28 As Short = 43
    Public Const IDS_UNZIPERROR_29 As Short = 44
    Public Const IDS_UNZIPERROR_30 As Short = 45
    Public Const IDS_UNZIPERROR_31 As Short = 46
    Public Const IDS_UNZIPERROR_32 As Short = 47
    Public Const IDS_UNZIPERROR_33 As Short = 48
    Public Const IDS_UNZIPERROR_34 As Short = 49
    Public Const IDS_UNZIPERROR_35 As Short = 50
    Public Const IDS_UNZIPERROR_36 As Short = 51
    Public Const IDS_UNZIPERROR_37 As Short = 52
    Public Const IDS_UNZIPERROR_38 As Short = 53
    Public Const IDS_UNZIPERROR_39 As Short = 54
    Public Const IDS_UNZIPERROR_40 As Short = 55
    Public Const IDS_UNZIPERROR_41 As Short = 56
    Public Const IDS_UNZIPERROR_42 As Short = 57
    Public Const IDS_UNZIPERROR_43 As Short = 58
    Public Const IDS_UNZIPERROR_44 As Short = 59
    Public Const IDS_UNZIPERROR_45 As Short = 60
    Public Const IDS_UNZIPERROR_46 As Short = 61
    Public Const IDS_UNZIPERROR_47 As Short = 62
    Public Const IDS_UNZIPERROR_48 As Short = 63
    Public Const IDS_UNZIPERROR_49 As Short = 64
    Public Const IDS_UNZIPERROR_50 As Short = 65
    Public Const IDS_DYN_UNERROR As Short = 66
    Public Const IDS_DYN_UNRESPONSE As Short = 67
    Public Const IDS_OVERWRITE As Short = 68
    Public Const IDS_DYN_UNREQUEST As Short = 69
    Public Const IDS_CODEERROR As Short = 70
    Public Const IDS_ITEMSTATUS As Short = 71
    Public Const IDS_EXTRACTING As Short = 72
    Public Const IDS_TESTING As Short = 73
    Public Const IDS_RETURNCNT As Short = 74
    Public Const IDS_LPSZRETURN As Short = 75
    Public Const IDS_INCOMING As Short = 76
    Public Const IDS_FUNCTION As Short = 77
    Public Const IDS_LPSZZIPFILE As Short = 78
    Public Const IDS_ZINFO As Short = 79
    Public Const IDS_LPSZFILESPEC As Short = 80
    Public Const IDS_INDEX As Short = 81
    Public Const IDS_LPSZDEST As Short = 82
    Public Const IDS_FRESHEN As Short = 83
    Public Const IDS_UPDATE As Short = 84
    Public Const IDS_OVERWRTFLAG As Short = 85
    Public Const IDS_QUIET As Short = 86
    Public Const IDS_TESTFLAG As Short = 87
    Public Const IDS_NODIRNAMES As Short = 88
    Public Const IDS_RECURSE As Short = 89
    Public Const IDS_NODIRITEMS As Short = 90
    Public Const IDS_LPMINOR As Short = 91
    Public Const IDS_LPMINORDATA As Short = 92
    Public Const IDS_LPMAJOR As Short = 93
    Public Const IDS_LPMAJORDATA As Short = 94
    Public Const IDS_RETURNCNT1 As Short = 95
    Public Const IDS_LPSZRETURN1 As Short = 96
    Public Const IDS_DECRYPT As Short = 97
    Public Const IDS_LPSZDECRYPT As Short = 98
    Public Const IDS_LPMSGDISP As Short = 99
    Public Const IDS_LPMSGDISPDATA As Short = 100
    Public Const IDS_DYNLOG As Short = 101
    Public Const IDS_NOVALIDZIPFILE As Short = 102
    Public Const IDS_PROBREAD As Short = 103
    Public Const IDS_NOZIPFILE As Short = 104
    Public Const IDS_EMPTYZIPFILE As Short = 105
    Public Const IDS_NOUCS As Short = 106
    Public Const IDS_NOITEMS As Short = 107
    Public Const IDS_PROBOPEN As Short = 108
    Public Const IDS_NEEDDST As Short = 109
    Public Const IDS_DSTINCOMPLETE As Short = 110
    Public Const IDS_NEEDDRIVE As Short = 111
    Public Const IDS_ERRLOCALHEAP As Short = 112
    Public Const IDS_NOZIPFILE1 As Short = 113
    Public Const IDS_NOUNDERSTAND As Short = 114
    Public Const IDS_INDEXRANGE As Short = 115
    Public Const IDS_BUSY As Short = 116
    Public Const IDS_UCSSIZE As Short = 117
    Public Const IDS_FRSHNUPDATE As Short = 118
    Public Const IDS_DECRYPT1 As Short = 119
    Public Const IDS_NODST As Short = 120
    Public Const IDS_INVALIDFNC As Short = 121
    Public Const IDS_NOITEMLIST As Short = 122
    Public Const IDS_INDEXHIGH As Short = 123
    Public Const IDS_PROBEXTRACT As Short = 124
    Public Const IDS_BORED As Short = 125
    Public Const IDS_SKIP As Short = 126
    Public Const IDS_WUNZIPSUBOPTIONS As Short = 127
    Public Const IDS_OVERWRITE_RO As Short = 128
    Public Const IDS_DOUBLEQUOTES As Short = 129
    Public Const IDS_INDEXTOLONGNAME As Short = 130
    Public Const IDS_FILETOMEMPARMS As Short = 131
    Public Const IDS_FILETOMEMSTAT As Short = 132
    Public Const IDS_LRESV1 As Short = 133
    Public Const IDS_LRESV2 As Short = 134
    Public Const IDS_LPSZEXTPROGTITLE As Short = 135
    Public Const IDS_LPRENAMEPROC As Short = 136
    Public Const IDS_LPRENAMEDATA As Short = 137
    Public Const IDS_LPMEMBLOCK As Short = 138
    Public Const IDS_LMEMBLOCKSIZE As Short = 139
    Public Const IDS_LSTARTINGOFFSET As Short = 140
    Public Const IDS_ERRGLOBALHEAP As Short = 141
    Public Const IDS_RENAMETITLE As Short = 142
    Public Const IDS_DYN_UNZIPLOG As Short = 143
    Public Const IDS_DYN_UNZIPLOG_HEAD As Short = 144
    Public Const IDS_DYN_UNZIPLOG_EXTRACT As Short = 145
    Public Const IDS_DYN_UNZIPLOG_TEST As Short = 146
    Public Const IDS_DYN_UNZIPLOG_MEM As Short = 147
    Public Const IDS_DYN_UNZVERDATE As Short = 148
    Public Const IDS_DYN_UNZIPLOG_MEMTOMEM As Short = 149

    ''' <summary>
    ''' Private, so visible only inside this module; 260 is the Win32 path-length limit including
    ''' the terminating null.
    ''' </summary>
    Private Const MAX_PATH As Short = 260
    ''' <summary>
    ''' The version calls run in order: this one gives the block size (0 when the file has no
    ''' version resource), GetFileVersionInfo fills a byte buffer of that size, and VerQueryValue
    ''' returns the address of a value inside that buffer plus its length.
    ''' </summary>
    Declare Function GetFileVersionInfoSize Lib "Version.dll" Alias "GetFileVersionInfoSizeA" (ByVal lptstrFilename As String, ByRef lpdwHandle As Integer) As Integer
    ''' <summary>
    ''' lpData is a Byte by reference, so a buffer is passed as its first element and must be at
    ''' least dwlen bytes; the API ignores dwhandle.
    ''' </summary>
    Declare Function GetFileVersionInfo Lib "Version.dll" Alias "GetFileVersionInfoA" (ByVal lptstrFilename As String, ByVal dwhandle As Integer, ByVal dwlen As Integer, ByRef lpData As Byte) As Integer
    ''' <summary>
    ''' pBlock must be the buffer GetFileVersionInfo filled, since the address returned in
    ''' lplpBuffer points into it and puLen gives the value's length.
    ''' </summary>
    Declare Function VerQueryValue Lib "Version.dll" Alias "VerQueryValueA" (ByRef pBlock As Byte, ByVal lpSubBlock As String, ByRef lplpBuffer As Integer, ByRef puLen As Integer) As Integer
    ''' <summary>
    ''' Copies Length bytes from the native address Source into dest, which lets a value located by
    ''' VerQueryValue be read into a byte array.
    ''' </summary>
    Declare Sub MoveMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef dest As Byte, ByVal Source As Integer, ByVal Length As Integer)
    ''' <summary>
    ''' Copies a null-terminated ANSI string from the address lpString2 into lpString1, which must
    ''' already be long enough to receive it.
    ''' </summary>
    Declare Function lstrcpy Lib "kernel32" Alias "lstrcpyA" (ByVal lpString1 As String, ByVal lpString2 As Integer) As Integer

    ''' <summary>
    ''' Module fields are initialised once, on first use of the module, so all callers share this
    ''' single GMMessage and the GMCopy below.
    ''' </summary>
    Public MMessage As GMMessage = New GMMessage
    Public MCopy As GMCopy = New GMCopy

    ''' <summary>
    ''' Created once with the DB trace source and shared by every caller of this module.
    ''' </summary>
    Public _DBTrace As New GBasicCS.GTrace(GBasicCS.TraceSourceEnum.DB)
End Module
