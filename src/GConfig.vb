Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.Compatibility.VB6

''' <summary>Read and write into a .INI file</summary>
Public Class GConfig

    Private mvarName As String ' Ini file name
    Public bUseOpenFile As Boolean = False  ' Flag must be set to TRUE for UserSettings
    ''' <summary>
    ''' The W entry points take and fill Unicode strings, and nSize counts characters, not bytes.
    ''' </summary>
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32
    Private Declare Unicode Function WritePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileSectionW" (ByVal lpAppName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32
    Private Declare Unicode Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionW" (ByVal lpAppName As String, ByVal lpReturnedString As String, ByVal nSize As Long, ByVal lpFileName As String) As Long
    ''' <summary>
    ''' Direct writes always save the whole file in this encoding, so a file first saved in another
    ''' encoding becomes UTF-16 after the first direct change. StreamReader(path) honors the byte
    ''' order mark when reading it back.
    ''' </summary>
    Private Shared _cMyEncoding As System.Text.Encoding = System.Text.Encoding.Unicode

    ''' <summary>
    ''' Initializes a new instance of the <see cref="GConfig" /> class.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GConfig" /> class.
    ''' </summary>
    ''' <param name="filename">The filename.</param>
    Public Sub New(filename As String)
        Me.Init(filename)
    End Sub
    ''' <summary>
    ''' Initializes a new instance of the <see cref="GConfig" /> class.
    ''' </summary>
    ''' <param name="filename">The filename.</param>
    ''' <param name="doNotUseWindowsAPI">if set to <c>true</c> [do not use windows API].</param>
    Public Sub New(filename As Object, doNotUseWindowsAPI As Object)
        ' Both arguments are late-bound Objects converted with CBool and CStr, and a value that
        ' cannot convert throws here.
        Me.bUseOpenFile = CBool(doNotUseWindowsAPI)
        Me.Init(CStr(filename))
    End Sub
    ''' <summary>
    ''' Gets the Ini file name. This value is initialized in the Init method.
    ''' </summary>
    ''' <value>The name of the file.</value>
    Public ReadOnly Property Filename() As String
        Get
            Return Me.mvarName
        End Get
    End Property
    ''' <summary>Reads the specified <see cref="Boolean" /> value.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="Value">The value.</param>
    ''' <param name="DefaultValue">The default value. Can be TRUE or FALSE.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if the value has been read, <c>
    ''' <see langword="False" />
    ''' </c>
    ''' if default.
    ''' </returns>
    Public Function ReadBoolean(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Boolean, ByRef Value As Boolean) As Boolean
        Dim Val As String
        Dim B As Boolean

        ' Str of a Boolean is never empty, so ReadString always gets a non-empty default and this
        ' method always returns True.
        B = Me.ReadString(Section, Key, Trim(Str(DefaultValue)), Val)
        Val = UCase(Trim(Val))

        Select Case Val
            ' Besides the English words and digits, the French VRAI/FAUX and O are accepted.
            ' Comparison is on the trimmed upper-case text.
            Case "VRAI", "TRUE", "1", "Y", "O"
                Value = True
            Case "FAUX", "FALSE", "0", "N"
                Value = False
            ' Any other text, including an empty stored value, falls back to DefaultValue.
            Case Else
                Value = DefaultValue
        End Select

        ReadBoolean = B
    End Function

    ''' <summary>Reads the specified <see cref="Double" /> value.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="Value">The value.</param>
    ''' <param name="DefaultValue">The default value.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if the value has been read, <c>
    ''' <see langword="False" />
    ''' </c>
    ''' if default.
    ''' </returns>
    Public Function ReadDouble(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Double, ByRef Value As Double) As Boolean
        Dim Val As String
        ' With an empty default, ReadString logs a warning for a missing key before the fallback
        ' below.
        Me.ReadString(Section, Key, String.Empty, Val)

        If Val = "" Then      ' Si la valeur lue est vide, on renvoie la valeur par défaut
            Value = DefaultValue
        Else
            Try
                ' French culture uses a comma as the decimal separator, matching WriteDouble, e.g.
                ' "1234,5000" reads as 1234.5.
                Value = Double.Parse(Val, System.Globalization.NumberStyles.Any Or System.Globalization.NumberStyles.AllowCurrencySymbol,
                            (New System.Globalization.CultureInfo("fr-FR", False)))
            Catch ex As System.FormatException
                ' Only format errors fall back, and the method returns True either way.
                Value = DefaultValue
            End Try
        End If

        Return True
    End Function

    ''' <summary>Writes the specified <see cref="Boolean" /> value.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="Value">The value.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if no error occured.
    ''' </returns>
    Public Function WriteBoolean(ByVal Section As String, ByVal Key As String, ByRef Value As Boolean) As Boolean
        Return Me.WriteString(Section, Key, Trim(Str(Value)))
    End Function

    ''' <summary>Reads the specified <see cref="Int16" /> value.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="Value">The value.</param>
    ''' <param name="DefaultValue">The default value.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if the value has been read, <c>
    ''' <see langword="False" />
    ''' </c>
    ''' if default.
    ''' </returns>
    Public Function ReadInteger(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Short, ByRef Value As Short) As Boolean
        Dim Val As String
        Dim B As Boolean

        ' The default text from Str is never empty, so B is always True.
        B = Me.ReadString(Section, Key, Trim(Str(DefaultValue)), Val)

        ' An empty stored value gives 0, not DefaultValue.
        If Val = "" Then
            Value = 0
        Else
            ' If the text does not convert or is out of Int16 range (e.g. 40000), the assignment
            ' is skipped and Value keeps what the caller passed in.
            On Error Resume Next
            Value = CType(Val, Int16)
            On Error GoTo 0
        End If

        Return B
    End Function

    ''' <summary>Reads the specified <see cref="Int32" /> value.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="Value">The value.</param>
    ''' <param name="DefaultValue">The default value.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if the value has been read, <c>
    ''' <see langword="False" />
    ''' </c>
    ''' if default.
    ''' </returns>
    Public Function ReadLong(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Integer, ByRef Value As Integer) As Boolean
        Dim Val As String
        Dim B As Boolean

        B = Me.ReadString(Section, Key, Trim(Str(DefaultValue)), Val)

        If Val = "" Then
            Value = 0
        Else
            On Error Resume Next
            ' This is an implicit conversion from String, with the same rules as ReadInteger but
            ' the Int32 range.
            Value = Val
            On Error GoTo 0
        End If

        Return B
    End Function
    Public Function WriteCurrentVersion() As Boolean
        Return Me.WriteString("Geski", "Version", GBI.GetVersionNumber())
    End Function
    ''' <summary>Writes the specified <see cref="String" /> value.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="Value">The value.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if no error occured.
    ''' </returns>
    Public Function WriteString(ByVal Section As String, ByVal Key As String, ByVal Value As String) As Boolean
        Dim i As Short
        Dim R As Boolean

        R = True
        ' In direct mode there are up to 5 attempts, one second apart, while the file cannot be
        ' opened or written.
        If bUseOpenFile Then
            For i = 1 To 5
                R = Me.WriteStringDirect(Section, Key, Value)
                If R Then
                    Exit For
                Else
                    GBI.FSystem.Sleep(1000)
                End If
            Next
        Else
            ' The system call returns zero on failure.
            R = (WritePrivateProfileString(Section, Key, Value, mvarName) <> 0)
        End If

        If Not R Then
            GBI.Error.Init(MMessage, EGBDomain.EGBDGConfig, ELabel.EWriteString, GDeclaration.EErrorLevel.EELWarning, "GConfig", "WriteString", "[" & Section & "] " & Key & " - " & Value, "", 0, "")
        End If
        Return R
    End Function

    ''' <summary>Writes the specified <see cref="Int16" /> value.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="Value">The value.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if no error occured.
    ''' </returns>
    Public Function WriteInteger(ByVal Section As String, ByVal Key As String, ByRef Value As Short) As Boolean
        Return Me.WriteString(Section, Key, Trim(Str(Value)))
    End Function

    ''' <summary>Writes the specified <see cref="Int32" /> value.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="Value">The value.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if no error occured.
    ''' </returns>
    Public Function WriteLong(ByVal Section As String, ByVal Key As String, ByRef Value As Integer) As Boolean
        Return Me.WriteString(Section, Key, Trim(Str(Value)))
    End Function

    ''' <summary>Writes the specified <see cref="Double" /> value.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="Value">The value.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if no error occured.
    ''' </returns>
    Public Function WriteDouble(ByVal Section As String, ByVal Key As String, ByRef Value As Double) As Boolean
        Dim s As String

        ' The value always gets four decimals with a comma, e.g. 1234.5 is written as "1234,5000".
        ' Extra digits are rounded.
        s = Value.ToString("#0.0000", New System.Globalization.CultureInfo("fr-FR", False))
        Return Me.WriteString(Section, Key, s)
    End Function
    ''' <summary>Writes the date.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="dt">The value.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if no error occured.
    ''' </returns>
    Public Function WriteDate(Section As String, Key As String, dt As DateTime) As Boolean
        Dim s As String
        Dim fmt As String

        ' Midnight is checked first, so DateTime.MinValue itself is written as a date only.
        If TimeSpan.Equals(dt.TimeOfDay, TimeSpan.Zero) Then
            fmt = "d"
        ElseIf DateTime.Equals(dt.Subtract(dt.TimeOfDay), DateTime.MinValue) Then
            ' A time on the DateTime.MinValue day is written as time only, e.g. 14:30 gives
            ' "14:30:00". ReadDate puts it back on that same day.
            fmt = "T"
        Else
            fmt = "G"
        End If
        ' ReadDate parses this with the same culture, so both sides use French day/month order.
        s = dt.ToString(fmt, New System.Globalization.CultureInfo("fr-FR", False))

        Return Me.WriteString(Section, Key, s)
    End Function

    ''' <summary>Reads the date.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="value">The value.</param>
    ''' <param name="DefaultValue">The default value.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if no error occured.
    ''' </returns>
    Public Function ReadDate(Section As String, Key As String, DefaultValue As DateTime, ByRef value As DateTime) As Boolean
        ' The inner overload returns False for a missing key, an empty value or text that does not
        ' parse. Each case yields DefaultValue, and this overload always returns True.
        If Not Me.ReadDate(Section, Key, value) Then
            value = DefaultValue
        End If
        Return True
    End Function
    Public Function ReadDate(Section As String, Key As String, ByRef Value As DateTime) As Boolean
        Dim DefaultValue As String = String.Empty
        Dim Val As String
        If Not (Me.ReadString(Section, Key, DefaultValue, Val)) Then
            Return False
        End If

        Try
            ' NoCurrentDateDefault gives a time-only string the DateTime.MinValue day instead of
            ' today, which matches the "T" case of WriteDate.
            Value = DateTime.Parse(Val, New System.Globalization.CultureInfo("fr-FR", False), System.Globalization.DateTimeStyles.NoCurrentDateDefault)
        Catch ex As System.FormatException
            Return False
        End Try
        Return True

    End Function

    ''' <summary>Deletes a key.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if no error occured.
    ''' </returns>
    Public Function DeleteKey(ByVal Section As String, ByVal Key As String) As Boolean
        Dim B As Boolean
        Dim i As Short

        B = True
        ' Direct mode retries like WriteString, and a missing key or section counts as success.
        ' The system routine deletes a key when the value is Nothing.
        If bUseOpenFile Then
            'Suppression par ReadFile
            For i = 1 To 5
                B = Me.DeleteStringDirect(Section, Key)
                If B Then Exit For
                GBI.FSystem.Sleep(1000)
            Next
        Else
            'Suppression par windows API
            B = (WritePrivateProfileString(Section, Key, Nothing, mvarName) <> 0)
        End If

        Return B
    End Function

    ''' <summary>Deletes a section.</summary>
    ''' <param name="Section">The section.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if no error occured.
    ''' </returns>
    Public Function DeleteSection(ByVal Section As String) As Boolean
        Dim B As Boolean
        Dim i As Short

        B = True
        ' The system routine deletes the whole section when the key is Nothing too.
        If bUseOpenFile Then
            'Suppression par ReadFile
            For i = 1 To 5
                B = Me.DeleteSectionDirect(Section)
                If B Then Exit For
                GBI.FSystem.Sleep(1000)
            Next
        Else
            'Suppression par windows API
            B = (WritePrivateProfileString(Section, Nothing, Nothing, Me.mvarName) <> 0)
        End If

        Return B
    End Function

    ''' <summary>Reads the specified <see cref="String" /> value.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="Value">The value.</param>
    ''' <param name="DefaultValue">The default value.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if the value has been read, <c>
    ''' <see langword="False" />
    ''' </c>
    ''' if default.
    ''' </returns>
    Public Function ReadString(Section As String, Key As String, DefaultValue As String, ByRef Value As String,
                               Optional ByRef withTimeOut As Boolean = False) As Boolean

        Dim success As Boolean
        ' The deadline is GBI.Timeout seconds from the current clock time. It only matters when
        ' withTimeOut is True.
        Dim timeout As DateTime = DateAdd(DateInterval.Second, GBI.Timeout, Now)
        ' Without withTimeOut there is exactly one attempt. With it, attempts repeat without pause
        ' until success or the deadline.
        Do
            If bUseOpenFile Then
                success = Me.ReadStringDirect(Section, Key, Value)
            Else
                ' With a 255-character buffer, longer values come back cut to 254 characters,
                ' since the system keeps room for the terminating null.
                Value = New String(Char.MinValue, 255)
                ' When the key is missing, the system copies DefaultValue, so a non-empty default
                ' counts as success here. A key present with an empty value returns 0 and counts
                ' as failure.
                success = (GetPrivateProfileString(Section, Key, DefaultValue, Value, Len(Value), Me.mvarName) > 0)
                If success Then
                    ' The text is cut at the first null the system wrote after it.
                    Value = Microsoft.VisualBasic.Left(Value, Microsoft.VisualBasic.InStr(Value, Chr(0)) - 1)
                End If
            End If
        Loop Until success _
             Or Now > timeout _
             Or Not withTimeOut

        ' A failure with a non-empty default is turned into success, so the return value only
        ' reports a problem when DefaultValue is empty.
        If Not success And DefaultValue <> "" Then
            success = True
            Value = DefaultValue
        End If

        ' Only failures with an empty default reach here. Value is set to "" and a warning is
        ' logged.
        If Not success Then
            Value = ""
            GBI.Error.Init(GGlobal.MMessage, EGBDomain.EGBDGConfig, ELabel.EReadString, GDeclaration.EErrorLevel.EELWarning, "GConfig", "ReadString", Me.mvarName & vbNewLine & "[" & Section & "] " & Key, "", 0, "")
        End If
        Return success

    End Function

    ''' <summary>Reads the specified <see cref="String" /> value.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="Value">The value.</param>
    ''' <param name="DefaultValue">The default value.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if the value has been read, <c>
    ''' <see langword="False" />
    ''' </c>
    ''' if default.
    ''' </returns>
    Public Function ReadExtendedString(ByVal Section As String,
                               ByVal Key As String,
                               ByVal DefaultValue As String,
                               ByRef Value As String,
                               Optional ByRef withTimeOut As Boolean = False) As Boolean

        Dim timeout As DateTime = DateAdd(DateInterval.Second, GBI.Timeout, Now)
        Dim success As Boolean
        Do
            If bUseOpenFile Then
                success = Me.ReadStringDirect(Section, Key, Value)
            Else
                ' This follows the same rules as ReadString, with a 2048-character buffer for
                ' longer values.
                Value = New String(Char.MinValue, 2048)
                success = (GetPrivateProfileString(Section, Key, DefaultValue, Value, Len(Value), Me.mvarName) > 0)
                If success Then
                    Value = Microsoft.VisualBasic.Left(Value, Microsoft.VisualBasic.InStr(Value, Chr(0)) - 1)
                End If
            End If
        Loop Until success _
             Or Now > timeout _
             Or Not withTimeOut

        If Not success And DefaultValue <> "" Then
            success = True
            Value = DefaultValue
        End If

        If Not success Then
            Value = ""
            GBI.Error.Init(GGlobal.MMessage, EGBDomain.EGBDGConfig, ELabel.EReadString, GDeclaration.EErrorLevel.EELWarning, "GConfig", "ReadString", Me.mvarName & vbNewLine & "[" & Section & "] " & Key, "", 0, "")
        End If
        Return success
    End Function

    ''' <summary>Reads the string in the file using ReadFile method.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="Value">The value.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if value read, otherwise <c>
    ''' <see langword="False" />
    ''' </c>
    ''' .
    ''' </returns>
    Private Function ReadStringDirect(ByVal Section As String, ByVal Key As String, ByRef Value As String) As Boolean
        Dim s As String
        Dim pstart, pnext As Integer

        Try
            ' A file that cannot be opened reads as empty text, so the key is reported missing
            ' instead of raising.
            Dim streader As New System.IO.StreamReader(Me.mvarName)
            s = streader.ReadToEnd()
            streader.Close()
        Catch ex As Exception
            s = String.Empty
        End Try

        ' Only an exact key match in the first matching section counts as read.
        Return (Me.FindKeyDirect(s, Section, Key, Value, pstart, pnext) = EFINDKEY.EFK_OK)

    End Function

    ''' <summary>
    ''' Writes the string in the file using WriteFile method.
    ''' </summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <param name="Value">The value.</param>
    ''' <returns><c>True</c> if the value has been written, otherwise <c>False</c>.</returns>
    Private Function WriteStringDirect(ByVal Section As String, ByVal Key As String, ByRef Value As String) As Boolean
        Dim s As String
        Dim r As EFINDKEY
        Dim pstart, pnext As Integer
        Dim s1, s2 As String
        Dim stwriter As System.IO.StreamWriter

        Try
            ' The whole file must be read and closed before the writer below is opened, because
            ' opening it with append False empties the file.
            Dim streader As New System.IO.StreamReader(Me.mvarName)
            s = streader.ReadToEnd()
            streader.Close()
        Catch ex As Exception
            s = String.Empty
        End Try

        Try
            ' MVSWITCH STREAMWRITER
            stwriter = New System.IO.StreamWriter(Me.mvarName, False, _cMyEncoding)

            ' A last line without a line end gets CRLF first, so an appended section starts on its
            ' own line and splice positions fall on line boundaries.
            If s <> "" And Right(s, 1) <> vbLf Then
                s = s & vbCrLf
            End If
            r = Me.FindKeyDirect(s, Section, Key, s1, pstart, pnext)
            ' For "[A]\r\nk=1\r\n" and key k, pstart is 6 and pnext 11, so the new text is Left(s,
            ' 5) & "k=2\r\n" & Mid(s, 11). For a missing key, pstart = pnext is the insertion
            ' point.
            If r = EFINDKEY.EFK_OK Or r = EFINDKEY.EFK_KEY_NOT_FOUND_IN_SECTION Then
                ' MODIFIER ou INSERER la nouvelle valeur
                s2 = Microsoft.VisualBasic.Left(s, pstart - 1) & Key & "=" & Value & vbCrLf & Microsoft.VisualBasic.Mid(s, pnext)
            Else
                ' AJOUTER la section et la clé
                s2 = s & "[" & Section & "]" & vbCrLf & Key & "=" & Value & vbCrLf
            End If
            ' Any failure in this block, including a busy file, returns False so WriteString can
            ' retry.
            stwriter.Write(s2)
            stwriter.Flush()
            stwriter.Close()
            stwriter.Dispose()
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>Deletes the string directly in the file.</summary>
    ''' <param name="Section">The section.</param>
    ''' <param name="Key">The key.</param>
    ''' <returns>
    ''' <c>
    ''' <see langword="True" />
    ''' </c>
    ''' if deleted, otherwise <c>
    ''' <see langword="False" />
    ''' </c>
    ''' .
    ''' </returns>
    Private Function DeleteStringDirect(ByVal Section As String, ByVal Key As String) As Boolean
        Dim s, s1 As String
        Dim r As EFINDKEY
        Dim pstart, pnext As Integer

        Try
            Dim streader As New System.IO.StreamReader(Me.mvarName)
            s = streader.ReadToEnd()
            streader.Close()
        Catch ex As Exception
            s = String.Empty
        End Try

        Try

            If s <> "" And Right(s, 1) <> vbLf Then
                s = s & vbCrLf
            End If
            r = Me.FindKeyDirect(s, Section, Key, s1, pstart, pnext)
            ' For a missing key in a found section, nothing is spliced out but the file is still
            ' rewritten.
            If r = EFINDKEY.EFK_OK Or r = EFINDKEY.EFK_KEY_NOT_FOUND_IN_SECTION Then
                s1 = Microsoft.VisualBasic.Left(s, pstart - 1) & Microsoft.VisualBasic.Mid(s, pnext)
            Else
                ' If the section is not found, nothing is written.
                Return True
            End If

            Dim stwriter As System.IO.StreamWriter
            stwriter = New System.IO.StreamWriter(Me.mvarName, False, _cMyEncoding)

            stwriter.Write(s1)
            stwriter.Flush()
            stwriter.Close()
            stwriter.Dispose()
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This scans the text line by line, where LF ends a line and a CR before it is dropped.
    ''' Positions are 1-based, as for Mid and InStr. Only the first header matching Section is
    ''' searched, and comparisons are exact and case-sensitive, with no trimming.
    ''' </summary>
    Private Function FindKeyDirect(ByVal st As String, ByVal Section As String, ByVal Key As String, ByRef Value As String, ByRef pstart As Integer, ByRef pnext As Integer) As EFINDKEY
        Dim islast As Boolean
        Dim insection As Boolean
        Dim offset As Integer = 0
        Do
            Dim pfin As Integer
            Dim coffset As Integer = offset + 1
            offset = InStr(coffset, st, vbLf)
            Dim llog As Integer
            ' With no more LF, this is the last line and it runs to the end of the text.
            If offset = 0 Then
                islast = True
                offset = Len(st)
                llog = offset - coffset + 1
            Else
                llog = offset - coffset
                If Mid(st, coffset + llog - 1, 1) = vbCr Then llog = llog - 1
            End If
            ' analyse la ligne lue
            Dim llig As String = Microsoft.VisualBasic.Mid(st, coffset, llog)
            If Microsoft.VisualBasic.Left(llig, 1) = "[" Then  ' entete de section
                If insection Then
                    ' insertion apres la derniere cle de la section
                    FindKeyDirect = EFINDKEY.EFK_KEY_NOT_FOUND_IN_SECTION
                    ' The missing key is inserted before the next header, so after any blank or
                    ' comment lines that close the section.
                    pstart = coffset
                    pnext = pstart
                    Exit Function
                End If    ' de if insection then...
                ' The name is the text between "[" and the first "]", or to the end of the line if
                ' there is no "]".
                pfin = InStr(llig, "]")
                If pfin = 0 Then pfin = Len(llig) + 1
                If Microsoft.VisualBasic.Mid(llig, 2, pfin - 2) = Section Then insection = True
            Else
                ' Lines starting with ";" are comments. Keys are compared as written, so " k" or
                ' "k " does not match "k".
                If Microsoft.VisualBasic.Left(llig, 1) <> ";" And insection Then
                    pfin = InStr(llig, "=")
                    If pfin > 0 Then
                        If Microsoft.VisualBasic.Left(llig, pfin - 1) = Key Then
                            pstart = coffset
                            ' pnext is the first character after this line's LF, or one past the
                            ' end for a last line without LF.
                            pnext = offset + 1
                            ' The value is everything after the first "=", untrimmed, e.g. "a=b=c"
                            ' gives key a and value "b=c".
                            Value = Microsoft.VisualBasic.Mid(llig, pfin + 1)
                            Return EFINDKEY.EFK_OK
                        End If
                    End If
                End If
            End If
        Loop Until islast
        ' key non trouvée
        If insection Then
            ' The section runs to the end of the text, so the key is appended there. Callers have
            ' already made the text end with a line end.
            pstart = Len(st) + 1
            pnext = pstart
            Return EFINDKEY.EFK_KEY_NOT_FOUND_IN_SECTION ' end of section
        Else
            ' pstart and pnext are left as passed in.
            Return EFINDKEY.EFK_SECTION_NOT_FOUND ' section not found
        End If
    End Function

    Private Function FindSectionDirect(ByVal st As String, ByVal Section As String, ByRef Value As String, ByRef pstart As Integer, ByRef pnext As Integer) As EFINDKEY
        Dim [rem] As String = String.Empty
        Dim tit As String = "[" & Section & "]"
        ' Positions here come from String.IndexOf and are 0-based, unlike in FindKeyDirect: pstart
        ' is the header's "[" and pnext the next header's "[" (or the length of the text). The
        ' header is matched as the exact text "[Section]" at the start of a line, and so is the next
        ' header, so a value holding "[...]" is neither.
        pstart = (vbLf & st).IndexOf(vbLf & tit)
        If pstart >= 0 Then
            [rem] = st.Substring(pstart + 1)
        Else
            Return EFINDKEY.EFK_SECTION_NOT_FOUND
        End If

        pnext = [rem].IndexOf(vbLf & "[")
        If pnext > 0 Then
            pnext = pstart + 2 + pnext
            Value = st.Substring(pstart, pnext - pstart)
            Return EFINDKEY.EFK_OK
        Else
            Value = st.Substring(pstart)
            pnext = st.Length
            Return EFINDKEY.EFK_OK
        End If
    End Function

    Private Function DeleteSectionDirect(ByVal Section As String) As Boolean
        Dim s, s1 As String
        Dim r As EFINDKEY
        Dim pstart, pnext As Integer

        Try
            Dim streader As New System.IO.StreamReader(Me.mvarName)
            s = streader.ReadToEnd()
            streader.Close()
        Catch ex As Exception
            s = String.Empty
        End Try

        Try
            If s <> "" And Right(s, 1) <> vbLf Then
                s = s & vbCrLf
            End If
            r = Me.FindSectionDirect(s, Section, s1, pstart, pnext)
            If r = EFINDKEY.EFK_OK Then
                ' The 0-based positions keep the text before pstart and from pnext on.
                s1 = Microsoft.VisualBasic.Left(s, pstart) & Microsoft.VisualBasic.Mid(s, pnext + 1)
            Else
                ' If the section is not found, nothing is written and the result is still True.
                Return True
            End If

            Dim stwriter As System.IO.StreamWriter
            stwriter = New System.IO.StreamWriter(Me.mvarName, False, _cMyEncoding)
            stwriter.Write(s1)
            stwriter.Flush()
            stwriter.Close()
            stwriter.Dispose()
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This only stores the name, and no file is opened or checked.
    ''' </summary>
    Public Sub Init(ByVal Name As String)
        Me.mvarName = Name
    End Sub
    Public Function ReadSection(ByVal Section As String, ByRef Nbr As Short, ByRef TabLeft() As String, ByRef TabRight() As String) As Boolean
        Dim val As String
        Dim f As StreamReader
        Dim pos As Short
        Dim Res As Boolean

        Res = True
        ' The match is on the whole line, exact and case-sensitive, e.g. "[a]" or "[A] " does not
        ' match "[A]".
        Section = "[" & Section & "]"

        Try
            f = New StreamReader(mvarName)

            Do While val <> Section And Not f.EndOfStream
                val = f.ReadLine()
            Loop
            ' si on est TOUT en bas => pb et return false
            If Not f.EndOfStream Then
                ' Nbr restarts at 0, and ReDim Preserve resizes the caller's arrays to exactly the
                ' entries read.
                Nbr = 0
                Do
                    val = f.ReadLine()
                    ' Blank lines, comments and headers are skipped. The loop ends after reading
                    ' the next header.
                    If val <> "" AndAlso (Left(val, 1) <> "[" And Left(val, 1) <> ";") Then
                        ReDim Preserve TabLeft(Nbr), TabRight(Nbr)
                        ' The split is at the first "=". A line without "=" makes Left raise,
                        ' which ends in the Catch below with a logged warning and False.
                        pos = InStr(1, val, "=")
                        TabLeft(Nbr) = Left(val, pos - 1)
                        TabRight(Nbr) = Right(val, Len(val) - pos)
                        Nbr = Nbr + 1
                    End If
                Loop Until Left(val, 1) = "[" Or f.EndOfStream
                Res = True
            ElseIf val <> Section Then
                ' This means the end was reached without the header. If the header is the last
                ' line, Res stays True and Nbr and the arrays are left unchanged.
                Res = False
            End If


            f.Close()
            Return Res
        Catch ex As Exception
            If f IsNot Nothing Then f.Close()
            GBI.Error.Init(GGlobal.MMessage, EGBDomain.EGBDGConfig, ELabel.EReadString, GDeclaration.EErrorLevel.EELWarning, "GConfig", "ReadSection", Me.mvarName, Err.Description, Err.Number, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' This reads fileName, not the file given to Init.
    ''' </summary>
    Public Function ReadSection(ByVal fileName As String, ByVal sectionName As String) As Dictionary(Of String, String)
        Dim linesInSection As String
        Dim linesInSectionsRead As Dictionary(Of String, String)
        Dim sectionFound As Boolean
        Dim currentSectionName As String
        Dim match As Match

        linesInSectionsRead = New Dictionary(Of String, String)()
        ' A missing file yields an empty dictionary, not an error.
        If Not File.Exists(fileName) Then
            Return linesInSectionsRead
        End If

        Using fstream As FileStream = File.OpenRead(fileName)
            ' The default is UTF-8, but the byte order mark is honored, so UTF-16 files from the
            ' direct methods read correctly.
            Using sreader As New StreamReader(fstream, System.Text.Encoding.UTF8, True, 1024)
                currentSectionName = String.Empty
                sectionFound = False

                linesInSection = sreader.ReadLine()
                Do While linesInSection IsNot Nothing
                    ' Only a whole line "[...]" counts as a header, so a value holding "[...]" does
                    ' not; the name runs from the first "[" to the last "]".
                    match = Regex.Match(linesInSection, "^\s*\[(?<section>.*)\]\s*$", RegexOptions.IgnoreCase)
                    If match.Success AndAlso sectionFound Then
                        Exit Do
                    End If

                    If match.Success Then
                        currentSectionName = match.Groups.Item("section").Value
                        ' Section names compare case-insensitively here, unlike in the other
                        ' readers.
                        sectionFound = String.Compare(sectionName, currentSectionName, True) = 0
                    ElseIf sectionFound Then
                        ' The greedy match splits at the last "=", e.g. "a=b=c" gives key "a=b"
                        ' and value "c". Comment lines with "=" are read too, and keys and values
                        ' are untrimmed.
                        match = Regex.Match(linesInSection, "(?<left>.*)=(?<right>.*)", RegexOptions.IgnoreCase)
                        If match.Success Then
                            ' A repeated key keeps the last value.
                            linesInSectionsRead.Item(match.Groups.Item("left").Value) = match.Groups.Item("right").Value
                        End If
                    End If
                    linesInSection = sreader.ReadLine()
                Loop
            End Using
        End Using

        Return linesInSectionsRead
    End Function

    Public Function ReadSectionNames(ByRef SectionNames() As String, ByRef Nbr As Short) As Boolean
        Const CMaxBufferSize As Integer = 32767
        ' The system fills this buffer with names each ended by a null, and the list ends with a
        ' second null.
        Dim SecNames As New FixedLengthString(CMaxBufferSize)
        Dim n As Short
        ' This always uses the system routine, whatever bUseOpenFile says.
        Dim result As Integer = GetPrivateProfileSectionNames(SecNames.Value, Len(SecNames.Value), mvarName)

        Dim pnext As Integer
        Dim pstart As Integer
        pstart = 1
        Do
            pnext = InStr(pstart, SecNames.Value, (Chr(0)))
            ' An empty name or no null ends the list, e.g. "A\0B\0\0" gives A and B with Nbr 2.
            If pnext = 0 Or pnext = pstart Then
                Exit Do
            End If
            ReDim Preserve SectionNames(n)
            SectionNames(n) = Mid$(SecNames.Value, pstart, pnext - pstart)
            n = n + 1
            pstart = pnext + 1
        Loop
        ' With no sections, Nbr is 0 and SectionNames is left as passed.
        Nbr = n
        Return True
    End Function

    Private Function ReadDirectSectionNames(ByRef SectionNames() As String, ByRef Nbr As Short) As Boolean
        Dim s As String
        Dim secs() As String
        Dim n As Short

        Try
            Dim streader As New System.IO.StreamReader(Me.mvarName)
            s = streader.ReadToEnd()
            streader.Close()
        Catch ex As Exception
            Nbr = 0
            Return False
        End Try

        ' The text before the first "[" is also an element and gets counted, e.g.
        ' "[A]\r\nk=1\r\n[B]" gives "", "A" and "B" with Nbr 3. A "[" inside a value also starts a
        ' name.
        secs = s.Split(New Char() {"["c})
        Nbr = secs.Length

        n = 0
        For Each sec As String In secs
            Dim t As String() = sec.Split(New Char() {"]"c})
            ReDim Preserve SectionNames(n)
            SectionNames(n) = t(0)
            n += 1
        Next

        Return True
    End Function

    Public Function WriteSection(ByVal Section As String, ByRef Nbr As Short, ByRef TabLeft() As String, ByRef TabRight() As String) As Boolean
        Dim s As String
        If Me.bUseOpenFile Then
            ' Direct mode goes to WriteSectionDirect, which handles Nbr 0 itself.
            Return Me.WriteSectionDirect(Section, Nbr, TabLeft, TabRight)
        ElseIf Nbr = 0 Then
            Return Me.DeleteSection(Section)
        Else
            Dim j As Short

            For j = 0 To (Nbr - 1)
                ' Each "key=value" ends with a null and the block ends with a second null, e.g.
                ' "a=1\0b=2\0\0". The system replaces the section's keys with this block.
                s = s & TabLeft(j) & "=" & TabRight(j) & Chr(0)
            Next

            s = s & Chr(0)

            Return (WritePrivateProfileSection(Section, s, Me.mvarName) <> 0)
        End If
    End Function

    Public Function WriteSectionDirect(ByVal Section As String, ByRef Nbr As Short, ByRef TabLeft() As String, ByRef TabRight() As String) As Boolean
        Dim stwriter As System.IO.StreamWriter
        If Nbr = 0 Then
            Return Me.DeleteSectionDirect(Section)
        End If


        ' The old section is removed first, as the Windows API mode replaces its keys; in append
        ' mode, the header and lines then go after the current end of the file.
        If Not Me.DeleteSectionDirect(Section) Then Return False
        Try
            Dim text As String = If(File.Exists(Me.mvarName), File.ReadAllText(Me.mvarName), "")
            ' MVSWITCH STREAMWRITER
            stwriter = New System.IO.StreamWriter(Me.mvarName, True, _cMyEncoding)
            ' A last line without a line end is closed first, so the header starts its own line.
            If text <> "" And Right(text, 1) <> vbLf Then stwriter.WriteLine()

            Dim j As Short
            stwriter.WriteLine("[" & Section & "]")
            For j = 0 To (Nbr - 1)
                stwriter.WriteLine(TabLeft(j) & "=" & TabRight(j))
            Next
            stwriter.Flush()
            stwriter.Close()
            stwriter.Dispose()
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Enumerations

    Private Enum EFINDKEY
        ''' <summary>
        ''' pstart is the key line's first character and pnext the first character of the following
        ''' line.
        ''' </summary>
        EFK_OK
        ''' <summary>
        ''' pstart = pnext marks the insertion point, either the next section header or the end of
        ''' the text.
        ''' </summary>
        EFK_KEY_NOT_FOUND_IN_SECTION
        ''' <summary>
        ''' pstart and pnext are not set.
        ''' </summary>
        EFK_SECTION_NOT_FOUND
    End Enum

    Private Enum ELabel
        EWriteString
        EReadString
    End Enum
End Class
