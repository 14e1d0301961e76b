' The web server's per-request state: one per accepted connection (Web_Server.AcceptCallback) or remote-access client.
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text

Namespace Scheduler
Public Class StateObject
    Public Const BufferSize As Integer = 8192
    Public workSocket As Socket = Nothing
    Public buffer(BufferSize - 1) As Byte
    Public bytesRead As Integer
    ' connection number (0..399) and the number of the last read, for the byte total of a request
    Public index As Integer
    Public PreIndex As Integer = -1
    Public TotalBytes As Integer
    ' 0 for a local socket, else the remote-access client the request came through
    Public MYHSClientID As Integer
    Public remoteip As String = ""
    ' request line and header lines (1-based), then "" once all headers are read
    Public hdrs As New Collection
    Public post_data As New StringBuilder
    Public post_len As Integer
    Public post_array As Byte() = New Byte() {}
    Public post_array_length As Integer
    Public file_index As Integer
    Public boundary As String = ""
    ' form fields of a post
    Public lPairs As Integer
    Public tPair() As HomeSeerAPI.Pair = New HomeSeerAPI.Pair() {}
    Public redirect As String = ""
    Public end_processing As Boolean
    Public content_type As String = ""
    ' sends still to finish before the socket is closed (below 0 closes it)
    Public disconnect As Integer
    Public returnErrorCode As String = ""
    Public UserName As String = ""
    Public UserRights As Integer
    Public DevBookmark As Integer
    Public htmlpage As String = ""
    Public Link As String = ""
    Public _IsSSL As Boolean
    Public _tcpclientssl As TcpClient
    Public _SSLStream As SslStream
End Class
End Namespace
