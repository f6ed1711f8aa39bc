''' <summary>
''' Makes RSA key pairs as XML strings, public only and with private parameters, and decrypts Base64
''' text with the private XML key. The True flag selects OAEP padding, and the result is read as
''' UTF-16. The imported key, not bits, fixes the key size used.
''' </summary>
Public Module RSACrypt
    Public Class Key
        Public public_key As String
        Public privat_key As String
    End Class

    Public Function Create_RSA_Key(bits As Integer) As Key
        Using rsa As New RSACryptoServiceProvider(bits)
            Return New Key With {.public_key = rsa.ToXmlString(False), .privat_key = rsa.ToXmlString(True)}
        End Using
    End Function

    Public Function RSA_ent(text As String, privat_key As String, bits As Integer) As String
        Using rsa As New RSACryptoServiceProvider(bits)
            rsa.FromXmlString(privat_key)
            Return Encoding.Unicode.GetString(rsa.Decrypt(Convert.FromBase64String(text), True))
        End Using
    End Function
End Module
