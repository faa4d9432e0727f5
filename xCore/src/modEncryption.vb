Imports System.Security.Cryptography

Namespace xCore
    ''' <summary>AES-256 (CBC) with a key derived from a passphrase; the text is Base64 of salt, IV and cipher.</summary>
    Public Module modEncryption

        Private Const SaltSize As Integer = 16
        Private Const Iterations As Integer = 10000

        Private Function CreateAes(Passphrase As String, Salt As Byte()) As Aes
            Dim RTN As Aes = Aes.Create()
            RTN.KeySize = 256
            RTN.Key = New Rfc2898DeriveBytes(Passphrase, Salt, Iterations).GetBytes(32)
            Return RTN
        End Function

        Public Function Encrypt_AES256(PlainText As String, Passphrase As String) As String
            Dim Salt(SaltSize - 1) As Byte
            Using RNG As New RNGCryptoServiceProvider()
                RNG.GetBytes(Salt)
            End Using
            Using AES256 As Aes = CreateAes(Passphrase, Salt)
                AES256.GenerateIV()
                Dim Data As Byte() = Text.Encoding.UTF8.GetBytes(PlainText)
                Dim Cipher As Byte() = AES256.CreateEncryptor().TransformFinalBlock(Data, 0, Data.Length)
                Return Convert.ToBase64String(Salt.Concat(AES256.IV).Concat(Cipher).ToArray)
            End Using
        End Function

        Public Function Decrypt_AES256(CipherText As String, Passphrase As String) As String
            Dim Data As Byte() = Convert.FromBase64String(CipherText)
            Using AES256 As Aes = CreateAes(Passphrase, Data.Take(SaltSize).ToArray)
                AES256.IV = Data.Skip(SaltSize).Take(16).ToArray
                Dim Cipher As Byte() = Data.Skip(SaltSize + 16).ToArray
                Return Text.Encoding.UTF8.GetString(AES256.CreateDecryptor().TransformFinalBlock(Cipher, 0, Cipher.Length))
            End Using
        End Function

    End Module
End Namespace
