' Appends text to a UTF-16 log file. Init must run first: it sets the path, placing bare names
' under the local Log folder, and creates the folder. Log then opens a writer in append mode on
' demand and either keeps it for later calls or closes it after each write. CloseLog releases the
' writer, and Reset, ShrinkKeepLines, GetText and Dispose call it first so the file is not held
' open while they delete, rewrite or read it.
Option Strict On
Option Explicit On
Option Infer On


Imports System.IO
Public Class GLogFile
  Implements IDisposable
  Private Enum ELabel
    ELogError = 0
  End Enum

  Private m_bKeepOpen As Boolean
  Private m_strFileName As String
  Private m_hFile As StreamWriter
  ''' <summary>
  ''' Encoding.Unicode is UTF-16, used for every read and write here so the text reads back as it
  ''' was written.
  ''' </summary>
  Private Shared _cMyEncoding As System.Text.Encoding = System.Text.Encoding.Unicode

#Region " Public PROPERTIES "

  Public Function GetFilePath() As String
    Return Me.m_strFileName
  End Function

#End Region
#Region " Public METHODS "
  Public Sub New()
    m_hFile = Nothing
  End Sub
  Public Function Init(strFileName As String) As Boolean
    Dim bKeepOpen As Boolean = False

    Return Init(strFileName, bKeepOpen)
  End Function

  Public Function Init(strFileName As String, ByRef bKeepOpen As Boolean) As Boolean
    ' A name with no backslash is treated as relative, so "run.log" becomes
    ' GLocalPath\Log\run.log.
    If InStr(strFileName, "\") = 0 Then strFileName = GBI.GLocalPath & "\Log\" & strFileName

    Me.m_bKeepOpen = bKeepOpen
    Me.m_strFileName = strFileName
    Dim strFile As String = Nothing
    Dim strPath As String = Nothing
    ' Splits off the folder so MakePath can create it; that result is Init's return value.
    MCopy.AnalyzePath(strFileName, strPath, strFile)
    Return GBI.MakePath(strPath, True)
  End Function

  Public Function Log(strMessage As String, Optional withDateHour As Boolean = False, Optional withCRLF As Boolean = True) As Boolean
    If withDateHour Then
      strMessage = Format(Now()) & " " & strMessage
    End If

    If withCRLF Then
      strMessage &= vbCrLf
    End If

    Try
      If m_hFile Is Nothing Then
        ' Append mode extends an existing log and creates a missing one.
        m_hFile = New StreamWriter(m_strFileName, True, _cMyEncoding)
      End If
      m_hFile.Write(strMessage)
      m_hFile.Flush()
      ' Closing after each write keeps the file free for other readers between calls when KeepOpen
      ' is False.
      If Not m_bKeepOpen Then
        m_hFile.Close()
        m_hFile = Nothing
      End If

      Return True
    Catch ex As Exception
      GBI.Error.Init(MMessage, EGBDomain.EGBDGLogFile, ELabel.ELogError, GDeclaration.EErrorLevel.EELFATAL, "GLogFile", "Log", m_strFileName, Err.Description, Err.Number, "")
      Return False
    End Try
  End Function


  Public Function SkipLine() As Boolean
    Return Log("")
  End Function

  Public Sub CloseLog()
    On Error Resume Next
    If m_hFile IsNot Nothing Then
      m_hFile.Close()
      m_hFile = Nothing
    End If
  End Sub

  Public Sub Reset()
    If Not String.IsNullOrEmpty(m_strFileName) Then
      CloseLog()
      If File.Exists(m_strFileName) Then Kill(m_strFileName)
    End If
  End Sub

  Public Function ShrinkKeepLines(nKeepLines As Integer) As Boolean
    '--- Si on doit garder nKeepLines, on supprime les autres
    CloseLog()
    If Not GBI.FileIsAccessible(m_strFileName, False) Then
      Return True
    End If
    Dim strLog As String = Nothing
    Dim nLines As Integer = Nothing
    Dim nSkipped As Integer = Nothing
    Dim nPos As Integer = Nothing
    Try
      Dim hFile As New StreamReader(m_strFileName, _cMyEncoding)
      strLog = hFile.ReadToEnd
      hFile.Close()
    Catch ex As Exception
      GBI.Error.Init(MMessage, EGBDomain.EGBDGLogFile, ELabel.ELogError, GDeclaration.EErrorLevel.EELFATAL, "GLogFile", "ShrinkKeepLines", m_strFileName, Err.Description, Err.Number, "")
      Return False
    End Try

    ' Counts line feeds, so a last line without a trailing line feed is not counted.
    Do
      nPos = InStr(nPos + 1, strLog, vbLf)
      If nPos = 0 Then Exit Do
      nLines = nLines + 1
    Loop

    nPos = 0
    ' Stops at the (nLines - nKeepLines)th line feed; with 10 lines and nKeepLines 3 it stops at
    ' the seventh, and the text after it, the last three lines, is written back.
    Do While nSkipped < nLines - nKeepLines
      nSkipped = nSkipped + 1
      nPos = InStr(nPos + 1, strLog, vbLf)
      If nPos = 0 Then Exit Do
    Loop

    ' No cut is needed when the file already has nKeepLines lines or fewer, since the loop never
    ' runs and nPos stays 0.
    If nPos = 0 Then Return True

    Try
      Dim hFile As New StreamWriter(m_strFileName, False, _cMyEncoding)
      ' The file is overwritten, not appended, with the kept tail.
      hFile.Write(Right(strLog, Len(strLog) - nPos))
      hFile.Flush()
      hFile.Close()
    Catch ex As Exception
      GBI.Error.Init(MMessage, EGBDomain.EGBDGLogFile, ELabel.ELogError, GDeclaration.EErrorLevel.EELFATAL, "GLogFile", "ShrinkKeepLines", m_strFileName, Err.Description, Err.Number, "")
      Return False
    End Try
    Return True
  End Function

  Public Function GetText(ByRef strLog As String) As Boolean
    On Error Resume Next
    CloseLog()
    If Not GBI.FileIsAccessible(m_strFileName, False) Then
      strLog = ""
      Return True
    End If
    Dim hFile As New StreamReader(m_strFileName, _cMyEncoding)
    strLog = hFile.ReadToEnd
    hFile.Close()
    Return True
  End Function

  #End Region

  Public Sub Dispose() Implements IDisposable.Dispose
    CloseLog()
    GC.SuppressFinalize(Me)
  End Sub
End Class
