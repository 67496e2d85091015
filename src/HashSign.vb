Imports System.Security.Cryptography
Imports GBasicCS

Public Class HashSign
    Private Const PRIVATE_KEY_CRYPTOR As String = "<ENCRYPTED_PRIVATE_KEY>"


    Private Shared _rsa As RSACryptoServiceProvider
    ''' <summary>
    ''' Decrypts the key only on first access, then reuses the same provider for every later Sign
    ''' and Verify call. The provider is kept only once its key is imported, so a failed or
    ''' concurrent first call never leaves one with a generated key.
    ''' </summary>
    Private Shared ReadOnly Property Rsa() As RSACryptoServiceProvider
        Get
            If _rsa Is Nothing Then
                Dim cryptor As New GCryptor(GCryptor.ECryptorCodingType.ECCTrsa)
                Dim key As String
                key = cryptor.Decrypt(PRIVATE_KEY_CRYPTOR)
                Dim provider As New RSACryptoServiceProvider()
                provider.FromXmlString(key)
                _rsa = provider
            End If
            Return _rsa
        End Get
    End Property

    ''' <summary>
    ''' Any failure, including a key that cannot be decrypted or parsed, is logged, and the function
    ''' then returns Nothing.
    ''' </summary>
    Public Shared Function Sign(ByVal originalData() As Byte) As String
        Try
            ' The digest is SHA-256; Verify must use the same hash name or every check fails.
            Return Convert.ToBase64String(Rsa.SignData(originalData, "SHA256"))
        Catch ex As Exception
            GGlobal.GBI.Error.InitWithStringAndLog(TraceLevel.ErrTrace0, ex.ToString, "HashSign", "Sign", "", "")
        End Try
    End Function

    Public Shared Function Verify(ByVal originalData() As Byte, ByVal signature As String) As Boolean
        Try
            ' A signature that is not valid Base64 throws, and is reported as False just like a
            ' mismatch.
            Dim ret As Boolean = Rsa.VerifyData(originalData, "SHA256", Convert.FromBase64String(signature))
            If Not ret Then
                GGlobal.GBI.Error.InitWithStringAndLog(TraceLevel.ErrTrace0, "Signature does not match", "HashSign", "Verify", signature, "")
            End If
            Return ret
        Catch ex As Exception
            GGlobal.GBI.Error.InitWithStringAndLog(TraceLevel.ErrTrace0, ex.ToString, "HashSign", "Verify", signature, "")
            Return False
        End Try
    End Function

End Class
