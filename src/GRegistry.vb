''' <summary>
''' Reads, writes and deletes named values under one registry subkey, given by Init as a root key
''' and path; the constructor leaves the root at HKEY_NONE, for which each read, write and delete
''' fails at once. Each operation opens the subkey, acts, closes the handle, and on failure logs a
''' warning through GGlobal.GBI.Error.Init with Path\Key, returning False. ReadBinary and ReadLong
''' open read-only, while ReadString, WriteString and Delete call RegCreateKey, creating a missing
''' subkey. ReadString treats a size below 2 as missing and drops the terminating null: a size of 4
''' keeps 3 characters.
''' </summary>
Public Class GRegistry
    ''' <summary>
    ''' Values are 0, 1, 2, the message codes of the registry's domain.
    ''' </summary>
    Private Enum EGregistry
        ErrWriteString
        EErrDelete
        EerrReadString
    End Enum

    Public Hkey As GDeclaration.HKEY_REGISTRY
    Public Path As String

    Public Function Init(ByRef Key As GDeclaration.HKEY_REGISTRY, ByRef Chemin As String) As Boolean
        Me.Hkey = Key
        Me.Path = Chemin
        Init = True
    End Function

    Public Function ReadBinary(ByRef Key As String, ByRef Value As String) As Boolean
        Dim Ret As Boolean, Hkey As Integer, RetStr As String
        Dim Cpt As Integer

        Ret = True

        If Me.Hkey = GDeclaration.HKEY_REGISTRY.HKEY_NONE Then Ret = False

        If Ret = True Then
            ' KEY_QUERY_VALUE opens the key read-only and fails if the key is missing.
            If RegOpenKeyEx(Me.Hkey, Me.Path, 0, KEY_QUERY_VALUE, Hkey) = 0 Then
                ' Sizing call: Cpt receives the byte count of the data, with no terminator to drop;
                ' 0 means missing or empty.
                RegQueryValueEx(Hkey, Key, 0, REG_BINARY, 0, Cpt)
                If Cpt < 1 Then
                    Ret = False
                Else
                    RetStr = New String(" "c, Cpt + 1)
                    RegQueryValueEx(Hkey, Key, 0, REG_BINARY, RetStr, Cpt)
                    Value = Left(RetStr, Cpt)
                End If
                RegCloseKey(Hkey)
            Else
                Ret = False
            End If
        End If

        If Ret = False Then
            GGlobal.GBI.Error.Init(MMessage, EGBDomain.EGBDGRegistry, EGregistry.EerrReadString, GDeclaration.EErrorLevel.EELWarning, "GRegistry", "ReadBinary", Me.Path + "\" + Key, "", 0, "")
        End If

        ReadBinary = Ret
    End Function

    Public Function ReadLong(ByRef Key As String, ByRef Value As Integer) As Boolean
        Dim Ret As Boolean, Hkey As Integer, RegType As Integer
        Dim RetLong As Integer, Test As Integer

        Ret = True

        If Me.Hkey = GDeclaration.HKEY_REGISTRY.HKEY_NONE Then Ret = False

        If Ret = True Then
            ' KEY_QUERY_VALUE opens the key read-only and fails if the key is missing.
            If RegOpenKeyEx(Me.Hkey, Me.Path, 0, KEY_QUERY_VALUE, Hkey) = 0 Then
                Test = 4
                If RegQueryValueEx(Hkey, Key, 0, RegType, RetLong, Test) = 0 Then
                    ' Types other than REG_DWORD leave Value unchanged but still return True.
                    If RegType = REG_DWORD Then Value = RetLong
                Else
                    Ret = False
                End If

                RegCloseKey(Hkey)

            Else
                Ret = False
            End If
        End If

        'display error for the Read
        If Ret = False Then
            GGlobal.GBI.Error.Init(MMessage, EGBDomain.EGBDGRegistry, EGregistry.EerrReadString, GDeclaration.EErrorLevel.EELWarning, "GRegistry", "ReadLong", Me.Path + "\" + Key, "", 0, "")
        End If

        ReadLong = Ret
    End Function

    Public Function ReadString(ByRef Key As String, ByRef Value As String) As Boolean
        Dim Ret As Boolean, Hkey As Integer, RetStr As String
        Dim Cpt As Integer

        Ret = True

        If Me.Hkey = GDeclaration.HKEY_REGISTRY.HKEY_NONE Then Ret = False

        If Ret = True Then
            If RegCreateKey(Me.Hkey, Me.Path, Hkey) = 0 Then
                RegQueryValueEx(Hkey, Key, 0, REG_SZ, 0, Cpt)
                If Cpt < 2 Then
                    Ret = False
                Else
                    RetStr = New String(" "c, Cpt + 1)
                    RegQueryValueEx(Hkey, Key, 0, REG_SZ, RetStr, Cpt)
                    RetStr = Left(RetStr, Cpt - 1)
                    Value = RetStr
                End If
                RegCloseKey(Hkey)
            Else
                Ret = False
            End If
        End If

        'display error for the Read
        If Ret = False Then
            GGlobal.GBI.Error.Init(MMessage, EGBDomain.EGBDGRegistry, EGregistry.EerrReadString, GDeclaration.EErrorLevel.EELWarning, "GRegistry", "ReadString", Me.Path + "\" + Key, "", 0, "")
        End If

        ReadString = Ret
    End Function

    Public Function WriteString(ByRef Key As String, ByRef Value As String) As Boolean
        Dim Ret As Boolean, Hkey As Integer

        Ret = True

        If Me.Hkey = GDeclaration.HKEY_REGISTRY.HKEY_NONE Then Ret = False

        If Ret = True Then

            'Check for error
            'Write string value to registry
            If RegCreateKey(Me.Hkey, Me.Path, Hkey) Then
                'comment cela pourrait il foirer?
                Ret = False
            Else
                ' Size Len + 1 includes the terminating null. Nonzero results mean failure.
                If RegSetValueEx(Hkey, Key, 0, REG_SZ, Value, Len(Value) + 1) Then
                    'ou ici
                    Ret = False
                End If
                RegCloseKey(Hkey)
            End If
        End If

        If Ret = False Then
            GGlobal.GBI.Error.Init(MMessage, EGBDomain.EGBDGRegistry, EGregistry.ErrWriteString, GDeclaration.EErrorLevel.EELWarning, "GRegistry", "WriteString", Me.Path + "\" + Key, "", 0, "")
        End If

        WriteString = Ret
    End Function

    Public Function Delete(ByRef Key As String) As Boolean
        Dim Ret As Boolean, Hkey As Integer

        Ret = True

        If Me.Hkey = GDeclaration.HKEY_REGISTRY.HKEY_NONE Then Ret = False

        If Ret = True Then

            'Check for error
            If RegCreateKey(Me.Hkey, Me.Path, Hkey) Then
                'comment cela pourrait il foirer?
                Ret = False
            Else
                If RegDeleteValue(Hkey, Key) Then
                    'ou ici
                    Ret = False
                End If
                RegCloseKey(Hkey)
            End If
        End If

        If Ret = False Then
            GGlobal.GBI.Error.Init(MMessage, EGBDomain.EGBDGRegistry, EGregistry.EErrDelete, GDeclaration.EErrorLevel.EELWarning, "GRegistry", "Delete", Me.Path + "\" + Key, "", 0, "")
        End If

        Delete = Ret
    End Function

#Region "Initialisation et destruction"
    Private Sub Class_Initialize_()
        Hkey = GDeclaration.HKEY_REGISTRY.HKEY_NONE
        Path = ""
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_()
    End Sub

#End Region

End Class
