Imports System.Security.Cryptography
Imports System.Text
''' <summary>
''' Text encryption for the licence file: AES with a key and IV hashed from the password, salt and
''' iv texts; the result is Base64 text.
''' </summary>
Public Class CryptoAPI
    ''' <summary>
    ''' SHA-256 gives a 32-byte key, so AES-256, and MD5 gives the 16 bytes the IV needs. The same
    ''' three texts always give the same key and IV, which is what lets DecryptData undo
    ''' EncryptData. The order of joining (password then salt, iv then password) must stay as it is,
    ''' or existing text will not decrypt.
    ''' </summary>
    Private Shared Function MakeAes(ByVal password As String, ByVal salt As String, ByVal iv As String) As SymmetricAlgorithm
        Dim a As SymmetricAlgorithm = Security.Cryptography.Aes.Create()
        Using sha As SHA256 = SHA256.Create(), md As MD5 = MD5.Create()
            a.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(password & salt))
            a.IV = md.ComputeHash(Encoding.UTF8.GetBytes(iv & password))
        End Using
        Return a
    End Function

    Public Shared Function EncryptData(ByVal text As String, ByVal password As String, ByVal salt As String, ByVal iv As String) As String
        Using a As SymmetricAlgorithm = MakeAes(password, salt, iv), enc As ICryptoTransform = a.CreateEncryptor()
            Dim b() As Byte = Encoding.UTF8.GetBytes(text)
            Return Convert.ToBase64String(enc.TransformFinalBlock(b, 0, b.Length))
        End Using
    End Function

    Public Shared Function DecryptData(ByVal text As String, ByVal password As String, ByVal salt As String, ByVal iv As String) As String
        Using a As SymmetricAlgorithm = MakeAes(password, salt, iv), dec As ICryptoTransform = a.CreateDecryptor()
            ' Text that is not Base64 throws FormatException; a wrong password, salt or iv usually
            ' fails the padding check with a CryptographicException.
            Dim b() As Byte = Convert.FromBase64String(text)
            Return Encoding.UTF8.GetString(dec.TransformFinalBlock(b, 0, b.Length))
        End Using
    End Function
End Class
