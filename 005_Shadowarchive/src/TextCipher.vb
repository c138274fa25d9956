Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Text kept encrypted with AES (Rijndael, CBC): the key is derived from a pass phrase and a salt
''' (PBKDF2 with the given iterations), the cipher text is Base64.
''' </summary>
Friend NotInheritable Class TextCipher

    Friend Shared Function Decrypt(ByVal cipherText As String, ByVal passPhrase As String, ByVal saltValue As String, ByVal passwordIterations As Integer, ByVal initVector As String, ByVal keySize As Integer) As String
        Using derive As New Rfc2898DeriveBytes(passPhrase, Encoding.ASCII.GetBytes(saltValue), passwordIterations)
            Using aes As New RijndaelManaged()
                aes.Mode = CipherMode.CBC
                Using decryptor As ICryptoTransform = aes.CreateDecryptor(derive.GetBytes(keySize \ 8), Encoding.ASCII.GetBytes(initVector))
                    Dim data() As Byte = Convert.FromBase64String(cipherText)
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 0, data.Length))
                End Using
            End Using
        End Using
    End Function

End Class
