Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Data.SQLite
Imports Scheduler
Imports Scheduler.clsDeviceEnumeration
Imports System.Web
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports HomeSeerAPI
Imports Scriban
Imports Scriban.Parsing
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia
Partial Friend Class Web_Server

    ''' <summary>
    ''' Serves a file from the html folder, or from an absolute path, as an HTTP response. It builds
    ''' the header in hdrbuilder and jumps to one of three labels: BADREQUEST for failures, SENDFILE
    ''' for the normal path, and NOSEND when only headers are wanted. Html files are run through
    ''' TemplateFile first. Js, css and mp4 requests can get a 304 reply or a ranged reply. Files
    ''' over 1,000,000 bytes are streamed in chunks rather than loaded whole.
    ''' </summary>
    Sub TCPSendFile(ByRef state As StateObject, ByRef fname As String, Optional ByVal headeronly As Boolean = False, Optional ByVal absolute_path As Boolean = False)
        'tries to read a file and send it to the client
        Dim fsize As Int32
        Dim content As String = ""
        Dim ip As String
        Dim re As Boolean
        Dim hdrbuilder As New System.Text.StringBuilder
        Dim index As Int32
        Dim l As Int32 = 0
        Dim Buffer As Byte()
        Dim temp_buffer As Byte()
        Dim ext As String
        Dim modified_date As Date
        Dim range As String = ""
        Dim indexEnd As Int32

        ' Every extension and name test below uses this upper-cased copy of the requested name, so
        ' matches such as ".JS" ignore case.
        Dim fname_to_test As String = fname.ToLower

        fname_to_test = fname.ToUpper

        If fname_to_test = "LOGOUT" Then
            Return
        End If

        Try

            ' With absolute_path the name is used as given. Otherwise it is resolved under
            ' gExePath\html after URL-decoding and converting forward slashes.
            If absolute_path Then
                content = fname
            Else
                content = gExePath & "\html" & fname
                content = HttpUtility.UrlDecode(content, WebEncoding)
                content = FixPath(content.Replace("/", "\"))

                ' A decoded path with a parent-directory segment is sent to the 404 handling
                ' unless gWebAllowFileAccess is nonzero.
                If (InStr(1, content, "../") <> 0 Or InStr(1, content, "..\") <> 0) And (gWebAllowFileAccess = 0) Then

                    GoTo BADREQUEST

                End If
                ' The query string is cut off only after decoding, so an encoded "?" also ends the
                ' file name.
                If content.Contains("?") Then
                    content = content.Substring(0, content.IndexOf("?"))
                End If

            End If

            If File.Exists(content) = False Then
                ' errorPages records each missing path, so each one is written to the log once
                ' rather than on every request.
                If errorPages.Contains(content) = False Then
                    WriteMon("Warning", "File does not exist: " & content, "", 0, "HomeSeer", 0, True, 0, 0)
                    errorPages.Add(content)
                End If

                GoTo BADREQUEST
            End If

        Catch ex As Exception

            WriteMon("ERROR", "InTCPSendFile: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            GoTo BADREQUEST
        End Try

        ext = ""

        ' Only js, css and mp4 names are checked for If-Modified-Since and Range. Every other type
        ' always gets a full 200 reply.
        If fname_to_test.Contains(".JS") Or fname_to_test.Contains(".CSS") Or fname_to_test.Contains(".MP4") Then
            'for js and css files, check for a request for caching
            modified_date = File.GetLastWriteTime(content)
            For Each hdr As String In state.hdrs
                If hdr.ToLower.Contains("if-modified-since") Then
                    'see if we can send the file or just a 304 with header only
                    ''If-modified-since: Fri, 13 Jan 2012 10:10:09 GMT
                    Dim d As DateTime = Now

                    Try
                        ' The date is the text after the first colon. If parsing fails, d keeps
                        ' the current time, so a file last written before now is answered with a
                        ' 304.
                        d = DateTime.Parse(hdr.Substring(hdr.IndexOf(":") + 1))


                    Catch ex As Exception

                    End Try

                    ' Both times are rebuilt without milliseconds, because the header carries
                    ' whole seconds. A file stamped 10:10:09.700 therefore still matches a header
                    ' of 10:10:09.
                    Dim d2 = New DateTime(d.Year, d.Month, d.Day, d.Hour, d.Minute, d.Second)
                    Dim d1 = New DateTime(modified_date.Year, modified_date.Month, modified_date.Day, modified_date.Hour, modified_date.Minute, modified_date.Second)
                    If d1 <= d2 Then
                        'no need to send, file has not changed, send a 304 header only
                        hdrbuilder.Append("HTTP/1.1 304 OK" & vbCrLf)
                        hdrbuilder.Append("Server: HomeSeer" & vbCrLf & vbCrLf)
                        Call tcp_start_send(state, hdrbuilder.ToString, True)
                        Exit Sub
                    End If

                ElseIf hdr.ToLower.Contains("range") Then
                    'check for a range request for partial content
                    range = hdr

                End If
            Next
        End If

        ' A file that cannot be opened, or that has zero length, gets the 404 handling instead of
        ' an empty 200 reply.
        Try
            Dim fi As New FileInfo(content)
            fsize = fi.Length
            If fsize = 0 Then GoTo BADREQUEST
        Catch ex As Exception
            GoTo BADREQUEST
        End Try

        ext = Path.GetExtension(content).ToLower

        Dim buf As String = ""

        Dim mFlagTemplate As Boolean

        ' Html is read, rendered through the template engine and re-encoded. fsize is then reset
        ' to the rendered length so Content-Length matches what is sent, and mFlagTemplate stops
        ' later steps from reading the raw file again.
        If Path.GetExtension(content).ToLower = ".html" Then
            Try
                Buffer = My.Computer.FileSystem.ReadAllBytes(content)
            Catch ex As Exception
                WriteMon("Error reading file(1) " & content & ":", ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                GoTo BADREQUEST
            End Try
            buf = Encoding.Default.GetString(Buffer)

            buf = TemplateFile(state, buf, "", "")
            Buffer = Encoding.Default.GetBytes(buf)
            fsize = Buffer.Length
            mFlagTemplate = True
        Else
            mFlagTemplate = False
        End If


        GoTo SENDFILE

BADREQUEST: 'send HTMl bad request, 404
        Try
            If File.Exists(FixPath(gExePath & "\html\error.html")) Then
                Dim p As clsPageBuilder = clsPageBuilder.findRegisteredPage("default")

                If p IsNot Nothing Then

                    ' The page builder is given the requesting user and the User-Agent header line
                    ' before rendering.
                    p.PageUserName = state.UserName
                    For Each s As String In state.hdrs
                        If s.ToLower.StartsWith("user-agent") Then
                            p.Browser = s
                            Exit For
                        End If
                    Next
                    state.Link = "error.html"
                    state.htmlpage = "error.html"

                    Dim mergedHTML As String = ""

                    Try
                        mergedHTML = p.GetPage(state, "errorcode=404")
                    Catch ex As Exception
                        mergedHTML = "Error generating page: " & ex.Message
                    End Try

                    hdrbuilder.Append("HTTP/1.0 404 OK" & vbCrLf)
                    hdrbuilder.Append("Server: HomeSeer" & vbCrLf & vbCrLf)

                    Call tcpsend_data(state, mergedHTML, p.ContentType)
                    Exit Sub
                Else
                    hdrbuilder.Append("HTTP/1.0 500 OK" & vbCrLf)
                    hdrbuilder.Append("Server: HomeSeer" & vbCrLf & vbCrLf)
                    hdrbuilder.Append("<HTML><h2>404 Bad Request: Internal server error</h2></HTML>" & vbCrLf)
                    Call tcp_start_send(state, hdrbuilder.ToString, True)
                    Exit Sub
                End If
            End If
            hdrbuilder.Append("HTTP/1.0 404 OK" & vbCrLf)
            hdrbuilder.Append("Server: HomeSeer" & vbCrLf & vbCrLf)
            hdrbuilder.Append("<HTML><h2>404 Bad Request: " & System.Net.WebUtility.HtmlEncode(fname) & "</h2></HTML>" & vbCrLf)
            hdrbuilder.Append(TextFileToString(sOEM & "tail.htm", False, index, False))
            Call tcp_start_send(state, hdrbuilder.ToString, True)
            fDEBUG_TRACE("Exit TCPSendFile->BAD REQUEST " & fname)

            Exit Sub

        Catch ex As Exception
        End Try

        Exit Sub

SENDFILE:
        ' Range is only set by the header loop above, so this branch runs only for js, css and mp4
        ' requests.
        If Not range = "" Then

            Try
                ' Rendered html already sits in Buffer; every other file is read whole here so the
                ' requested slice can be copied out of it.
                If Not mFlagTemplate Then
                    Try
                        SyncLock TCPFileLock
                            Buffer = My.Computer.FileSystem.ReadAllBytes(content)
                        End SyncLock
                    Catch ex As Exception
                        WriteMon("Error reading file(2) " & content & ":", ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        GoTo BADREQUEST
                    End Try
                End If

                ' Parses "bytes=start-end". For "bytes=100-199" the parts are 100 and 199, so l =
                ' 100 and bytes 100 to 199 are copied into temp_buffer.
                range = range.Substring(range.IndexOf("=") + 1)
                Dim range_parts() As String = range.Split("-")
                Dim range_start As Int32 = Convert.ToInt32(range_parts(0))

                If Not range_parts(1) = "" Then
                    indexEnd = Convert.ToInt32(range_parts(1))
                    l = indexEnd - range_start + 1

                    ' A negative length, or one longer than the file, becomes 0, and ReDim with an
                    ' upper bound of -1 then yields an empty buffer.
                    If l < 0 Then
                        l = 0
                    ElseIf l > fsize Then
                        l = 0
                    End If

                    If Not l < 0 Then
                        ReDim temp_buffer(l - 1)
                        Array.Copy(Buffer, range_start, temp_buffer, 0, l)
                    End If

                    re = True
                Else
                    'see if last character is a "-", if so, then process from this byte to end of file

                    indexEnd = Buffer.Length - 1

                    ' An open range such as "bytes=500-" on a 2,000-byte file gives l = 1,500 and
                    ' copies from offset 500. "bytes=0-" copies nothing and leaves re False, so
                    ' the whole file is sent by the normal path under the 206 header.
                    If range_start = 0 Then
                        l = Buffer.Length
                    Else
                        l = Buffer.Length - range_start
                        If Not l < 0 Then
                            ReDim temp_buffer(l - 1)
                            Array.Copy(Buffer, range_start, temp_buffer, 0, l)
                        End If
                        re = True
                    End If
                End If

                hdrbuilder.Append("HTTP/1.1 206 OK" & vbCrLf)
                hdrbuilder.Append("Content-Range: bytes " & range_start.ToString & "-" & indexEnd.ToString & "/" & Buffer.Length.ToString & vbCrLf)
                hdrbuilder.Append("Content-Length: " & l.ToString & vbCrLf)
            Catch ex As Exception
                'send the whole file
                hdrbuilder.Append("HTTP/1.1 200 OK" & vbCrLf)
                hdrbuilder.Append("Content-Length: " & fsize.ToString & vbCrLf)
            End Try

        Else
            hdrbuilder.Append("HTTP/1.1 200 OK" & vbCrLf)
            hdrbuilder.Append("Content-Length: " & fsize.ToString & vbCrLf)

        End If

        hdrbuilder.Append("Server: HomeSeer" & vbCrLf)

        ' Js and css, except files whose names end in STYLE.CSS or CUSTOM.CSS, get Last-Modified
        ' from the write time read earlier. That time is what later If-Modified-Since requests are
        ' compared against.
        If (fname_to_test.Contains(".JS") Or fname_to_test.Contains(".CSS")) And Not (fname_to_test.EndsWith("STYLE.CSS") Or fname_to_test.EndsWith("CUSTOM.CSS")) Then
            hdrbuilder.Append("Cache-Control: private" & vbCrLf)
            hdrbuilder.Append("Last-Modified: " & modified_date.ToUniversalTime.ToString("dd MMM yyyy HH:mm:ss ") & "GMT" & vbCrLf)
        ElseIf gAllowBrowserImageCaching AndAlso (fname_to_test.Contains(".JPG") Or fname_to_test.Contains(".PNG") Or fname_to_test.Contains(".GIF") Or fname_to_test.Contains(".SVG")) Then
            hdrbuilder.Append("Cache-Control: private" & vbCrLf)
            hdrbuilder.Append("Expires: Sun, 10 Jan 2040 19:20:00 GMT" & vbCrLf)
        Else
            hdrbuilder.Append("Cache-Control: no-cache" & vbCrLf)
            hdrbuilder.Append("Connection: keep-alive" & vbCrLf)
        End If


        hdrbuilder.Append(GetContentType(fname_to_test))

        Dim file_ext As String = Path.GetExtension(content).ToLower

        ' Zip files are sent with an attachment disposition, so browsers download them instead of
        ' showing them.
        If Path.GetExtension(content).ToLower = ".zip" Then
            hdrbuilder.Append("content-disposition: attachment" & "; filename=" & Path.GetFileName(content) & vbCrLf)
        End If

        hdrbuilder.Append("Accept-Ranges: bytes" & vbCrLf & vbCrLf)

        If re = True Then
            Console.WriteLine("range buffer size: " & temp_buffer.Length.ToString)
        End If

        ' state.disconnect is incremented once for the header send here, and again per chunk in
        ' the large-file loop below.
        state.disconnect += 1

        Call Send(state, hdrbuilder.ToString)

        ' The header has already gone out by this point, so a headers-only call skips the whole
        ' body.
        If headeronly = True Then
            GoTo NOSEND
        End If

        If re = True Then
            Call Send(state, temp_buffer, temp_buffer.Length)
        Else

            ' Example of the chunk loop for a 2,500,000-byte file. It sends 1,000,000 bytes
            ' (1,500,000 left), then another 1,000,000 (500,000 left). The third read of 500,000
            ' is clamped to bytesleft, and the next read returns 0, which ends the loop.
            If fsize > 1000000 Then
                'for big file like videos, don't try to cache the whole thing, send it in chunks instead
                Dim bytesleft As Int32 = fsize

                Dim temp2(1000000 - 1) As Byte
                Dim bytesread As Int32

                ' TCPFileLock is held for the whole streamed transfer, so other reads that take
                ' this lock wait until the send finishes.
                SyncLock TCPFileLock
                    Using fs As FileStream = New FileStream(content, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        bytesread = fs.Read(temp2, 0, 1000000)
                        While Not bytesread = 0
                            If bytesleft > 1000000 Then
                                bytesleft -= bytesread
                                state.disconnect += 1
                            Else
                                bytesread = bytesleft
                                bytesleft = 0
                            End If

                            Call Send(state, temp2, bytesread)
                            bytesread = fs.Read(temp2, 0, 1000000)

                        End While
                    End Using
                End SyncLock
            Else

                'send the file, read the while thing into memory as cache is attempted thereby limiting the filesize since it is read into RAM

                If Not mFlagTemplate Then

                    Try
                        SyncLock TCPFileLock
                            Buffer = ReadBytesShared(content)
                        End SyncLock
                    Catch ex As Exception
                        WriteMon("Error reading file(3) " & content & ":", ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        GoTo BADREQUEST
                    End Try

                End If

                Call Send(state, Buffer, Buffer.Length)

            End If

        End If
NOSEND:

    End Sub

    ''' <summary>
    ''' Reads a whole file while allowing other processes to keep it open for reading or writing. A
    ''' single Read call sized to the stream length fills the array. A zero-length file gives an
    ''' empty array.
    ''' </summary>
    Private Function ReadBytesShared(ByVal filename As String) As Byte()
        Dim strm As New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

        ReDim ReadBytesShared(strm.Length() - 1)
        strm.Read(ReadBytesShared, 0, strm.Length)
        strm.Close()
    End Function

    ''' <summary>
    ''' Replaces each {{includefileraw name}} tag with the raw text of that file from the html
    ''' folder. The loop repeats until no tag is left, so tags inside included text are expanded as
    ''' well. Text without a tag is returned unchanged. Any failure returns only an error message
    ''' naming the file, not the source text.
    ''' </summary>
    Public Function IncludeRawFiles(ByVal source_text As String) As String

        Dim tag_to_find As String = "{{includefileraw"
        Dim fname As String = ""

        Try
            Dim value_to_return As String = source_text

            Do
                If value_to_return.Contains(tag_to_find) Then

                    Dim leading_text As String = value_to_return.Substring(0, value_to_return.IndexOf(tag_to_find))

                    Dim trailing_text As String = value_to_return.Substring(value_to_return.IndexOf(tag_to_find))

                    fname = trailing_text

                    trailing_text = trailing_text.Substring(trailing_text.IndexOf("}}") + 2)

                    ' 16 is the length of "{{includefileraw", so the name is the trimmed text
                    ' between the tag and the first "}}". For "{{includefileraw head.htm}}" it is
                    ' "head.htm".
                    fname = fname.Substring(16, fname.IndexOf("}}") - 16).Trim()

                    Dim include_text As String = System.IO.File.ReadAllText(FixPath(gExePath & "\html\" & fname))

                    Dim value_to_return_builder As New System.Text.StringBuilder

                    value_to_return_builder.Append(leading_text)

                    value_to_return_builder.Append(include_text)

                    value_to_return_builder.Append(trailing_text)

                    value_to_return = value_to_return_builder.ToString

                Else
                    Return (source_text)

                End If

            Loop While value_to_return.Contains(tag_to_find)

            Return value_to_return

        Catch ex As Exception
            source_text = "Error including file '" & fname & "' :" & ex.Message
            Console.WriteLine("Error in IncludeRawFiles: " & ex.Message)
        End Try

        Return (source_text)

    End Function

    ''' <summary>
    ''' Renders page text with Scriban and returns it, with any error text placed in front. The
    ''' shared state in functions (filename, user, queries, filters, current_session) is set for the
    ''' current request before rendering. That state is global, so templateLock lets only one render
    ''' run at a time.
    ''' </summary>
    Public Function TemplateFile(ByRef state As StateObject, ByVal stFileContents As String, ByVal querystring As String, Optional ByVal filename As String = "") As String

        SyncLock templateLock
            Dim Error_string As String = ""

            If StringIsNullOrEmpty(filename) Then
                functions.filename = ""
            Else
                ' Only the file name part is kept, so functions.filename never carries a
                ' directory.
                filename = IO.Path.GetFileName(filename)
                functions.filename = filename
            End If

            Try  'We do not want a crash if we cannot get the needed filter information etc...


                If Not String.Compare(state.UserName, "") = 0 Then

                    ' Each named user gets a filter entry on first use, and later calls leave it
                    ' as is. Anonymous requests, with an empty UserName, create none.
                    If Not functions.FiltersList.ContainsKey(state.UserName) Then
                        Dim newfilter = New functions.filterssave()
                        newfilter.user = state.UserName
                        Try
                            functions.FiltersList.TryAdd(state.UserName, newfilter)
                        Catch ex As Exception
                        End Try

                    End If
                End If

                'Create query list if it contains a query (querystring) and can be split into keys....
                If Not String.Compare(state.UserName, "") = 0 Then
                    functions.user = state.UserName
                End If
                ' Queries are cleared on every call, so values from a previous request never leak
                ' into this render.
                functions.queries.Clear()

                If Not String.Compare(querystring, "") = 0 Then
                    Dim nvcQuerystrings As System.Collections.Specialized.NameValueCollection = Nothing
                    ' ParseQueryString merges repeated keys into one comma-joined value, so
                    ' "a=1&a=2" arrives as a single key "a" with value "1,2".
                    nvcQuerystrings = System.Web.HttpUtility.ParseQueryString(querystring)

                    Try
                        If nvcQuerystrings IsNot Nothing AndAlso nvcQuerystrings.Count > 0 Then

                            For Each key As String In nvcQuerystrings

                                If functions.queries.ContainsKey(key) Then
                                    functions.queries.Remove(key)
                                End If
                                functions.queries.Add(key, nvcQuerystrings(key))
                            Next

                        End If
                    Catch ex As Exception
                    End Try
                End If


                ' Raw includes are expanded before parsing, so included files are templated
                ' together with the page.
                stFileContents = IncludeRawFiles(stFileContents)

                Dim hdr_session As String

                ' The sessionlocal header value, when present, becomes functions.current_session
                ' for this render.
                hdr_session = GetHeaderByName(state, "sessionlocal") 'look for the special custom header session cookie sent only to pages launched by the local machine


                If Not String.Compare(hdr_session, "") = 0 Then
                    Try
                        functions.current_session = hdr_session
                    Catch ex As Exception
                    End Try
                End If

                Dim lTemplate2 As Template = Template.Parse(stFileContents)

                ' On a parse error only the first message is reported, and rendering is still
                ' attempted.
                If lTemplate2.HasErrors Then
                    Error_string = "Template parse error: " & lTemplate2.Messages(0).Message
                    WriteMon("Error", "Template parse error: " & lTemplate2.Messages(0).Message, "", 0, "HomeSeer", 0, True, 0, 0)
                End If

                'Load the default template contexts (Global)

                Dim context As TemplateContext = GetDefautlTemplate(state)

                ' Without a context the text is returned unrendered. LoopLimit caps template loops
                ' at 10,000 iterations.
                If context IsNot Nothing Then
                    context.LoopLimit = 10000
                    stFileContents = lTemplate2.Render(context)

                End If

            Catch ex As Exception
                Error_string = Error_string & "Problem parsing HTML: " & ex.Message
                WriteMon("Warning", "Problem parsing HTML: " & ex.Message & " Querystring: " & querystring, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try

            Return Error_string & stFileContents

        End SyncLock

    End Function

    ''' <summary>
    ''' Builds a simple HTML error page whose banner shows Error_Renamed on a cell coloured clr,
    ''' with info after it. The caller's strings are inserted into the markup as given.
    ''' </summary>
    Friend Function PageError(ByRef Error_Renamed As String, ByRef clr As String, ByRef info As String) As Object
        Dim sb As StringBuilder = New StringBuilder()
        On Error Resume Next

        sb.Append("<html><head></head><body>")
        sb.Append("<p><table width=""100%"" border=""2"" cellspacing=""0"" cellpadding=""30"">")
        sb.Append("<tr><td bgcolor=""" & clr & """ align=""center"">")
        sb.Append("<b><font size=""7"">" & Error_Renamed & "</font></b>")
        sb.Append("</td></tr></table></p>")
        sb.Append("<center>")

        sb.Append(info)
        sb.Append("</body></html>")
        Return sb.ToString
    End Function


    ''' <summary>
    ''' Parses a request body into name/value pairs and stores them in state.tPair, with their count
    ''' in state.lPairs. Multipart bodies are split on the boundary. Anything else is treated as
    ''' URL-encoded pairs. On Error Resume Next means a failing step is skipped and parsing carries
    ''' on.
    ''' </summary>
    Public Sub GetFormData(ByVal sFormData As String, ByRef state As StateObject)
        Dim iKey As Integer
        Dim iValue As Integer
        Dim iDataLen As Integer
        Dim iEndPair As Integer
        Dim hdr_data As String = ""
        Dim index As Int32
        Dim index2 As Int32
        Dim index3 As Int32
        Dim parts As String()
        Dim boundary As String = ""
        On Error Resume Next
        iKey = 1
        state.lPairs = 0

        'store form data as text

        If String.IsNullOrEmpty(sFormData) Then
            sFormData = ""
        End If

        fDEBUG_SERVER("GetFormData: Processing Form Data of length: " & sFormData.Length.ToString & " from Index=" & state.index.ToString)

        ' A boundary already held in state is used once and then cleared, so the next request
        ' detects its own. Otherwise the boundary is the text after the first "=" of the
        ' multipart/form-data header.
        If String.IsNullOrEmpty(state.boundary) Then
            For Each hdr_data In state.hdrs
                'GetFormData: Content-Type: multipart/form-data; boundary=---------------------------232191731019225863391483953695


                If InStr(hdr_data.ToLower, "multipart/form-data") Then
                    index = InStr(hdr_data, "=")
                    If Not index = 0 Then
                        boundary = Mid(hdr_data, index + 1)
                        Exit For
                    End If
                End If
            Next
        Else
            boundary = state.boundary
            state.boundary = ""
        End If

        Dim theList As New List(Of Pair)
        Dim item As Pair

        If Not String.IsNullOrEmpty(boundary) Then
            'is multipart
            Dim asText As String = state.post_data.ToString

            ' When the boundary occurs in state.post_data, that buffer, starting at the first
            ' boundary, is split instead of sFormData.
            Dim withouttrailer = InStr(asText, boundary, CompareMethod.Binary)


            If withouttrailer = 0 Then
                parts = sFormData.Split(New String() {boundary}, StringSplitOptions.None)
            Else
                asText = Mid(asText, withouttrailer)
                parts = asText.Split(New String() {boundary}, StringSplitOptions.None)
            End If

            fDEBUG_SERVER("GetFormData: Parts=" & parts.Length.ToString & ", Boundary=[" & boundary & "]")

            For index2 = 0 To UBound(parts)
                item = Nothing
                ' Each part's headers end at the first blank line. If there are several header
                ' lines, the first line containing "name=" is used.
                index3 = InStr(parts(index2), vbCrLf & vbCrLf, CompareMethod.Binary)
                hdr_data = Mid(parts(index2), 1, index3 - 1)

                If hdr_data.Contains(vbCrLf) Then   '4.1.1.26
                    Dim bufAll As String = hdr_data
                    Dim IsThereName As Boolean = False
                    For Each sbuf As String In hdr_data.Split(CChar(vbCr))
                        hdr_data = sbuf
                        If Not String.IsNullOrEmpty(hdr_data) Then
                            If hdr_data.ToLower.Contains("name=") Then
                                IsThereName = True
                                Exit For
                            End If
                        End If
                    Next
                    If Not IsThereName Then hdr_data = bufAll

                End If

                ' The name is everything after "name=" with the quotes removed. So 'name="file";
                ' filename="a.txt"' yields "file; filename=a.txt".
                index = InStr(hdr_data, "name=", CompareMethod.Binary)
                If Not index = 0 Then
                    hdr_data = Mid(hdr_data, index + 5)
                    hdr_data = hdr_data.Replace("""", "")
                    item.Name = hdr_data
                Else
                    item.Name = hdr_data
                End If

                If String.IsNullOrEmpty(item.Name) Then item.Name = ""
                item.Name = item.Name.Replace(vbCr, "")
                item.Name = item.Name.Replace(vbLf, "")


                'boundary is \r\n--BOUNDARY-GUID-HERE
                hdr_data = Mid(parts(index2), index3 + 4)
                If hdr_data.EndsWith(vbCrLf & "--") Then hdr_data = hdr_data.Substring(0, hdr_data.Length - 4)

                If String.IsNullOrEmpty(hdr_data) Then hdr_data = ""

                item.Value = hdr_data
                If String.IsNullOrEmpty(item.Value) Then item.Value = ""

                ' Parts whose name is blank, such as the text before the first boundary, are not
                ' added.
                If Not String.IsNullOrEmpty(item.Name) Then
                    If item.Name.Trim <> "" Then
                        theList.Add(item)
                    End If
                End If

                ' With debug bit 512 set, each part is logged with at most 50 characters of its
                ' value.
                If (gDebug And 512) = 512 Then
                    fDEBUG_SERVER("GetFormData(1): Item # " & index2.ToString & " Name=[" & item.Name & "] Value(<50)=[" & IIf(item.Value.Length < 50, item.Value, item.Value.Substring(0, 50)) & "]")
                End If
            Next

            state.lPairs = theList.Count
            state.tPair = theList.ToArray

        Else

            iKey = 1
            iDataLen = Len(sFormData)
            Dim c As Int32 = 0

            ' iKey is a 1-based position. For "a=1&b=x%20y" the first pair is "a"/"1" and iKey
            ' moves to 5. The second pair has no "&", so its end becomes length + 1 = 12, giving
            ' "b"/"x y".
            Do Until iKey >= iDataLen

                iValue = InStr(iKey, sFormData, "=", CompareMethod.Binary)

                ' Text after the last "&" that has no "=" is ignored.
                If iValue < 1 Then Exit Do

                item = Nothing

                item.Name = HttpUtility.UrlDecode(Mid(sFormData, iKey, iValue - iKey), WebEncoding)

                If Not String.IsNullOrEmpty(item.Name) Then
                    item.Name = item.Name.Replace(vbCr, "")
                    item.Name = item.Name.Replace(vbLf, "")

                End If

                iEndPair = InStr(iValue, sFormData, "&", CompareMethod.Binary)
                If iEndPair < 1 Then
                    iEndPair = Len(sFormData) + 1
                End If

                item.Value = HttpUtility.UrlDecode(Mid(sFormData, iValue + 1, iEndPair - iValue - 1), WebEncoding)
                If String.IsNullOrEmpty(item.Value) Then
                    item.Value = ""
                End If

                ' Pairs with a blank name are dropped, but their position still moves iKey
                ' forward.
                If Not String.IsNullOrEmpty(item.Name.Trim) Then
                    theList.Add(item)
                End If


                iKey = iEndPair + 1

                'make sure that there is not an infinite loop on really nasty post data
                If iKey > iDataLen Then Exit Do

                c += 1

            Loop

            state.lPairs = theList.Count
            state.tPair = theList.ToArray

        End If

    End Sub

End Class

End Namespace
