' Keeps values in a VB Collection under string keys, with a second Collection recording each key
' passed to Add. Errors are not raised: Add and remove ignore them, and reading a missing index
' yields Nothing with the error number left in LastError.
Imports System.Runtime.InteropServices

Namespace SyvoNia
<ComVisible(True)> Public Class QueryString
    Private items As Collection = Nothing
    Private keys As Collection = Nothing
    Public LastError As Short
    Public Sub remove(ByRef index As Object)
        On Error Resume Next
        items.Remove(index)
    End Sub
    Default Public Property Item(ByVal index As Object) As Object
        Get
            Try
                Item = items(index)
            Catch ex As Exception
                LastError = Err.Number
                Item = Nothing
            End Try
        End Get
        Set(ByVal Value As Object)
        End Set
    End Property

    Public Function count() As Short
        count = items.Count
    End Function

    Public Sub Add(ByRef Item As Object, ByRef key As String)
        On Error Resume Next
        items.Add(Item, key)
        keys.Add(key)
    End Sub

    Public Sub New()
        MyBase.New()
        items = New Collection
        keys = New Collection
    End Sub

End Class
End Namespace
