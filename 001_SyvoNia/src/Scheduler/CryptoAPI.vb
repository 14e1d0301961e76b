' Encryption of stored secrets (passwords in settings and users.cfg, "ENC" scripts): AES with a key
' made from the password and the key modifier; the text form is Base64.
Imports System.Security.Cryptography
Imports System.Text

Namespace Scheduler

Public Class CryptoAPI

    Private Shared ReadOnly Salt As Byte() = Encoding.ASCII.GetBytes("CryptoAPI.salt")

    Private Shared Function MakeAes(ByVal sPassword As String, ByVal sModifier As String) As Aes
        Dim aesAlg As Aes = Aes.Create()
        Using kdf As New Rfc2898DeriveBytes(If(sPassword, "") & "|" & If(sModifier, ""), Salt, 1000)
            aesAlg.Key = kdf.GetBytes(32)
            aesAlg.IV = kdf.GetBytes(16)
        End Using
        Return aesAlg
    End Function

    Public Shared Function EncryptData(ByVal sText As String, ByVal sPassword As String, Optional ByVal sModifier As String = "", Optional ByVal sReserved As String = "") As String
        If sText Is Nothing Then sText = ""
        Using aesAlg As Aes = MakeAes(sPassword, sModifier), enc As ICryptoTransform = aesAlg.CreateEncryptor()
            Dim b() As Byte = Encoding.UTF8.GetBytes(sText)
            Return Convert.ToBase64String(enc.TransformFinalBlock(b, 0, b.Length))
        End Using
    End Function

    ''' <summary>
    ''' "" when the text is not of EncryptData with this password and modifier.
    ''' </summary>
    Public Shared Function DecryptData(ByVal sText As String, ByVal sPassword As String, Optional ByVal sModifier As String = "", Optional ByVal sReserved As String = "") As String
        If String.IsNullOrEmpty(sText) Then Return ""
        Try
            Using aesAlg As Aes = MakeAes(sPassword, sModifier), dec As ICryptoTransform = aesAlg.CreateDecryptor()
                Dim b() As Byte = Convert.FromBase64String(sText)
                Return Encoding.UTF8.GetString(dec.TransformFinalBlock(b, 0, b.Length))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class

End Namespace
