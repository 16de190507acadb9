Imports System.Security.Cryptography
Imports System.Text
''' <summary>
''' Decrypts a registration code: the first 16 bytes are the IV, the rest AES data under a key
''' hashed from the passphrase.
''' </summary>
Public Class AES
    Private key() As Byte

    Public Sub New(ByVal passphrase As String)
        Using sha As SHA256 = SHA256.Create()
            key = sha.ComputeHash(Encoding.UTF8.GetBytes(passphrase))
        End Using
    End Sub

    Public Function Decrypt(ByVal bytes() As Byte) As String
        Using a As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
            a.Key = key
            a.IV = bytes.Take(16).ToArray
            Using dec As ICryptoTransform = a.CreateDecryptor()
                Return Encoding.UTF8.GetString(dec.TransformFinalBlock(bytes, 16, bytes.Length - 16))
            End Using
        End Using
    End Function
End Class
