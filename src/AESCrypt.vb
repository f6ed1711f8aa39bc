''' <summary>
''' Encrypts and decrypts text with AES. The key is the first bits/8 bytes of the SHA-256 hash of
''' the key string's UTF-16 bytes, so bits 128 uses 16 of the 32 hash bytes. Encrypt puts the random
''' IV in front of the ciphertext and Base64-encodes both. Decrypt takes the first 16 bytes back as
''' IV, so both sides must pass the same bits and key.
''' </summary>
Public Module AESCrypt
    Public Function Encrypt(bits As Integer, text As String, key As String) As String
        Using cipher As Aes = Aes.Create
            cipher.Key = SHA256.Create.ComputeHash(Encoding.Unicode.GetBytes(key)).Take(bits \ 8).ToArray
            Dim data As Byte() = Encoding.Unicode.GetBytes(text)
            Return Convert.ToBase64String(cipher.IV.Concat(cipher.CreateEncryptor.TransformFinalBlock(data, 0, data.Length)).ToArray)
        End Using
    End Function

    Public Function Decrypt(bits As Integer, text As String, key As String) As String
        Dim data As Byte() = Convert.FromBase64String(text)
        Using cipher As Aes = Aes.Create
            cipher.Key = SHA256.Create.ComputeHash(Encoding.Unicode.GetBytes(key)).Take(bits \ 8).ToArray
            cipher.IV = data.Take(16).ToArray
            Return Encoding.Unicode.GetString(cipher.CreateDecryptor.TransformFinalBlock(data, 16, data.Length - 16))
        End Using
    End Function
End Module
