Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Reads settings that were encrypted with OpenSSL: AES-256-CBC, with key and IV derived by
''' PBKDF2-SHA256 (10000 iterations) from the caller's key string, in OpenSSL's salted base64 form
''' ("Salted__", 8 bytes of salt, then the cipher text). A value is made with
''' openssl enc -aes-256-cbc -pbkdf2 -md sha256 -iter 10000 -salt -a -A -pass pass:KEY
''' </summary>
Public Class Common
    Private Const SaltHeader As String = "Salted__"
    Private Const Iterations As Integer = 10000

    ''' <summary>
    ''' Returns "" for an empty value and for a value that does not decrypt with the key.
    ''' </summary>
    Public Function DecryptInfo(ByVal value As String, ByVal key As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Try
            Dim data As Byte() = Convert.FromBase64String(value.Trim())
            If data.Length <= 16 OrElse Encoding.ASCII.GetString(data, 0, 8) <> SaltHeader Then Return ""
            Dim salt(7) As Byte
            Array.Copy(data, 8, salt, 0, 8)
            Using derive As New Rfc2898DeriveBytes(key, salt, Iterations, HashAlgorithmName.SHA256), cipher As Aes = Aes.Create()
                Dim keyAndIV As Byte() = derive.GetBytes(48)
                cipher.Key = keyAndIV.Take(32).ToArray()
                cipher.IV = keyAndIV.Skip(32).ToArray()
                Using decryptor As ICryptoTransform = cipher.CreateDecryptor()
                    Return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(data, 16, data.Length - 16))
                End Using
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
