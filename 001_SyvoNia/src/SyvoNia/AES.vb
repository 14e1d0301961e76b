Imports System.Security.Cryptography
Imports System.Text

Namespace SyvoNia
''' <summary>
''' AES-256 (CBC) with a key drawn from a pass phrase (SHA-256 of it). The cipher text is the
''' random IV (16 bytes) followed by the encrypted bytes; base64 for text.
''' </summary>
Public Class AES
    Private ReadOnly bKey As Byte()

    Public Sub New(ByVal sPassPhrase As String)
        Using sha As SHA256 = SHA256.Create()
            bKey = sha.ComputeHash(Encoding.UTF8.GetBytes(If(sPassPhrase, "")))
        End Using
    End Sub

    Public Function Encrypt(ByVal bData As Byte()) As Byte()
        Using a As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
            a.Key = bKey
            a.GenerateIV()
            Using enc = a.CreateEncryptor()
                Dim c As Byte() = enc.TransformFinalBlock(bData, 0, bData.Length)
                Dim r(a.IV.Length + c.Length - 1) As Byte
                Buffer.BlockCopy(a.IV, 0, r, 0, a.IV.Length)
                Buffer.BlockCopy(c, 0, r, a.IV.Length, c.Length)
                Return r
            End Using
        End Using
    End Function

    Public Function DecryptToBytes(ByVal bData As Byte()) As Byte()
        Using a As System.Security.Cryptography.Aes = System.Security.Cryptography.Aes.Create()
            a.Key = bKey
            Dim iv(15) As Byte
            Buffer.BlockCopy(bData, 0, iv, 0, 16)
            a.IV = iv
            Using dec = a.CreateDecryptor()
                Return dec.TransformFinalBlock(bData, 16, bData.Length - 16)
            End Using
        End Using
    End Function

    ''' <summary>"" when the text is not base64 or not encrypted with this key.</summary>
    Public Function DecryptFromBase64(ByVal sText As String) As String
        Try
            Return Encoding.UTF8.GetString(DecryptToBytes(Convert.FromBase64String(sText)))
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
End Namespace
