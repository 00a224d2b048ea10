' Encrypts strings to Base64 text and decrypts them back with AES under a single module-level key.
' EncryptString puts a freshly generated IV in front of the ciphertext. DecryptString takes the
' first 16 bytes back off as that IV, so it only reads text laid out the way EncryptString writes
' it.
Imports System.IO
Imports System.Security.Cryptography

Module CryptoFunctions

    Private ReadOnly key As String = "PLACEHOLDER-AES-KEY-32-CHARS-000" ' Must be 16, 24, or 32 bytes for AES

    Public Function EncryptString(ByVal input As String) As String
        Dim aesAlg As Aes = Aes.Create()
        ' The key string's UTF-8 bytes become the AES key, so its encoded length, not its
        ' character count, must be a valid AES key size, or this assignment throws.
        aesAlg.Key = System.Text.Encoding.UTF8.GetBytes(key)
        ' A new random IV on each call means encrypting the same input twice gives different
        ' output.
        aesAlg.GenerateIV()

        Dim iv = aesAlg.IV
        Dim encryptor = aesAlg.CreateEncryptor(aesAlg.Key, iv)

        Using msEncrypt As New MemoryStream()
            Using csEncrypt As New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
                Using swEncrypt As New StreamWriter(csEncrypt)
                    swEncrypt.Write(input)
                End Using
            End Using
            ' The array is read only after the writer and CryptoStream are disposed, because
            ' disposal flushes the final padded block; reading it earlier would lose that block.
            Dim encryptedContent = msEncrypt.ToArray()
            ' The buffer holds the IV followed by the ciphertext; for example, a 16-byte IV and 32
            ' cipher bytes give 48 bytes, which is 64 Base64 characters.
            Dim result = New Byte(iv.Length + encryptedContent.Length - 1) {}
            System.Buffer.BlockCopy(iv, 0, result, 0, iv.Length)
            System.Buffer.BlockCopy(encryptedContent, 0, result, iv.Length, encryptedContent.Length)
            Return System.Convert.ToBase64String(result)
        End Using
    End Function

    Public Function DecryptString(ByVal input As String) As String
        Dim full = System.Convert.FromBase64String(input)
        Dim iv = New Byte(15) {}
        ' The rest of the input after the 16-byte IV is ciphertext; input shorter than 16 bytes
        ' makes this upper bound invalid, so the call throws here.
        Dim cipher = New Byte(full.Length - iv.Length - 1) {}
        System.Buffer.BlockCopy(full, 0, iv, 0, iv.Length)
        System.Buffer.BlockCopy(full, iv.Length, cipher, 0, cipher.Length)

        Dim aesAlg As Aes = Aes.Create()
        aesAlg.Key = System.Text.Encoding.UTF8.GetBytes(key)
        aesAlg.IV = iv
        Dim decryptor = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV)

        Using msDecrypt As New MemoryStream(cipher)
            Using csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
                Using srDecrypt As New StreamReader(csDecrypt)
                    Return srDecrypt.ReadToEnd()
                End Using
            End Using
        End Using
    End Function

End Module
