' An FTP client session for FTPFile (scripts): log in, change folder, list, delete, rename, put and get,
' on the framework's FtpWebRequest; MessageString holds the server's last reply.
Imports System.IO
Imports System.Net

Namespace SyvoNia

''' <summary>
''' No connection is held between calls: each operation builds a fresh FtpWebRequest from the host,
''' port, credentials, current folder and transfer mode, so Login and CloseConnection only change
''' flag_bool.
''' </summary>
Public Class clsFTP
    Private mHost As String
    Private mPort As Integer
    Private mCred As NetworkCredential
    ''' <summary>
    ''' This class tracks the current remote folder itself and prefixes it to every request path.
    ''' </summary>
    Private mDir As String = "/"
    Private mBinary As Boolean = True

    ''' <summary>
    ''' True while logged in (until CloseConnection).
    ''' </summary>
    Public flag_bool As Boolean
    Public MessageString As String = ""

    ''' <summary>
    ''' Nothing is contacted here; Login makes the first request.
    ''' </summary>
    Public Sub New(ByVal host As String, ByVal path As String, ByVal user As String, ByVal password As String, ByVal port As Integer)
        mHost = host
        mPort = port
        mCred = New NetworkCredential(user, password)
    End Sub

    Private Function Request(ByVal sFile As String, ByVal sMethod As String) As FtpWebRequest
        ' With mDir "/pub/" and file "a.txt" the path is "/pub/a.txt"; an empty file name
        ' addresses the folder itself as "/pub/".
        Dim sPath As String = mDir.TrimEnd("/"c) & "/" & If(sFile, "")
        Dim req As FtpWebRequest = CType(WebRequest.Create(New UriBuilder("ftp", mHost, mPort, sPath).Uri), FtpWebRequest)
        req.Credentials = mCred
        req.Method = sMethod
        req.UseBinary = mBinary
        Return req
    End Function

    ''' <summary>
    ''' Runs the request; False (reply in MessageString) when the server refuses it.
    ''' </summary>
    Private Function Run(ByVal req As FtpWebRequest, Optional ByRef sBody As String = Nothing) As Boolean
        Try
            Using resp As FtpWebResponse = CType(req.GetResponse, FtpWebResponse)
                Using sr As New StreamReader(resp.GetResponseStream)
                    ' The body is read for every command, although only listings use it.
                    sBody = sr.ReadToEnd
                End Using
                MessageString = resp.StatusDescription
            End Using
            Return True
        Catch ex As WebException
            ' A server refusal keeps the FTP reply text; when no FTP response came back, the
            ' exception message is used. Other exception types pass to the caller.
            MessageString = If(TryCast(ex.Response, FtpWebResponse)?.StatusDescription, ex.Message)
            Return False
        End Try
    End Function

    Public Function Login() As Boolean
        ' Asking for the working folder is what tests the credentials.
        flag_bool = Run(Request("", WebRequestMethods.Ftp.PrintWorkingDirectory))
        Return flag_bool
    End Function

    Public Function ChangeDirectory(ByVal sPath As String) As Boolean
        Dim sOld As String = mDir
        ' Absolute paths replace the folder and relative ones are appended, so "/pub" plus "in"
        ' gives "/pub/in".
        mDir = If(sPath.StartsWith("/"), sPath, mDir.TrimEnd("/"c) & "/" & sPath)
        ' The new folder is checked by listing it; if the server refuses, the previous folder is
        ' restored.
        If Run(Request("", WebRequestMethods.Ftp.ListDirectory)) Then Return True
        mDir = sOld
        Return False
    End Function

    Public Sub CloseConnection()
        flag_bool = False
    End Sub

    Public Sub SetBinaryMode(ByVal bBinary As Boolean)
        mBinary = bBinary
    End Sub

    Public Function GetFileList(ByVal sMask As String) As String()
        Dim sBody As String = ""
        If Not Run(Request("", WebRequestMethods.Ftp.ListDirectory), sBody) Then Throw New IOException(MessageString)
        ' The wildcard mask becomes a regex, so "*.TXT" turns into "^.*\.TXT$" and is matched
        ' case-insensitively; a Nothing mask matches every name.
        Dim pat As String = "^" & Text.RegularExpressions.Regex.Escape(If(sMask, "*")).Replace("\*", ".*").Replace("\?", ".") & "$"
        ' Splitting on both CR and LF and dropping empty entries handles CRLF and LF listings
        ' alike.
        Return sBody.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(f) Text.RegularExpressions.Regex.IsMatch(f, pat, Text.RegularExpressions.RegexOptions.IgnoreCase)).ToArray
    End Function

    Public Function DeleteFile(ByVal sFile As String) As Boolean
        Return Run(Request(sFile, WebRequestMethods.Ftp.DeleteFile))
    End Function

    Public Function RenameFile(ByVal sOld As String, ByVal sNew As String) As Boolean
        Dim req As FtpWebRequest = Request(sOld, WebRequestMethods.Ftp.Rename)
        ' Only the old name is joined to the current folder; sNew is sent as given.
        req.RenameTo = sNew
        Return Run(req)
    End Function

    Public Sub UploadFile(ByVal sLocal As String, Optional ByVal sRemote As String = "")
        ' With no remote name, the local file name is used, so "C:\data\log.txt" is stored as
        ' "log.txt" in the current folder.
        If sRemote = "" Then sRemote = Path.GetFileName(FixPath(sLocal))
        Dim req As FtpWebRequest = Request(sRemote, WebRequestMethods.Ftp.UploadFile)
        Using s As Stream = req.GetRequestStream, f As FileStream = File.OpenRead(FixPath(sLocal))
            ' The request stream must be closed before Run fetches the server's reply.
            f.CopyTo(s)
        End Using
        ' A refusal raises an IOException carrying the server reply instead of returning False.
        If Not Run(req) Then Throw New IOException(MessageString)
    End Sub

    Public Sub DownloadFile(ByVal sRemote As String, ByVal sLocal As String)
        Dim req As FtpWebRequest = Request(sRemote, WebRequestMethods.Ftp.DownloadFile)
        ' Errors are not caught here, so a WebException reaches the caller; the local file is
        ' created or overwritten only after the server answers.
        Using resp As FtpWebResponse = CType(req.GetResponse, FtpWebResponse), s As Stream = resp.GetResponseStream, f As FileStream = File.Create(FixPath(sLocal))
            s.CopyTo(f)
            MessageString = resp.StatusDescription
        End Using
    End Sub
End Class

End Namespace
