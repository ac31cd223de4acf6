Imports System.Security.Cryptography
''' <summary>
''' Licence check of C_Machine: turns the hex text of ZFM_Machine.SN_Code into bytes and decrypts
''' them with the key held here. Wrong or malformed input throws or gives other text.
''' </summary>
Public Class HexEncrypt
    Private ReadOnly Key As Byte() = {&H5A, &H13, &HC7, &H2E, &H91, &H4B, &HF0, &H68, &H3D, &HA2, &H17, &HE9, &H84, &H26, &HBB, &H71}
    Private ReadOnly IV As Byte() = {&H0E, &H9C, &H53, &HD8, &H21, &H6F, &HA4, &H3B, &HC2, &H75, &H19, &HE0, &H8D, &H46, &HFA, &H32}

    Public Function Decrypt(ByVal hexText As String) As String
        Dim b(hexText.Length \ 2 - 1) As Byte
        For i As Integer = 0 To b.Length - 1
            b(i) = Convert.ToByte(hexText.Substring(i * 2, 2), 16)
        Next
        Using aes As Aes = Aes.Create()
            Using dec As ICryptoTransform = aes.CreateDecryptor(Key, IV)
                Return System.Text.Encoding.UTF8.GetString(dec.TransformFinalBlock(b, 0, b.Length))
            End Using
        End Using
    End Function
End Class
