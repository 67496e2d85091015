' Declares the shared contracts and enumerations used across the program: one interface for a
' server connection that can be tested and re-established, and one for per-company database
' settings keyed by company code. The enum values are grouped in a module, so callers can use them
' unqualified. A second module holds one DAO engine field that any code in the assembly can reach.
#Region "Imports"

Imports GBasicCS

#End Region

''' <summary>
''' The connection state is read-only here, so callers change it only through TestConnection or
''' Reconnect.
''' </summary>
Public Interface IServerManager

    ReadOnly Property IsConnected() As Boolean
    ReadOnly Property Name() As String

    Function TestConnection(ByVal UpdateStatus As Boolean) As Boolean
    Function Reconnect() As Boolean

End Interface

''' <summary>
''' Every lookup except ScriptName, DataTransfertScriptName and the photo members takes a company
''' code.
''' </summary>
Public Interface IDatabaseConfigurator

    ReadOnly Property JobType() As GDeclaration.EDBJob
    Function GetDSN(ByVal CompanyCode As String) As GDsn
    ''' <summary>
    ''' As the Default member, an instance indexed by a company code returns that company's SQL
    ''' Server database name.
    ''' </summary>
    Default ReadOnly Property SQLServerDBName(ByVal CompanyCode As String) As String
    ReadOnly Property SQLServerFileName(ByVal CompanyCode As String, ByVal SeasonCode As String) As String

    ReadOnly Property ScriptName() As String
    ReadOnly Property DataTransfertScriptName() As String

    ReadOnly Property HasPhotoPath() As Boolean
    Property PhotoPath() As String

End Interface

#Region "Enumerations"

Public Module GDeclaration

    Public Enum EDBJob
        EG7Ticketing
        ESDControl
    End Enum

    Public Enum EPictureFormat
        None
        JPG
        PCX
        BMP_BW
    End Enum

    Public Enum ESortDirection
        ESDAscending
        ESDDescending
    End Enum

    Public Enum ERoundDoubleMode
        ERD45ieme
        ERDSup
        ERDInf
    End Enum

    ''' <summary>
    ''' The values follow the Win32 platform identifiers, so a value read from the OS casts straight
    ''' to this enum.
    ''' </summary>
    Public Enum PLATFORM_ID
        VER_PLATFORM_WIN32s = 0
        VER_PLATFORM_WIN32_WINDOWS = 1
        VER_PLATFORM_WIN32_NT = 2
    End Enum

    Public Enum WINDOWS_NT_TYPE
        VER_NT_WORKSTATION = 1
        VER_NT_DOMAIN_CONTROLLER = 2
        VER_NT_SERVER = 3
    End Enum

    ''' <summary>
    ''' Hex literals of eight digits are Integer in VB, so these predefined registry handles are
    ''' negative values; for example, &amp;H80000000 is -2147483648.
    ''' </summary>
    Public Enum HKEY_REGISTRY
        HKEY_NONE = 0
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
        HKEY_USERS = &H80000003
        HKEY_PERFORMANCE_DATA = &H80000004
        HKEY_CURRENT_CONFIG = &H80000005
        HKEY_DYN_DATA = &H80000006
    End Enum

    Public Enum EGBDomain
        EGBDGGBasic
        EGBDGBBoolean
        EGBDGBDate
        EGBDGBString
        EGBDGError
        EGBDGMDB
        EGBDGMessage
        EGBDGMMessage
        EGBDGConfig
        EGBDGMCopy
        EGBDGZip
        EGBDGUnZip
        EGBDGDrive
        EGBDGDirectory
        EGBDGMDBDAO
        EGBDGdsn
        EGBDGRegistry
        EGBDGLogFile
        EGBDBasicFile
        EGBDGInfo
        EGBDSQLServer
        EGBDGDongle
        EGBDGInitMsg
        EGBDGKeyboardKey
    End Enum

    Public Enum EZipFactor
        EZF0_None
        EZF1_Fastest
        EZF2_SuperFast
        EZF3_Fast
        EZF4_NormalFast
        EZF5_Normal
        EZF6_NormalHight
        EZF7_Hight
        EZF8_SuperHight
        EZF9_Max
    End Enum

    Public Enum EFileAccessMode
        EFAMInput
        EFAMOutput
        EFAMAppend
        EFAMBinary
        EFAMRandom
    End Enum

    Public Enum EFileLock
        EFLNone
        EFLLockRead
        EFLLockWrite
        EFLLockReadWrite
        EFLShared
    End Enum

    ''' <summary>
    ''' The implicit values 0 to 6 line up with the Win32 drive type codes.
    ''' </summary>
    Public Enum EDriveType
        UNDETERMINED
        NO_ROOT
        REMOVABLE
        FIXED
        remote
        CD_ROM
        RAMDISK
    End Enum

    Public Enum EDBDriverType
        EDBDTNoType
        EDBDTAccess
        EDBDTSQLServer
    End Enum

    ''' <summary>
    ''' Message domains of the classes whose errors use their own code lists.
    ''' </summary>
    Public Enum Error_Class
        ''' <summary>
        ''' This reuses the domain number of the DAO database messages.
        ''' </summary>
        EGDBErrors = EGBDomain.EGBDGMDBDAO
    End Enum

    Public Enum EErrorLevel
        EELFATAL
        EELWarning
    End Enum

End Module

#End Region

Friend Module UpgradeSupport
    ''' <summary>
    ''' This field stays Nothing until some code assigns an engine.
    ''' </summary>
    Friend DAODBEngine As DAO.DBEngine
End Module
