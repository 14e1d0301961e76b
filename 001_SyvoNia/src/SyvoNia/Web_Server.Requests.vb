#Region "Imports"
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.Web
Imports System.Environment
Imports System.Text.RegularExpressions
Imports Scheduler
Imports Newtonsoft.Json.Linq
Imports Scheduler.Classes
Imports System.Timers
Imports Newtonsoft.Json
Imports System.Data.SQLite
Imports [Event] = Scheduler.Classes.clsEventsDB.Event
Imports HomeSeerAPI
Imports HomeSeerUtil
Imports System.Web.Security.AntiXss

Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports HomeSeer.PluginSdk.Logging

#End Region

Namespace SyvoNia
Partial Class Web_Server

    ''' <summary>
    ''' Reports whether a request path climbs to a parent folder. The query string is cut off first,
    ''' then the path is URL-decoded repeatedly, up to five passes, until a pass changes nothing.
    ''' This way "%252e%252e" becomes "%2e%2e" and then "..". Backslashes are treated as slashes. A
    ''' segment counts when, once trimmed, it is at least two characters long and made only of dots
    ''' and spaces: "..", "..." and ". ." all return True, while "." and "a..b" do not. Null or
    ''' empty input returns False.
    ''' </summary>
    Private Shared Function HasParentSegment(ByVal path As String) As Boolean
        If String.IsNullOrEmpty(path) Then Return False
        ' Only the part before the first "?" is checked, so dots inside query values such as
        ' "?v=1..2" never trigger a match.
        Dim q As Integer = path.IndexOf("?"c)
        If q >= 0 Then path = path.Substring(0, q)
        Dim decoded As String = path
        ' Decoding stops early once a pass is stable. The cap of five passes bounds the work on
        ' deeply nested encodings. HttpUtility.UrlDecode also turns "+" into a space, which the
        ' dot-and-space test below tolerates.
        For i As Integer = 0 To 4
            Dim nextValue As String = HttpUtility.UrlDecode(decoded)
            If nextValue = decoded Then Exit For
            decoded = nextValue
        Next
        For Each seg As String In decoded.Replace("\"c, "/"c).Split("/"c)
            Dim s As String = seg.Trim()
            ' TrimEnd strips both dots and spaces, so any segment made only of those characters
            ' reduces to an empty string.
            If s.Length >= 2 AndAlso s.TrimEnd("."c, " "c) = "" Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Handles one chunk of socket data for a connection. It tracks byte totals, applies IP
    ''' blocking, parses headers, decides authorization, buffers POST bodies until complete, and
    ''' then routes GET, HEAD and POST requests to files, scripts, ASP.NET pages, built-in pages or
    ''' registered links. It can run several times for the same request, because a POST body may
    ''' arrive over multiple reads. The state object carries the accumulated data between calls.
    ''' </summary>
    Public Sub ServerRead(ByVal sdata As String, ByVal state As Scheduler.StateObject)
        ' ***************************************************
        ' Web Server entry point.  This Sub vectors and detects all web page requests.  Also performs some 
        ' Web server functions like sanity, caching, sending, and error checking
        ' *************************************************** 
        Dim gate As String = ""
        ' p and p2 hold 1-based positions from InStr, and are reused for several different
        ' substrings below.
        Dim p As Integer
        Dim p2 As Integer
        ' clientIP and locIP are set only when MYHSClientID is 0. For other connections they stay
        ' Nothing, and gHostIP is passed wherever an address is needed.
        Dim clientIP As IPAddress
        Dim locIP As IPAddress
        Dim head As String = ""
        Dim post_data As String = ""
        Dim post_line() As String
        Dim page As String = ""
        Dim handled As Boolean = False
        Dim nav As String = ""
        Dim ep As System.Net.IPEndPoint
        Dim lp As System.Net.IPEndPoint
        Dim af As AddressFamily
        Dim authorized As Boolean
        Dim local_add As Boolean
        ' Kept at method scope so that the same tracking entry fetched during the block check can
        ' be hit later, once authorization is known.
        Dim track As IPAddressTrack = Nothing
        ' Holds the raw body bytes of this chunk. The header step fills it, and it is merged into
        ' state.post_array when a POST body is being collected.
        Dim byteData() As Byte = Nothing

        ' Runtime errors in any statement are skipped and execution continues with the next line.
        ' A failing step therefore does not end the request; later steps simply see whatever
        ' values were left behind.
        On Error Resume Next

        If String.IsNullOrEmpty(sdata) Then
            sdata = ""
        End If

        ' I need this IP data for display later.
        If (gDebug And 512) = 512 Then fDEBUG_TRACE("Enter ServerRead (Index: " & state.index.ToString & ", Len=" & sdata.Length.ToString & ")")
        ' TotalBytes sums chunk lengths while the read index stays the same. A new index restarts
        ' the count with this chunk. The multipart POST completion test below relies on this
        ' running total.
        If state.index = state.PreIndex Then
            state.TotalBytes += sdata.Length
        Else
            state.PreIndex = state.index
            state.TotalBytes = sdata.Length
        End If
        ' The socket endpoints are read only for direct connections. When MYHSClientID is nonzero,
        ' the request arrives through another channel and the host address is used instead.
        If state.MYHSClientID = 0 Then
            ep = CType(state.workSocket.RemoteEndPoint, System.Net.IPEndPoint)
            clientIP = ep.Address
            af = ep.AddressFamily

            lp = CType(state.workSocket.LocalEndPoint, System.Net.IPEndPoint)
            locIP = lp.Address
        End If
        If state.MYHSClientID = 0 Then
            state.remoteip = clientIP.ToString
            gLastLoggedInRemoteIP = clientIP.ToString
        Else
            gLastLoggedInRemoteIP = gHostIP
        End If

        If state.MYHSClientID = 0 Then
            ' Blocking applies only to direct connections from an address other than the host.
            ' Add_Check_IP returns the tracking entry for the address, and a Block status closes
            ' the socket without any reply.
            If IPBlock_Enabled Then
                track = Nothing
                If gHostIP <> clientIP.ToString Then
                    track = Add_Check_IP(clientIP)
                    If Not track Is Nothing Then
                        If track.Status = IPAddressTrack.IPAT_Status.Block Then
                            If (gDebug And 512) = 512 Then
                                fDEBUG_SERVER("Read: Blocking IP " & clientIP.ToString)
                            End If
                            state.workSocket.Close()
                            Exit Sub
                        End If
                    End If
                End If
            End If
        End If

        ' We DO set false here cause we want to reset each time they try to come in.
        authorized = False

        If (gDebug And 512) = 512 Then fDEBUG_SERVER("  ")
        If (gDebug And 512) = 512 Then fDEBUG_SERVER("=========================================================")
        If (gDebug And 512) = 512 Then fDEBUG_SERVER("Read Start: Data Arrival #" & state.index.ToString)
        If (gDebug And 512) = 512 Then fDEBUG_SERVER("Read Start: From IP=" & clientIP.ToString)
        If (gDebug And 512) = 512 Then fDEBUG_SERVER("Read Start: Data Length=" & sdata.Length.ToString)
        If (gDebug And 512) = 512 Then fDEBUG_SERVER("Read Start: Data (Up to 50)=" & IIf(sdata.Length > 50, Left(sdata, 50), sdata))
        If (gDebug And 512) = 512 Then fDEBUG_SERVER("=========================================================")

        If (gDebug And 512) = 512 Then fDEBUG_SERVER("Read: Getting headers.")
        Dim hdrlen = 0
        ' Parses the headers into state.hdrs. It also passes local_add, post_data, hdrlen and
        ' byteData, which the later steps read.
        ServerRead_GetHeaders(state, local_add, post_data, sdata, hdrlen, byteData)

        ' Some clients send a header-only post to see if the post will be accepted.  To prevent multiple headers being sent,
        ' we exit the sub at this point.
        If state.hdrs.Count <= 1 Then
            If (gDebug And 512) = 512 Then fDEBUG_TRACE("Exit  ServerRead(1)")
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("------------------")
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("  Read: EXIT (1)")
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("------------------")
            Exit Sub
        Else
            ' The request line, for example "POST /form HTTP/1.1", is read from index 1 of the
            ' parsed headers. It is tested by method prefix below.
            nav = state.hdrs(1).ToString
        End If

        ' A GET or HEAD returns here with nothing sent unless the header step set local_add.
        ' local_add is recomputed from the addresses further down.
        If nav.ToUpper.StartsWith("GET") Or nav.ToUpper.StartsWith("HEAD") Then
            If (local_add = False) Then
                If (gDebug And 512) = 512 Then fDEBUG_TRACE("Exit  ServerRead(2)")
                If (gDebug And 512) = 512 Then fDEBUG_SERVER("------------------")
                If (gDebug And 512) = 512 Then fDEBUG_SERVER("  Read: EXIT (2)")
                If (gDebug And 512) = 512 Then fDEBUG_SERVER("------------------")
                Exit Sub
            End If
        ElseIf nav.ToUpper.StartsWith("OPTIONS") Then
            If (gDebug And 512) = 512 Then fDEBUG_TRACE("Exit  ServerRead(3)")
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("------------------")
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("  Read: EXIT (3)")
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("------------------")
            Exit Sub
        ElseIf nav.ToUpper.StartsWith("POST") Then
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("Found POST")
            ' At this point if we have all the data we want we can break out of the socket read loop
            p = InStr(1, nav, "/")
            If p <> 0 Then
                gate = Mid(nav, p)
                p = InStr(1, gate, " ")
                If p <> 0 Then
                    gate = Mid(gate, 1, p - 1)
                    gLastPage = gate
                End If
            End If

            ' No body bytes arrived in this chunk. Returning here leaves state untouched, so the
            ' next read of the same request continues collecting the body.
            If (post_data = "") Then
                If (gDebug And 512) = 512 Then fDEBUG_SERVER("Read: (POST) Exiting due to no more data.")
                If (gDebug And 512) = 512 Then fDEBUG_TRACE("Exit  ServerRead(4)")
                If (gDebug And 512) = 512 Then fDEBUG_SERVER("------------------")
                If (gDebug And 512) = 512 Then fDEBUG_SERVER("  Read: EXIT (4)")
                If (gDebug And 512) = 512 Then fDEBUG_SERVER("------------------")
                Exit Sub
            End If
        End If

        If (gDebug And 512) = 512 Then fDEBUG_SERVER("Checking if local IP address")

        ' local_add is overwritten here from the client and local addresses. Connections with a
        ' nonzero MYHSClientID are always treated as local at this point, although a decrypted
        ' cookie user can reset this below.
        If state.MYHSClientID = 0 Then
            local_add = ServerRead_is_local_add(clientIP, locIP)
        Else
            local_add = True
        End If

        ' Lines below used to check if a connecting client has authenticated correctly.  
        ' Otherwise, they are asked to.
        gate = state.hdrs(1).ToString.ToUpper
        ' The preallocated array is replaced by the Split result further down before it is ever
        ' read.
        Dim splitTest As String() = New String(6) {}

        ' The root page is allowed without login only when a custom start page is configured
        ' without a password. The match requires the exact "GET / HTTP" text, so any path or query
        ' on the root breaks it.
        If gate.Contains("GET / HTTP") And gStartWithCustom And gCustomPageFile1.Trim <> "" And Not gCustomPassword Then
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("Authorized by Custom Start Page No Password")
            authorized = True 'it may be possible to add in paramerters on the path of the index page which would complicate this code but there is no way they can type in these parameters in the browser
        ElseIf gate.Contains(".WML HTTP") Then
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("Authorized by WML")
            authorized = True
        ElseIf gate.Contains(" HTTP") Then
            ' The query is removed before the extension test, so "GET /PIC.JPG?V=2 HTTP/1.1"
            ' becomes "GET /PIC.JPG HTTP/1.1" and matches ".JPG HTTP". JS files are not in this
            ' list; they rely on normal authorization.
            Dim gatePath As String = Regex.Replace(gate, "\?\S*", "")
            If gatePath.Contains(".ZIP HTTP") Or _
             gatePath.Contains(".JPG HTTP") Or _
             gatePath.Contains(".WAV HTTP") Or _
             gatePath.Contains(".JPEG HTTP") Or _
             gatePath.Contains(".MOV HTTP") Or _
             gatePath.Contains(".WMA HTTP") Or _
             gatePath.Contains(".GIF HTTP") Or _
             gatePath.Contains(".CSS HTTP") Or _
             gatePath.Contains(".MP3 HTTP") Or _
             gatePath.Contains(".MPG HTTP") Or _
             gatePath.Contains(".MPEG HTTP") Or _
             gatePath.Contains(".PNG HTTP") Or _
             gatePath.Contains(".SVG HTTP") Or _
             gatePath.Contains(".WMV HTTP") Or _
             gatePath.Contains(".ICO HTTP") Or _
             gatePath.Contains(".AVI HTTP") Then
                fDEBUG_SERVER("Authorized by MEDIA")
                authorized = True
            End If
        End If

        ' gNeedToLogIn is a one-shot flag. The first unauthorized request after it is set gets a
        ' 401 challenge, and the flag is cleared. The logged-in user is emptied, and all further
        ' processing is skipped because it sits in the Else branch.
        If gNeedToLogIn And (authorized = False) Then
            gNeedToLogIn = False
            ' Send Authorization message
            Send(state, "HTTP/1.0 401 " & vbCrLf & "WWW-Authenticate: Basic realm=" & Chr(34) & "HomeSeer" & gLcnt.ToString & Chr(34) & vbCrLf & vbCrLf)
            gLastLoggedInUser = ""
            SetCurrentUserObj(gLastLoggedInUser)
        Else
            If authorized = False Then
                ' Cookies are read before authorization so that the authorization step and the
                ' cookie loop below can use gCookiePairs.
                ServerRead_GetCookies(state)

                ServerRead_GetAuthorization(state, authorized, local_add, clientIP)


                ' For connections with a nonzero MYHSClientID, a cookie named "user" (compared
                ' without regard to case) is decrypted to a user name. A non-empty result logs
                ' that user in, copies their name and rights into state, and marks the request
                ' authorized and not local.
                If state.MYHSClientID <> 0 Then
                    For Each pair As HomeSeerAPI.Pair In gCookiePairs
                        If pair.Name IsNot Nothing Then
                            If pair.Name.ToLower() = "user" Then
                                ' The AES helper is built with the fixed key text given here, and
                                ' decryption uses that key for every cookie.
                                Dim aes As New AES("YOUR_COOKIE_KEY")
                                Dim pwd As String = aes.DecryptFromBase64(pair.Value)

                                If pwd <> "" Then
                                    gLastLoggedInUser = pwd
                                    SetCurrentUserObj(gLastLoggedInUser)
                                    LoginUser(pwd.ToLower(), gLcnt)
                                    state.UserName = gCurrentUserObj.username
                                    state.UserRights = gCurrentUserObj.Rights
                                    authorized = True
                                    local_add = False
                                    ' this is an ugly hack but just need it for website message
                                    If Not Global_Utils.CheckUserOnlyExists(pwd) Then
                                        If Not UserMissingMessageDisplayed Then
                                            UserMissingMessageDisplayed = True
                                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "A remote user from MyHS has connected but the user " & pwd & " has not been added to your system so the rights are being set to guest. Please add this user in setup to give them the proper access.")
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If

            ' The second space-separated token is the upper-cased path. A request for exactly
            ' "/LOGIN" skips the local-user step, so it always goes through the login flow.
            splitTest = gate.Split(New Char() {" "c})
            Dim firstparam = ""
            If (Not splitTest Is Nothing) Then
                If (splitTest.Length >= 2) Then
                    firstparam = splitTest(1)
                End If
            End If
            If ((authorized = False) And (firstparam <> "/LOGIN")) Then
                If state.MYHSClientID = 0 Then
                    ' ServerRead_SetLocalUser may authorize the request on the basis of the
                    ' address. Direct connections pass the client address; other connections pass
                    ' gHostIP.
                    ServerRead_SetLocalUser(state, authorized, local_add, clientIP.ToString)
                Else
                    ServerRead_SetLocalUser(state, authorized, local_add, gHostIP)
                End If
            End If
            If state.MYHSClientID = 0 Then
                ' The failure counter grows only for requests that are still unauthorized at this
                ' point. Authorized clients never add hits toward a block.
                If IPBlock_Enabled Then
                    ' Only increment if we have already checked for authentication, otherwise we don't open the door unless they are authorized.
                    If authorized = True Then
                    Else
                        If Not track Is Nothing Then
                            track.Hit()
                        End If
                    End If
                End If
            End If
            Dim bodyCut As Boolean = False
            ' Get form data
            If nav.Contains("POST") Then
                If post_data <> "" Then
                    bodyCut = False
                    ' A multipart boundary means the body is a form upload. This switches the
                    ' completion test and the header-length estimate to their multipart forms.
                    If Not String.IsNullOrEmpty(state.boundary) Then
                        bodyCut = True
                    End If
                    state.post_data.Append(post_data)
                    Dim sw As New Stopwatch()
                    sw.Start()
                    ' post_array_length keeps growing across chunks and is not reset when the
                    ' buffer is flushed to disk, so the completion test below still counts every
                    ' byte received.
                    state.post_array_length += byteData.Length
                    state.post_array = MergeByteBuffers(state.post_array, byteData, byteData.Length)
                    sw.Stop()
                    ' Once the merged buffer passes 10,000,000 bytes, it is appended to temp file
                    ' "post" plus file_index under the program folder. Both the byte buffer and
                    ' the text copy are then emptied, which keeps memory bounded during large
                    ' uploads.
                    If state.post_array.Length > 10000000 Then
                        sw.Reset()
                        sw.Start()
                        AppendAllBytes(FixPath(gExePath & "\temp\post" & state.file_index.ToString), state.post_array)
                        sw.Stop()
                        Console.WriteLine("Post, save 10MB: " & sw.ElapsedMilliseconds.ToString)
                        state.post_array = Nothing
                        state.post_array = New Byte(-1) {}
                        state.post_data.Clear()
                    End If
                    Dim hlen2 = hdrlen
                    ' For multipart bodies, hdrlen is re-estimated as boundary length times the
                    ' number of pieces the text splits into. For example, a 40-character boundary
                    ' splitting the text into 3 pieces gives 120. The value is written to the
                    ' debug log.
                    If bodyCut Then
                        If Not (state.post_data Is Nothing) Then
                            Dim sp2 As String() = New String(0) {state.boundary}
                            Dim partsF As String() = state.post_data.ToString().Split(sp2, StringSplitOptions.None)

                            If partsF Is Nothing Then
                                hdrlen = state.boundary.Length
                            Else
                                hdrlen = state.boundary.Length * (partsF.Length)
                            End If
                        End If
                    End If
                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcpserver_Read->POST " & nav & ", HeadLen (Old)=" & hlen2.ToString & ", (New)=" & hdrlen.ToString)

                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcpserver_Read->POST " & nav & ", Just Received: " & post_data.Length.ToString & ", Current Total: " & state.post_data.Length.ToString & ", Expected Total: " & state.post_len.ToString & ", New Method=" & state.TotalBytes.ToString)
                    ' The body counts as complete once the byte count reaches post_len. For
                    ' multipart bodies, the running TotalBytes of the read index may satisfy the
                    ' test instead.
                    If state.post_array_length >= state.post_len Or ((bodyCut = True) And (state.TotalBytes >= state.post_len)) Then
                        If (gDebug And 512) = 512 Then fDEBUG_SERVER("Read: (POST) POST_END")
                        ' At this point if we have all the data we want we can break out of the socket read loop
                        post_line = nav.Split(New Char() {" "c})
                        page = post_line(1)
                        Dim authorized1 As Boolean = False
                        ' An unauthorized POST gets the 401 challenge and then also an error page.
                        ' Only an authorized one reaches ServerPost with the whole collected text.
                        If authorized Then
                            authorized1 = True
                        Else ' they should only get here if they are not authorized
                            If (gDebug And 512) = 512 Then fDEBUG_SERVER("Not Authorized - getting login(1)")
                            gate = "HTTP/1.0 401 " & vbCrLf & "WWW-Authenticate: Basic realm=" & Chr(34) & "HomeSeer" & gLcnt.ToString & Chr(34) & vbCrLf & vbCrLf
                            state.DevBookmark = 0
                            Send(state, gate)
                        End If
                        If authorized1 Then
                            ServerPost(state, state.post_data.ToString, nav, authorized)
                        Else
                            tcp_start_send(state, PageError(RM.GS("UnAuthorized"), "#FF0000", RM.GS("Secondary_authorization")), True)
                        End If
                        ' Resetting the text buffer and setting post_len to 999999 keeps the next
                        ' request on this state from being judged complete before its real length
                        ' is known.
                        state.post_data.Length = 0
                        ' Clear ready for next time
                        state.post_len = 999999
                        If (gDebug And 512) = 512 Then fDEBUG_SERVER("Read: (POST) POST_ACTION_DONE")
                    End If
                Else
                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcpserver_Read->POST " & nav)
                End If
            Else
                ' With gWebPostOnly set, any non-POST request is answered by shutting and closing
                ' the socket.
                If gWebPostOnly Then
                    state.workSocket.Shutdown(System.Net.Sockets.SocketShutdown.Both)
                    state.workSocket.Close()
                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("POST only exit")
                ElseIf Not authorized Then
                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("Not Authorized - getting login(2)")
                    gate = "HTTP/1.0 401 " & vbCrLf & "WWW-Authenticate: Basic realm=" & Chr(34) & "HomeSeer" & gLcnt.ToString & Chr(34) & vbCrLf & vbCrLf
                    state.DevBookmark = 0
                    Send(state, gate)
                    Exit Sub
                Else
                    nav = state.hdrs(1).ToString
                    If nav.Contains("HEAD") Then
                        If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcpserver_Read->HEAD " & nav)
                        ' The path lies between the first two spaces. For "HEAD /a.html HTTP/1.1",
                        ' p is 5 and p2 is 13, so Mid returns " /a.html", which trims to
                        ' "/a.html".
                        p = InStr(1, nav, " ")
                        p2 = InStr(p + 1, nav, " ")
                        head = Mid(nav, p, p2 - p).Trim
                        TCPSendFile(state, head, True, False)

                    ElseIf Not nav.Contains("GET") Then
                        ' Requests that are neither HEAD nor GET are logged and the socket closed
                        ' only when error logging is enabled. Otherwise nothing is sent.
                        If gWebSvrLogErrorsEnabled Then
                            WriteMon("Web Server", " Got data but was not PUT or GET, from: " & clientIP.ToString & " Data: " & nav, "", 0, "HomeSeer", 0, True, 0, 0)
                            state.workSocket.Shutdown(System.Net.Sockets.SocketShutdown.Both)
                            state.workSocket.Close()
                        End If
                        If (gDebug And 512) = 512 Then fDEBUG_SERVER("Not PUT or GET exit")

                    Else
                        Dim fileType As String = ""
                        Dim param As String = ""

                        If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcpserver_Read->GET " & nav)
                        p = InStr(1, nav, "?")
                        ' lPairs is cleared before parsing, so a request without a query leaves no
                        ' form pairs from an earlier request on this state.
                        state.lPairs = 0
                        If p <> 0 Then
                            ' param keeps everything after "?" on the request line. GetFormData
                            ' gets only the text up to the next space: for "GET /x.html?a=1
                            ' HTTP/1.1", p is 12, p2 is 16, and it receives "a=1".
                            param = Mid(nav, p + 1)
                            p2 = InStr(p, nav, " ")
                            GetFormData(Mid(nav, p + 1, p2 - p - 1), state) ' Form data always starts with a question mark and ends with a space
                        End If
                        p = InStr(1, nav, " ")
                        p2 = InStr(p + 1, nav, " ")
                        head = Mid(nav, p, p2 - p).Trim
                        ' fileType runs from the first dot to the end of the path, upper-cased and
                        ' taken before any "?". For example, "/js/app.min.js?v=3" gives ".MIN.JS",
                        ' which matches no entry in the list below and goes down the general path.
                        p = head.IndexOf("?")
                        If p >= 0 Then
                            fileType = head.Substring(0, p)
                            If fileType.Contains(".") Then
                                fileType = fileType.Substring(fileType.IndexOf("."))
                                fileType = fileType.ToUpper
                            Else
                                fileType = ""
                            End If
                        ElseIf head.Contains(".") Then
                            fileType = head.Substring(head.IndexOf("."))
                            fileType = fileType.ToUpper
                        Else
                            fileType = ""
                        End If

                        ' This replaces a big chunk of code where we search for the file extension in a bunch of different ways.
                        ' For example, if we are checking for JS and have a file with ".JS25" in it then this doesn't catch it
                        ' because it loking for ".JS" and ".JS25" is not equal to ".JS".  This helps simplify the logic here.
                        If fileType = ".JS" Or fileType = ".CSS" Or fileType = ".PNG" Or fileType = ".GIF" Or fileType = ".ICO" Or fileType = ".JPG" Or fileType = ".SVG" Then
                            ' Listed asset types are sent straight from disk without the
                            ' registration and dispatch steps. A path with a parent segment gets
                            ' the unauthorized page instead.
                            If HasParentSegment(head) Then
                                tcp_start_send(state, PageError(RM.GS("UnAuthorized"), "#FF0000", RM.GS("You_must_provide")), True)
                                If (gDebug And 512) = 512 Then fDEBUG_SERVER("NOT Authorized exit")
                            Else
                                TCPSendFile(state, head, False, False)
                                If (gDebug And 512) = 512 Then fDEBUG_SERVER("Sending js document exit.")
                            End If
                        Else

                            ' gDisplayRegistrationPage is a one-shot flag. The next non-asset GET
                            ' is redirected to the user-info registration page, and the flag is
                            ' cleared.
                            If gDisplayRegistrationPage Then
                                gDisplayRegistrationPage = False
                                state.redirect = "/register.html?page=userinfo"
                                TCPSendRedirect(state, state.redirect)
                                Exit Sub
                            End If

                            ' Without registration, every request except image, style and script
                            ' files, "/about", the register page and the register JSON request is
                            ' redirected to "/register.html". The checks use the path with its
                            ' query removed.
                            Dim headPath As String = Regex.Replace(head, "\?.*", "").Trim
                            If (Not headPath.ToUpper.EndsWith(".JPG")) AndAlso (Not headPath.ToUpper.EndsWith(".CSS")) AndAlso _
                              (Not headPath.ToUpper.EndsWith(".GIF")) AndAlso (Not headPath.ToUpper.EndsWith(".JPEG")) AndAlso _
                              Not headPath.ToUpper.EndsWith(".JS") AndAlso (Not headPath.ToUpper.EndsWith(".SVG")) AndAlso _
                              Not headPath.ToUpper.EndsWith(".PNG") AndAlso clsRegister.GetRegistrationStatus("hs4") <> HomeSeerAPI.Enums.REGISTRATION_MODES.REGISTERED AndAlso _
                              head.Trim.ToLower() <> "/about" AndAlso (Not headPath.ToLower.Contains("/register.html")) AndAlso _
                               (Not head.Trim.ToLower.StartsWith("/json?request=register")) AndAlso clsRegister.GetRegistrationStatus("hs4") = HomeSeerAPI.Enums.REGISTRATION_MODES.NO_REGISTRATION Then

                                state.redirect = "/register.html"
                                TCPSendRedirect(state, state.redirect)
                                Exit Sub
                            End If

                            ' s_auth_place keeps the authorization result from before the
                            ' parent-segment test. A path that climbs above the web folder turns
                            ' authorized off, so it gets the unauthorized page.
                            Dim s_auth_place As Boolean = False
                            If authorized Then
                                s_auth_place = True
                            End If

                            If HasParentSegment(head) Then
                                authorized = False
                            End If
                            'We are blocking the ability to see the directory top above the webpage folder.
                            If Not authorized Then
                                tcp_start_send(state, PageError(RM.GS("UnAuthorized"), "#FF0000", RM.GS("You_must_provide")), True)
                                If (gDebug And 512) = 512 Then fDEBUG_SERVER("NOT Authorized exit")
                            ElseIf Not s_auth_place Then
                                tcp_start_send(state, PageError(RM.GS("UnAuthorized"), "#FF0000", "Secondary authorization denies access to this site.(2)"), True)
                                If (gDebug And 512) = 512 Then fDEBUG_SERVER("NOT Secondary Authorized exit")
                            Else

                                ' The comparison is case-sensitive because head comes from the
                                ' original request line, so only "/login" in lower case is mapped
                                ' to the root.
                                If authorized And head = "/login" Then
                                    head = "/"
                                End If
                                Dim bmUser As String = ""
                                ' The root request goes to the configured custom start page when
                                ' there is one, chosen by its extension. Otherwise it goes to the
                                ' user's default dashboard, with the name URL-encoded as UTF-8, or
                                ' to "/devices.html" when no default exists.
                                If head = "/" Then
                                    gPageViews += 1
                                    If gStartWithCustom Then
                                        If (gCustomPageFile1.ToLower.Contains(".aspx")) Then

                                            Dim params As String = ""


                                            ' For an ASP.NET start page, any query written into
                                            ' the configured file name is passed on as param.
                                            p = InStr(gCustomPageFile1, "?")
                                            If p > 0 Then param = Mid(gCustomPageFile1, p + 1)


                                            If (gDebug And 512) = 512 Then fDEBUG_SERVER("Calling handle_aspnet for custom web page 1")
                                            handle_aspnet(state, "/" & gCustomPageFile1, param, "GET")


                                        ElseIf (gCustomPageFile1.ToLower.Contains(".vbs")) Or (gCustomPageFile1.ToLower.Contains(".asp")) Or (gCustomPageFile1.ToLower.Contains(".vbh")) Or (gCustomPageFile1.ToLower.Contains(".vben")) Or (gCustomPageFile1.ToLower.Contains(".ash")) Then

                                            If (gDebug And 512) = 512 Then fDEBUG_SERVER("Calling handle_script for custom web page 1")
                                            handle_script(state, "/" & gCustomPageFile1, True)


                                        Else
                                            If (gDebug And 512) = 512 Then fDEBUG_SERVER("Sending custom web page 1")
                                            TCPSendFile(state, "\" & gCustomPageFile1, False, False)

                                        End If
                                    Else
                                        If (gDebug And 512) = 512 Then fDEBUG_SERVER("Returning status page.")
                                        head = ""
                                        Dim userDashboards = gDashboardManager.GetUserDashboards(GetUserID(gLastLoggedInUser))
                                        If userDashboards IsNot Nothing Then
                                            Dim defaultDash = userDashboards.DefaultDashboard()
                                            If defaultDash IsNot Nothing Then
                                                head = "/dashboard.html?dashboard=" & System.Web.HttpUtility.UrlEncode(defaultDash.Name, System.Text.Encoding.UTF8)
                                            End If
                                        End If
                                        If head = "" Then
                                            head = "/devices.html"
                                        End If

                                    End If
                                End If
                                If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcpserver_Read->get page " & head)
                                gPageViews += 1
                                If state.MYHSClientID = 0 Then
                                    ' The built-in page dispatcher gets the local address for
                                    ' direct connections and gHostIP otherwise. It sets handled
                                    ' when it produced the response.
                                    ServerRead_BigCaseStatement(state, handled, gate, head, locIP.ToString)
                                Else
                                    ServerRead_BigCaseStatement(state, handled, gate, head, gHostIP)
                                End If
                                If handled Then
                                    ' We are done, exit
                                Else
                                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("Checking Registered Links")
                                    ' Registered links are tried only when no built-in page
                                    ' matched. After that, the request falls back to choosing a
                                    ' handler by extension.
                                    ServerRead_Handle_Registered_Links(state, handled, head)
                                    If handled Then
                                        ' We are done, exit
                                    Else
                                        If (fileType = ".HTM") Or (fileType = ".HTML") Then

                                            TCPSendFile(state, head, False, False)
                                            gPageViews += 1
                                            If (gDebug And 512) = 512 Then fDEBUG_SERVER("Sending HTM document exit.")

                                        ElseIf (fileType = ".VBS") Or (fileType = ".VBH") Then
                                            If (gDebug And 512) = 512 Then fDEBUG_SERVER("Calling handle_script for VBS or VBH script - exit.")
                                            handle_script(state, head, True)

                                        ElseIf (fileType = ".ASP") Or (fileType = ".ASH") Then

                                            gPageViews += 1
                                            If (gDebug And 512) = 512 Then fDEBUG_SERVER("Calling handle_script for ASP or ASH script - exit.")
                                            handle_script(state, head, True)

                                        ElseIf (fileType = ".ASPX") Or (fileType = ".AXD") Or (fileType = ".ASMX") Then
                                            gPageViews += 1
                                            If (gDebug And 512) = 512 Then fDEBUG_SERVER("Calling handle_aspnet for ASPX or AXD page - exit.")
                                            ' param holds the raw text after "?" from the request
                                            ' line, as captured above, and is passed to the
                                            ' ASP.NET handler unchanged.
                                            handle_aspnet(state, head, param, "GET")

                                        Else
                                            If (gDebug And 512) = 512 Then fDEBUG_SERVER("No match to built-in pages, registered links, or files - exit - sending: " & head)
                                            ' Any query is removed so that TCPSendFile receives a
                                            ' plain file path.
                                            If head.Contains("?") Then
                                                head = head.Substring(0, head.IndexOf("?"))
                                            End If
                                            TCPSendFile(state, head, False, False)
                                        End If

                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' Every request that passed the login-challenge check and did not return early ends by
            ' writing these trace lines.
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("-------------------")
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("  Read: DONE EXIT")
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("-------------------")
            If (gDebug And 512) = 512 Then fDEBUG_TRACE("Exit  ServerRead (Index: " & state.index.ToString & ")")
        End If
    End Sub

End Class
End Namespace
