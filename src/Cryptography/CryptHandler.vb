Namespace Cryptography
    ''' <summary>
    ''' Encrypts short values (license settings, the sensei password) with AES-GCM under a key
    ''' string, as Base64 text. Decrypting with another key than the one that encrypted throws.
    ''' </summary>
    Public Class CryptHandler

        Private Const NonceSize As Integer = 12
        Private Const TagSize As Integer = 16

        Public Shared Function Encrypt(ByVal value As String, ByVal key As String) As String
            Dim plain As Byte() = System.Text.Encoding.UTF8.GetBytes(value)
            Dim nonce As Byte() = System.Security.Cryptography.RandomNumberGenerator.GetBytes(NonceSize)
            Dim cipher(plain.Length - 1) As Byte
            Dim tag(TagSize - 1) As Byte
            Using aes = NewAesGcm(key)
                aes.Encrypt(nonce, plain, cipher, tag)
            End Using
            Return Convert.ToBase64String(nonce.Concat(tag).Concat(cipher).ToArray())
        End Function

        Public Shared Function Decrypt(ByVal value As String, ByVal key As String) As String
            Dim data As Byte() = Convert.FromBase64String(value)
            Dim cipher As Byte() = data.Skip(NonceSize + TagSize).ToArray()
            Dim plain(cipher.Length - 1) As Byte
            Using aes = NewAesGcm(key)
                aes.Decrypt(data.Take(NonceSize).ToArray(), cipher, data.Skip(NonceSize).Take(TagSize).ToArray(), plain)
            End Using
            Return System.Text.Encoding.UTF8.GetString(plain)
        End Function

        ''' <summary>
        ''' The AES key is the SHA-256 hash of the key string.
        ''' </summary>
        Private Shared Function NewAesGcm(ByVal key As String) As System.Security.Cryptography.AesGcm
            Dim keyBytes As Byte() = System.Security.Cryptography.SHA256.HashData(System.Text.Encoding.UTF8.GetBytes(key))
            Return New System.Security.Cryptography.AesGcm(keyBytes, TagSize)
        End Function

    End Class
End Namespace
