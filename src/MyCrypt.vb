Imports System.Security.Cryptography
''' <summary>
''' Decrypts the "#"-marked password of the registry settings: base64 text, TripleDES keyed by the
''' MD5 hash of the key text.
''' </summary>
Public Class MyCrypt
    Public Function Decrypt(ByVal text As String, ByVal key As String) As String
        Using des As New TripleDESCryptoServiceProvider
            des.Key = MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(key))
            des.Mode = CipherMode.ECB
            Dim b As Byte() = Convert.FromBase64String(text)
            Return System.Text.Encoding.UTF8.GetString(des.CreateDecryptor().TransformFinalBlock(b, 0, b.Length))
        End Using
    End Function
End Class
