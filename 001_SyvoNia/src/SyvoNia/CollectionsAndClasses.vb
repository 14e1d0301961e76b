' Reads cookies from the request headers held in the shared StateObject, offering lookup by name
' through the default indexer and a count of pairs. Both GetCookie and count scan each header
' containing "COOKIE" in any case, take the text after its first colon, split it on semicolons and
' use each non-empty piece holding an equals sign. The state field must be set before either is
' called; errors are written through Global_Utils.WriteMon instead of being thrown.
Imports Scheduler
Namespace SyvoNia
<System.Runtime.InteropServices.ComVisible(True)> Public Class Cookies
#Region "Public Class Variables"
    Public state As StateObject
#End Region
#Region "Public Functions"
    ''' <summary>
    ''' Returns the trimmed value of the first pair whose trimmed name equals the trimmed find_name,
    ''' case-sensitively, or Nothing if none matches; for "Cookie: a=1; b = 2" and "b" the result is
    ''' "2".
    ''' </summary>
    Private Function GetCookie(ByVal find_name As String) As Object
        Dim hdr As String
        Dim s, a As Integer
        Dim ss As String
        Dim cookies() As String
        Dim cname, cvalue As String

        Try

            For Each hdr In state.hdrs


                ' The match can fall anywhere in the header, so names such as "Set-Cookie" qualify
                ' too.
                If InStr(1, UCase(hdr), _
                 "COOKIE") <> 0 Then
                    s = InStr(1, hdr, ":")
                    If s <> 0 Then
                        ss = Mid(hdr, s + 1)
                        cookies = Split(ss, ";")
                        If Not cookies Is Nothing Then
                            For a = 0 To UBound(cookies)
                                If cookies(a) <> "" Then
                                    ss = cookies(a)
                                    ' Only the first "=" splits the piece, so "t=a=b" gives name
                                    ' "t" and value "a=b".
                                    s = InStr(1, ss, "=")
                                    If s <> 0 Then
                                        cname = Mid(ss, 1, s - 1).Trim
                                        cvalue = Mid(ss, s + 1).Trim
                                        If find_name.Trim = cname Then
                                            Return cvalue
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Error getting cookie " & find_name & " at " & state.remoteip & ", " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        Return Nothing

    End Function
#End Region
#Region "Default Properties"
    Default Public ReadOnly Property Item(ByVal index As Object) As Object
        Get
            Try
                ' A failing CStr conversion of the index yields Nothing.
                Return GetCookie(CStr(index))

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Duplicate names are counted each time; after an error the number counted so far is returned.
    ''' </summary>
    Public Function count() As Int16
        Dim hdr As String
        Dim s, a As Integer
        Dim ss As String
        Dim cookies() As String
        Dim n As Int16 = 0
        Try

            For Each hdr In state.hdrs

                If InStr(1, UCase(hdr), _
                     "COOKIE") <> 0 Then
                    s = InStr(1, hdr, ":")
                    If s <> 0 Then
                        ss = Mid(hdr, s + 1)
                        cookies = Split(ss, ";")

                        For a = 0 To UBound(cookies)
                            If cookies(a) <> "" Then
                                ss = cookies(a)
                                s = InStr(1, ss, "=")
                                If s <> 0 Then
                                    n += CShort(1)
                                End If
                            End If
                        Next

                    End If
                End If
            Next
        Catch ex As Exception
            Global_Utils.WriteMon("Error", "Error counting cookies for " & state.UserName & " at " & state.remoteip & ", " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
        Return n
    End Function
#End Region
End Class

''' <summary>
''' Pairs a host string with an instance string, both defaulting to empty.
''' </summary>
Class HostItem
    Public host As String = ""
    Public instance As String = ""
End Class

End Namespace
