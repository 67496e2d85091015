' Decoding is deliberately left out: the key HashSign hides is not to be decoded here, so Decrypt
' raises NotSupportedException and HashSign.Sign and Verify fail cleanly through GError.
''' <summary>
''' Decodes the strings the library hides, such as HashSign's private key.
''' </summary>
Public Class GCryptor
    Public Enum ECryptorCodingType
        ECCTrsa
    End Enum

    Private ReadOnly _codingType As ECryptorCodingType

    Public Sub New(ByVal codingType As ECryptorCodingType)
        _codingType = codingType
    End Sub

    Public Function Decrypt(ByVal text As String) As String
        Throw New NotSupportedException("Decoding (" & _codingType.ToString() & ") is not available in this build.")
    End Function
End Class
