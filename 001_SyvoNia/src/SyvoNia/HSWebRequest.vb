Imports System.Net
Imports System.Text

Namespace SyvoNia
''' <summary>One HTTP request; the reply body as text.</summary>
Public Class HSWebRequest
    ''' <summary>
    ''' sMethod GET or POST (sData the body, sContentType its type); with bShortTimeout the request
    ''' gives up after 5 s. "" when the request fails.
    ''' </summary>
    Public Function URLAction(ByVal sURL As String, ByVal sMethod As String, ByVal sData As String, ByVal sContentType As String, Optional ByVal bShortTimeout As Boolean = False) As String
        Try
            Dim req As HttpWebRequest = CType(WebRequest.Create(sURL), HttpWebRequest)
            req.Method = If(String.IsNullOrEmpty(sMethod), "GET", sMethod.ToUpper)
            req.Timeout = If(bShortTimeout, 5000, 100000)
            If req.Method = "POST" Then
                Dim b As Byte() = Encoding.UTF8.GetBytes(If(sData, ""))
                req.ContentType = If(String.IsNullOrEmpty(sContentType), "application/x-www-form-urlencoded", sContentType)
                req.ContentLength = b.Length
                Using rs = req.GetRequestStream()
                    rs.Write(b, 0, b.Length)
                End Using
            End If
            Using resp = req.GetResponse(), sr As New IO.StreamReader(resp.GetResponseStream())
                Return sr.ReadToEnd()
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function
End Class
End Namespace
