' Wraps Win32 calls for a Windows desktop process: system and user names and folders, tick count
' and sleep, waiting for another process to exit, turning system error codes into text, writing
' raw strings to a parallel port, reading a printer's port and driver, and finding, focusing or
' closing windows. String results come from fixed 128-character buffers filled by the ANSI API
' variants and then trimmed. The parallel port calls form a sequence: OpenParallelPort yields a
' handle that WriteStringParallelPort uses and CloseParallePort releases. Failures in the first
' two are reported through GBI.Error.Init with a message from GetWinErrorMsg. Size labels and
' error texts are looked up by EMsg number in MyDomain.
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Runtime.InteropServices

Public Class GSystem

#Region "Variables"
    ''' <summary>
    ''' Message domain passed with each EMsg id to FindMessage and to GBI.Error.Init.
    ''' </summary>
    Private Const MyDomain As Short = EGBDomain.EGBDGInfo
    '--- Api Declarations
    Private Const WM_CLOSE As Integer = &H10

    '------------Process
    Private Const PROCESS_QUERY_INFORMATION As Short = &H400
    ''' <summary>
    ''' Exit code GetExitCodeProcess reports while a process is still running (259);
    ''' WaitForEndOfProcess polls until it changes.
    ''' </summary>
    Private Const STILL_ACTIVE As Short = &H103

    '--------------------Windows Fileoperations
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const GENERIC_READ As Integer = &H80000000
    ''' <summary>
    ''' CreateFile's failure value; CloseParallePort also uses it to skip handles from a failed
    ''' open.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE As Short = -1
    Private Const OPEN_EXISTING As Short = 3

    ''' <summary>
    ''' FormatMessage flags; GetWinErrorMsg combines FROM_SYSTEM with IGNORE_INSERTS so the text
    ''' comes from the system table and any %n placeholders stay unexpanded.
    ''' </summary>
    Private Const FORMAT_MESSAGE_ALLOCATE_BUFFER As Short = &H100
    Private Const FORMAT_MESSAGE_ARGUMENT_ARRAY As Short = &H2000
    Private Const FORMAT_MESSAGE_FROM_HMODULE As Short = &H800
    Private Const FORMAT_MESSAGE_FROM_STRING As Short = &H400
    Private Const FORMAT_MESSAGE_FROM_SYSTEM As Short = &H1000
    Private Const FORMAT_MESSAGE_IGNORE_INSERTS As Short = &H200
    Private Const FORMAT_MESSAGE_MAX_WIDTH_MASK As Short = &HFF

    ''' <summary>
    ''' Combined by MakeLangId into language id 1024 for FormatMessage.
    ''' </summary>
    Private Const LANG_NEUTRAL As Short = &H0
    Private Const SUBLANG_DEFAULT As Short = &H1
    ''' <summary>
    ''' Created in the constructor, so it is available as soon as the object exists.
    ''' </summary>
    Public SysSpecialFolder As GSysSpecialFolder

    'private variables
    Private reg As GRegistry

    Private LogicalDrive As Integer
    Private CurrentLogicalDrive As Integer
    Private bInit As Boolean
    Private Declare Sub mSleep Lib "kernel32" Alias "Sleep" (ByVal dwMilliseconds As Integer)

    Private Declare Function mGetTickCount Lib "kernel32" Alias "GetTickCount" () As Integer
    Private Declare Function mGetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Private Declare Function mGetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Private Declare Function mGetComputerName Lib "kernel32" Alias "GetComputerNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer
    Private Declare Function mGetUserName Lib "advapi32.dll" Alias "GetUserNameA" (ByVal lpBuffer As String, ByRef nSize As Integer) As Integer

    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Integer, ByVal dwProcessId As Integer) As Integer
    Private Declare Function GetExitCodeProcess Lib "kernel32" (ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer

    Private Declare Function GetLastError Lib "kernel32" () As Integer
    Private Declare Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" (ByVal pPrinterName As String, ByRef phPrinter As Integer, ByVal pDefault As Integer) As Integer
    Private Declare Function GetPrinter Lib "winspool.drv" Alias "GetPrinterA" (ByVal hPrinter As Integer, ByVal Level As Integer, ByRef buf As Byte, ByVal cbBuf As Integer, ByRef pcbNeeded As Integer) As Integer
    Private Declare Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As Integer) As Integer

    Private Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Private Declare Function SetFocus Lib "user32" (ByVal hwnd As Integer) As Integer
    Private Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Function WriteFile Lib "kernel32" (ByVal hfile As Integer, ByVal lpBuffer As String, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
    Private Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Private Declare Function FlushFileBuffers Lib "kernel32" (ByVal hfile As Integer) As Integer
    Private Declare Function SetCommTimeouts Lib "kernel32" (ByVal hfile As Integer, ByRef lpCommTimeouts As COMMTIMEOUTS) As Integer

    Private Declare Function FormatMessage Lib "kernel32" Alias "FormatMessageA" (ByVal dwFlags As Integer, ByVal lpSource As String, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As String, ByVal nSize As Integer, ByRef Arguments As Integer) As Integer
#End Region

#Region "Enum"
    ''' <summary>
    ''' Message ids looked up in MyDomain; values are implicit positions from 0, so reordering
    ''' members changes which text is fetched, and the first five follow the Times count in
    ''' ConvertDriveSize.
    ''' </summary>
    Private Enum EMsg
        EMlblByte
        EMlblKiloByte
        EMlblMegaByte
        EMlblGigaByte
        EMlblTeraByte
        EMlblWOSUnknown
        ErrOpenParallelPort
        ErrWriteParallelPort
    End Enum
#End Region

#Region "Support classes"
    ''' <summary>
    ''' Orders port names such as COM2 and COM10 by the number after the first three characters, so
    ''' COM2 sorts before COM10 rather than after it as plain text would; a remainder that is not
    ''' numeric makes the conversion throw.
    ''' </summary>
    Private Class CompareCommPort
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Return CType(DirectCast(x, String).Substring(3), Integer).CompareTo(CType(DirectCast(y, String).Substring(3), Integer))
        End Function
    End Class
#End Region


#Region "Constructors and destructors"
    Public Sub New()
        MyBase.New()
        reg = New GRegistry
        SysSpecialFolder = New GSysSpecialFolder()
    End Sub
#End Region

    'Description converts the harddisk memory to a readable format like Kb, Mb ...
    Public Function ConvertDriveSize(ByRef Size As Double) As String
        Dim Times As Short
        Dim tmp As Double = Size

        Times = 0
        ' Divides by 1024 while the value exceeds 1024, capped at 4 divisions so terabytes is the
        ' largest unit; exactly 1024 stays at Times 0 because the test is strictly greater.
        ' Example: 1536 divides once to 1.5 with Times 1.
        While tmp > 1024
            tmp = tmp / 1024
            Times += 1
            If Times = 4 Then Exit While
        End While
        ' Rounds to two decimals through text; assigning the formatted string back to the Double
        ' drops trailing zeros, so 1.50 prints as 1.5 through CStr.
        tmp = VB6.Format(tmp, "0.00")
        Dim result As String
        ' Times picks the unit label and never exceeds 4, so every path sets result. Example:
        ' 5368709120 divides three times to 5, giving 5 with the gigabyte label.
        Select Case Times
            Case 0
                result = CStr(tmp) & " " & GGlobal.MMessage.FindMessage(MyDomain, EMsg.EMlblByte)
            Case 1
                result = CStr(tmp) & " " & GGlobal.MMessage.FindMessage(MyDomain, EMsg.EMlblKiloByte)
            Case 2
                result = CStr(tmp) & " " & GGlobal.MMessage.FindMessage(MyDomain, EMsg.EMlblMegaByte)
            Case 3
                result = CStr(tmp) & " " & GGlobal.MMessage.FindMessage(MyDomain, EMsg.EMlblGigaByte)
            Case 4
                result = CStr(tmp) & " " & GGlobal.MMessage.FindMessage(MyDomain, EMsg.EMlblTeraByte)
        End Select
        Return result
    End Function


    Public Function GetComputerName() As String
        Dim tmp As New VB6.FixedLengthString(128)
        Dim ret As New GBString

        ' The ANSI API fills a fixed 128-character buffer; spaces are trimmed and TrimChar is
        ' applied with the null character to cut the terminator padding.
        Dim i As Integer = mGetComputerName(tmp.Value, 128)
        ret.Value = Trim(tmp.Value)
        ret.TrimChar(Chr(0))
        Return ret.Value
    End Function

    Public Function GetSystemDir() As String
        Dim tmp As New VB6.FixedLengthString(128)
        Dim ret As New GBString

        ' Same buffer-and-trim steps as GetComputerName.
        Dim i As Integer = mGetSystemDirectory(tmp.Value, 128)
        ret.Value = Trim(tmp.Value)
        ret.TrimChar(Chr(0))
        Return ret.Value
    End Function

    Public Function GetTempDir() As String
        Dim tmp As New VB6.FixedLengthString(128)
        Dim ltmp As Integer
        Dim tmp2 As String
        Dim ret As New GBString

        ' The returned length limits how much of the buffer is kept; a trailing backslash is then
        ' removed, so a temp path ending in \ comes back without it.
        ltmp = GetTempDirectory(128, tmp.Value)
        tmp2 = Trim(VB.Left(tmp.Value, ltmp))
        If Right(tmp2, 1) = "\" Then tmp2 = Left(tmp2, Len(tmp2) - 1)
        ret.Value = tmp2
        ret.TrimChar(Chr(0))
        Return ret.Value
    End Function

    Public Function GetTickCount() As Integer
        ' Milliseconds since system start; held in a signed Integer, so values past 2147483647
        ' appear negative.
        GetTickCount = mGetTickCount
    End Function

    Public Function GetWinDir() As String
        Dim tmp As New VB6.FixedLengthString(128)
        Dim ret As New GBString

        Dim i As Integer = mGetWindowsDirectory(tmp.Value, 128)
        ret.Value = Trim(tmp.Value)
        ret.TrimChar(Chr(0))
        Return ret.Value
    End Function


    '**************************************************
    '   Compute GetUserName in VB
    '**************************************************

    Public Function GetUserName() As String
        Dim tmp As New VB6.FixedLengthString(128)
        Dim ret As New GBString

        Dim i As Integer = mGetUserName(tmp.Value, 128)
        ret.Value = Trim(tmp.Value)
        ret.TrimChar(Chr(0))
        Return ret.Value
    End Function

    ''' <summary>
    ''' Blocks the calling thread for Timeout milliseconds; the caller's variable is not changed
    ''' despite ByRef.
    ''' </summary>
    Public Sub Sleep(ByRef Timeout As Integer)
        mSleep(Timeout)
    End Sub

    ''' <summary>
    ''' Layout passed to SetCommTimeouts; WriteStringParallelPort sets only the write fields,
    ''' leaving the read fields at 0.
    ''' </summary>
    Private Structure COMMTIMEOUTS
        Dim ReadIntervalTimeout As Integer
        Dim ReadTotalTimeoutMultiplier As Integer
        Dim ReadTotalTimeoutConstant As Integer
        Dim WriteTotalTimeoutMultiplier As Integer
        Dim WriteTotalTimeoutConstant As Integer
    End Structure

    Public Sub WaitForEndOfProcess(ByVal ProcessId As Integer)
        Dim hproc As Integer
        Dim hres As Integer
        Dim status As Integer

        ' Opens for query access only; if the process cannot be opened, for example because it has
        ' already exited, the method returns at once.
        hproc = OpenProcess(PROCESS_QUERY_INFORMATION, 0, ProcessId)
        If hproc Then
            ' Polls every 250 ms until the exit code is no longer STILL_ACTIVE or the query itself
            ' fails, then releases the handle.
            Do
                hres = GetExitCodeProcess(hproc, status)
                If hres = 0 Then Exit Do
                Sleep(250)
            Loop While status = STILL_ACTIVE
            CloseHandle(hproc)
        End If
    End Sub

    ''' <summary>
    ''' Multiplying by 1024 equals shifting sublang left by 10 bits above the primary language;
    ''' LANG_NEUTRAL and SUBLANG_DEFAULT give 0 + 1 * 1024 = 1024.
    ''' </summary>
    Private Function MakeLangId(ByVal primary As Integer, ByVal sublang As Integer) As Integer
        MakeLangId = primary + (sublang * 1024)
    End Function

    Public Function GetWinErrorMsg(ByVal nError As Integer) As String
        Dim sBuffer As New VB6.FixedLengthString(1024)
        Dim numout As Integer
        ' FormatMessage returns the number of characters written, 0 on failure, so Left keeps only
        ' the message text and an unknown code yields an empty string.
        numout = FormatMessage(FORMAT_MESSAGE_FROM_SYSTEM Or FORMAT_MESSAGE_IGNORE_INSERTS, Nothing, nError, MakeLangId(LANG_NEUTRAL, SUBLANG_DEFAULT), sBuffer.Value, Len(sBuffer.Value), 0)
        GetWinErrorMsg = Microsoft.VisualBasic.Left(sBuffer.Value, numout)
    End Function

    '------------------------------------------
    '       P A R A L L E L     P O R T
    '------------------------------------------

    Public Function OpenParallelPort(ByVal PortName As String, ByRef handle As Integer) As Boolean
        Dim lastdllerror As Integer
        ' Opens the named port for writing only, with no sharing, and only if it already exists.
        handle = CreateFile(PortName, GENERIC_WRITE, 0, 0, OPEN_EXISTING, 0, 0)
        If handle <> INVALID_HANDLE_VALUE Then
            OpenParallelPort = True
        Else
            ' LastDllError is read before any other call can replace it; the port name and system
            ' text go into a fatal error record and the function returns its default False.
            lastdllerror = VB.Err.LastDllError
            GBI.Error.Init(MMessage, MyDomain, EMsg.ErrOpenParallelPort, EErrorLevel.EELFATAL, "GSystem", "OpenParallelPort", PortName, GetWinErrorMsg(lastdllerror), lastdllerror)
        End If
    End Function

    Public Function WriteStringParallelPort(ByVal handle As Integer, ByVal buf As String, ByVal Timeout As Integer) As Boolean
        Dim ct As COMMTIMEOUTS
        Dim lastdllerror As Integer
        Dim res As Integer

        ' With the multiplier 0 the total write timeout is Timeout milliseconds regardless of
        ' string length.
        ct.WriteTotalTimeoutConstant = Timeout
        ct.WriteTotalTimeoutMultiplier = 0


        ' AndAlso means WriteFile runs only after the timeouts were set; the buffer is flushed
        ' before reporting success, and the byte count is the character length, one byte per
        ' character in ANSI marshalling.
        If SetCommTimeouts(handle, ct) AndAlso WriteFile(handle, buf, VB.Len(buf), res, 0) Then
            FlushFileBuffers(handle)
            WriteStringParallelPort = True
        Else
            lastdllerror = VB.Err.LastDllError
            GBI.Error.Init(MMessage, MyDomain, EMsg.ErrWriteParallelPort, EErrorLevel.EELFATAL, "GSystem", "WriteStringParallelPort", "", GetWinErrorMsg(lastdllerror), lastdllerror)
        End If
    End Function

    ''' <summary>
    ''' Accepts a handle from a failed open without calling CloseHandle on it.
    ''' </summary>
    Public Sub CloseParallePort(ByVal handle As Integer)
        If handle <> INVALID_HANDLE_VALUE Then
            CloseHandle(handle)
        End If
    End Sub

    Public Function GetPrinterInfo(ByVal PrinterName As String, ByRef DriverName As String, ByRef PortName As String) As Boolean
        Dim hPrinter As Integer
        Dim sizePrinter As Integer
        Dim arrPrinter() As Byte

        If (OpenPrinter(PrinterName, hPrinter, 0) = 0) Then
            Return False
        End If

        ' First call with no buffer only asks for the size of the level 2 record; sizePrinter 0
        ' means the query failed, and the printer is closed on every exit path.
        GetPrinter(hPrinter, 2, 0, 0, sizePrinter)
        If sizePrinter = 0 Then
            ClosePrinter(hPrinter)
            Return False
        End If

        ReDim arrPrinter(sizePrinter - 1)

        ' Second call fills the byte array with the record and the strings it points to.
        If GetPrinter(hPrinter, 2, arrPrinter(0), sizePrinter, sizePrinter) = 0 Then
            ClosePrinter(hPrinter)
            Return False
        End If

        ClosePrinter(hPrinter)

        ' Reads the pointers at byte offsets 12 and 16 of the level 2 record, the port and driver
        ' name fields when pointers are four bytes wide as in a 32-bit process.
        PortName = Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(arrPrinter, 12))
        DriverName = Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(arrPrinter, 16))

        Return True
    End Function

    '------- FindWindow / PostMessage

    Public Function FindWindowByName(ByVal WindowName As String, Optional ByVal ClassName As String = Nothing) As Integer
        ' A Nothing ClassName is passed as a null pointer so windows of any class match; the
        ' result is 0 when no window has that title.
        Return FindWindow(ClassName, WindowName)
    End Function

    Public Sub SetFocusWindow(ByVal hWnd As Integer)
        SetFocus(hWnd)
    End Sub

    Public Sub CloseWindow(ByVal hwnd As Integer)
        ' Posts WM_CLOSE and returns without waiting, so the window may still exist when this call
        ' ends.
        PostMessage(hwnd, WM_CLOSE, 0&, 0&)
    End Sub

End Class
