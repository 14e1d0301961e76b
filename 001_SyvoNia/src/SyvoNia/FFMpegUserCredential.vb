' Holds a user name, a password kept as a SecureString and an optional domain; the two-argument
' constructor leaves Domain as Nothing.
Imports System.Security

Namespace SyvoNia
Public Class FFMpegUserCredential
    Public Property UserName As String
    Public Property Password As SecureString
    Public Property Domain As String

    Public Sub New(userName As String, password As SecureString)
        Me.UserName = userName
        Me.Password = password
    End Sub

    Public Sub New(userName As String, password As SecureString, domain As String)
        Me.UserName = userName
        Me.Password = password
        Me.Domain = domain
    End Sub
End Class
End Namespace
