''' <summary>
''' Derives a Triple DES key and IV from a passphrase and converts Unicode text to and from Base64
''' ciphertext, so decrypting needs the same passphrase that encrypted.
''' </summary>
Public NotInheritable Class Simple3Des

    Private TripleDes As New TripleDESCryptoServiceProvider

    Sub New(ByVal key As String)

        Dim Hash() As Byte = New SHA256Managed().ComputeHash(Text.Encoding.Unicode.GetBytes(key))

        TripleDes.Key = Hash.Take(TripleDes.KeySize \ 8).ToArray()
        ' Key and IV both take the leading bytes of one SHA-256 hash, so with the default sizes
        ' the IV equals the first 8 of the 24 key bytes.
        TripleDes.IV = Hash.Take(TripleDes.BlockSize \ 8).ToArray()

    End Sub

    Public Function EncryptData(ByVal plaintext As String) As String

        Dim PlainBytes() As Byte = Text.Encoding.Unicode.GetBytes(plaintext)
        Return Convert.ToBase64String(TripleDes.CreateEncryptor().TransformFinalBlock(PlainBytes, 0, PlainBytes.Length))

    End Function

    Public Function DecryptData(ByVal encryptedtext As String) As String

        Dim EncryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)
        Return Text.Encoding.Unicode.GetString(TripleDes.CreateDecryptor().TransformFinalBlock(EncryptedBytes, 0, EncryptedBytes.Length))

    End Function

End Class
