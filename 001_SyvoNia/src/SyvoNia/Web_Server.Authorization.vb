#Region "Imports"
Imports System.Collections.Generic
Imports System.Text
Imports Scheduler
Imports HomeSeerAPI
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Web.HttpUtility
Imports Newtonsoft.Json
Imports HomeSeer.Web
Imports Microsoft.VisualBasic
Imports HomeSeer.PluginSdk.WebPageDesc

#End Region

Namespace SyvoNia

    Partial Friend Class Web_Server

#Region "Web Server Vars"

#End Region

#Region "Web Server"

#Region "Authorization & Cookies & Headers"

        ''' <summary>
        ''' Decides whether the client counts as local. With gNoPW192 off, the function returns
        ''' False at once, since nothing assigns the result. With it on, a client is local if it is
        ''' in the host's own subnet or in any entry of gWebSubnets. An exception is logged and also
        ''' gives False.
        ''' </summary>
        Private Function ServerRead_is_local_add(ByRef remoteIP As Net.IPAddress, ByRef localIP As Net.IPAddress) As Boolean
            Dim arrWebSubnets() As String
            Dim arrSub As Array
            Dim Cnt As Integer

            ' error handling to try to prevent server crashes
            Try

                If gNoPW192 Then
                    If Global_Utils.SameSubnet(localIP.ToString, Global_Utils.NetMask2IPPrefix(gHostSubnetMask), remoteIP.ToString) Then ServerRead_is_local_add = True : Exit Function  ' keep for backwards compatibility

                    ' A missing or blank subnet list leaves the result False, because the
                    ' host-subnet test above has already failed.
                    If gWebSubnets Is Nothing Then Exit Function
                    If gWebSubnets.Trim = "" Then Exit Function

                    ' Entries are separated by commas. Empty entries, such as those left by a
                    ' trailing or doubled comma, are skipped inside the loop.
                    arrWebSubnets = gWebSubnets.Split(",")
                    For Cnt = 0 To UBound(arrWebSubnets)
                        If arrWebSubnets(Cnt) <> "" Then
                            ' FixSubnet returns an array indexed by cFixSubnetEnums, which
                            ' supplies the network and prefix for the test. The first entry that
                            ' contains remoteIP ends the search with True.
                            arrSub = Global_Utils.FixSubnet(arrWebSubnets(Cnt))
                            If Global_Utils.SameSubnet(arrSub(cFixSubnetEnums.cSubNet_const), arrSub(cFixSubnetEnums.cNetworkPrefix_const), remoteIP.ToString) Then
                                ServerRead_is_local_add = True
                                Exit Function
                            End If
                        End If
                    Next
                End If

            Catch ex As Exception
                ' Logging is the only effect. The result stays at its default of False, so a
                ' failure never marks a client as local.
                Global_Utils.WriteMon("Error", "Exception in local_add: " & ex.Message)
            End Try

        End Function

        ''' <summary>
        ''' Rebuilds the shared global gCookiePairs from the headers of this request, overwriting
        ''' whatever an earlier request left there. Each name=value pair from each header whose text
        ''' contains "COOKIE" becomes one entry, in header order.
        ''' </summary>
        Private Sub ServerRead_GetCookies(ByRef state As StateObject)
            Dim s As String
            Dim si As Short
            Dim su As Short
            Dim ui As Short
            Dim CPtemp As String = ""
            Dim CNtemp As String = ""
            Dim CVtemp As String = ""
            Dim bVNS As Boolean = False
            Dim idx As Integer

            Try
                If state.hdrs IsNot Nothing Then
                    If state.hdrs.Count > 0 Then
                        ' In VB, ReDim takes an upper bound, so Count headers give Count+1 slots.
                        ' A request whose cookie pairs outnumber the slots grows the array below.
                        ReDim gCookiePairs(state.hdrs.Count)
                        idx = 0
                        For Each s In state.hdrs
                            ' The test is case-insensitive and matches anywhere in the line. Any
                            ' header whose name or value contains the word is therefore parsed as
                            ' a cookie line.
                            If InStr(1, UCase(s), "COOKIE") <> 0 Then

                                ' Only the text after the first colon is treated as cookie data,
                                ' so the header name itself is never split into pairs.
                                si = InStr(1, s, ":")
                                If si <> 0 Then
                                    CPtemp = Mid(s, si + 1)   'process cookie
                                    Dim sData() As String
                                    ' For example, "Cookie: a=1; b=2" yields " a=1" and " b=2".
                                    ' After trimming, these give names a and b with values 1 and
                                    ' 2.
                                    sData = Split(CPtemp, ";")
                                    For su = 0 To UBound(sData) ' look through each cookie name/val pair
                                        If sData(su) <> "" Then
                                            CPtemp = sData(su)
                                            ' The split is at the first "=", so a value may itself
                                            ' contain "=" and is kept whole. A piece without "="
                                            ' is ignored.
                                            si = InStr(1, CPtemp, "=")
                                            If si <> 0 Then  ' seems we have a cookie

                                                CNtemp = Mid(CPtemp, 1, si - 1)
                                                CNtemp = CNtemp.Trim ' eliminate extra spaces
                                                CVtemp = Mid(CPtemp, si + 1) ' the rest of string should be value
                                                CVtemp = CVtemp.Trim
                                                ' The array grows by 20 slots once idx passes its
                                                ' upper bound. For example, three headers give
                                                ' bounds 0 to 3; the fifth pair (idx 4) grows the
                                                ' array to 0 to 23.
                                                ui = UBound(gCookiePairs)
                                                If ui < idx Then
                                                    ReDim Preserve gCookiePairs(ui + 20)
                                                End If
                                                gCookiePairs(idx).Name = CNtemp
                                                gCookiePairs(idx).Value = CVtemp
                                                idx += 1
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next

                        ' Shrinks the array to exactly the pairs found. When no pair was found,
                        ' the array keeps its Count+1 empty slots from the first ReDim.
                        If idx > 0 Then
                            ReDim Preserve gCookiePairs(idx - 1)
                        End If

                    End If
                End If
            Catch ex As Exception
                ' Pairs stored before the failure stay in gCookiePairs. The array is not trimmed
                ' on this path.
                Global_Utils.WriteMon("Error", "Error processing cookies from " & state.remoteip & ", " & ex.Message)
            End Try

        End Sub

        ''' <summary>
        ''' Gets the first header value based on provided header key
        ''' </summary>
        ''' <param name="state"></param>
        ''' <param name="header"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetHeaderByName(ByRef state As StateObject, ByVal header As String) As String
            ' Returns the value of the first header whose name matches. The name is the part
            ' before the first colon, trimmed and compared without regard to case. The returned
            ' value is trimmed. Returns "" when hdrs is Nothing, when no header matches, or when
            ' anything throws.
            Try
                If state.hdrs IsNot Nothing Then
                    For Each s As String In state.hdrs
                        ' The limit of 2 keeps later colons in the value. For example, "Host:
                        ' pc:8080" gives "pc:8080".
                        Dim param = s.Split(":".ToCharArray, 2)
                        If param(0).Trim.ToUpper = header.ToUpper Then
                            Return param(1).Trim
                        End If
                    Next
                End If
            Catch : End Try
            Return ""
        End Function

        ''' <summary>
        ''' Gets the first cookie value from state if value is present
        ''' </summary>
        ''' <param name="state"></param>
        ''' <param name="cookie"></param>
        ''' <returns></returns>
        Public Function GetCookieByName(ByRef state As StateObject, ByVal cookie As String) As String
            ' Uses the same header and pair parsing as ServerRead_GetCookies but leaves
            ' gCookiePairs untouched. It returns the first pair whose name matches, as soon as it
            ' is found, or "" when none matches.
            Dim s As String
            Dim si As Short
            Dim su As Short
            Dim ui As Short
            Dim CPtemp As String = ""
            Dim CNtemp As String = ""
            Dim CVtemp As String = ""
            Dim bVNS As Boolean = False
            Dim idx As Integer
            Try
                If state.hdrs IsNot Nothing Then
                    If state.hdrs.Count > 0 Then
                        idx = 0
                        For Each s In state.hdrs
                            If InStr(1, UCase(s), "COOKIE") <> 0 Then

                                si = InStr(1, s, ":")
                                If si <> 0 Then
                                    CPtemp = Mid(s, si + 1)   'process cookie
                                    Dim sData() As String
                                    sData = Split(CPtemp, ";")
                                    For su = 0 To UBound(sData) ' look through each cookie name/val pair to see if is ours. Each session has a unique id for this to work
                                        If sData(su) <> "" Then
                                            CPtemp = sData(su)
                                            si = InStr(1, CPtemp, "=")
                                            If si <> 0 Then  ' seems we have a cookie

                                                CNtemp = Mid(CPtemp, 1, si - 1)
                                                CNtemp = CNtemp.Trim ' eliminate extra spaces
                                                CVtemp = Mid(CPtemp, si + 1) ' the rest of string should be value
                                                CVtemp = CVtemp.Trim

                                                ' Names are compared in lower case, so "SessionID"
                                                ' matches a request for "sessionid".
                                                If (CNtemp.ToLower = cookie.ToLower) Then
                                                    Return CVtemp
                                                End If

                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                Global_Utils.WriteMon("Error", "Error processing cookies from " & state.remoteip & ", " & ex.Message)
            End Try
            Return ""
        End Function

#End Region ' cookies headers

#Region "AuthenThreadStuff"

        ''' <summary>
        ''' True when any session in gSessions belongs to this user name. The lock is held for the
        ''' whole scan. Any exception, such as an entry of another type, gives False.
        ''' </summary>
        Private Function CheckLoggedIn(ByVal user As String) As Boolean
            Dim de As DictionaryEntry
            Dim e As IDictionaryEnumerator
            Dim obj As session_entry
            Try
                ' Other threads that lock the same SyncRoot cannot change gSessions while it is
                ' enumerated, so the enumerator stays valid.
                SyncLock gSessions.SyncRoot
                    e = gSessions.GetEnumerator

                    Do While (e.MoveNext())
                        de = CType(e.Current, DictionaryEntry)
                        obj = de.Value
                        If (obj.user = user) Then
                            Return True
                        End If
                    Loop
                End SyncLock

            Catch
            End Try
            Return False
        End Function

        ' returns true if the username passed timed out and we need to prompt for a login
        Private Function CheckUserTimedOut(ByVal user As String) As Boolean
            Dim obj As session_entry
            Dim de As DictionaryEntry
            Dim e As IDictionaryEnumerator

            If gInactivityLogin = False Then Return False ' if disabled, we are never timed out
            SyncLock gSessions.SyncRoot
                e = gSessions.GetEnumerator
                Do While (e.MoveNext)
                    de = CType(e.Current, DictionaryEntry)
                    obj = de.Value
                    If obj.user = user Then
                        ' A session counts as timed out when its login_time is more than 10
                        ' minutes old. Only the first session of this user is examined, because
                        ' both branches return or continue only for that match.
                        If DateDiff(DateInterval.Minute, obj.login_time, Date.Now) > 10 Then ' more than 10 minutes since login, timeout
                            ' login_time is set to now before True is returned to the caller.
                            obj.login_time = Date.Now
                            Return True
                        End If
                    End If

                Loop
            End SyncLock
            Return False
        End Function

        ''' <summary>
        ''' Looks for a Basic Authorization header and decodes the base64 text "user:password".
        ''' CheckUser then decides, and the outcome goes into the ByRef authorized flag. On success
        ''' the shared gLastLoggedInUser and gCurrentUserObj are set, along with state.UserName and
        ''' state.UserRights. Only the first header holding both "AUTHORIZATION" and "BASIC" is
        ''' acted on.
        ''' </summary>
        Private Sub ServerRead_GetAuthorization(ByRef state As StateObject, ByRef authorized As Boolean, ByRef local_add As Boolean, ByRef ip As Net.IPAddress)
            Dim s_data As String
            Dim eptr As Integer
            Dim sPassword As String = ""
            Dim sUser() As String
            Try
                For Each s_data In state.hdrs
                    If InStr(1, UCase(s_data), "AUTHORIZATION") <> 0 Then
                        ' 512 is the SERVER bit of gDebug, so these traces appear only when server
                        ' debugging is enabled.
                        If (gDebug And 512) = 512 Then
                            fDEBUG_SERVER("Read_Authorization: Found Authorization Header")
                        End If

                        eptr = InStr(1, UCase(s_data), "BASIC")
                        If eptr <> 0 Then ' found the Basic authorization
                            If (gDebug And 512) = 512 Then
                                fDEBUG_SERVER("Read_Authorization: Found BASIC Authorization, Checking User and Pass")
                            End If

                            ' eptr points at the "B" of "BASIC". Adding 6 skips "Basic" and the
                            ' space after it, leaving only the encoded credentials.
                            sPassword = Mid$(s_data, eptr + 6).Trim
                            Dim Dcodebuff() As Byte
                            ' Text that is not valid base64 throws here. The Catch below then
                            ' reports a bad user/pass format and sets authorized to False.
                            Dcodebuff = System.Convert.FromBase64String(sPassword)
                            ' ASCIIEncoding.Default is the inherited Encoding.Default, so the
                            ' bytes are read with the system default encoding.
                            sPassword = ASCIIEncoding.Default.GetString(Dcodebuff, 0, Dcodebuff.Length)

                            ' The limit of 2 keeps any colon in the password. Decoded text with no
                            ' colon gives a single element, so sUser(1) throws and ends in the
                            ' Catch below.
                            sUser = Split(sPassword, ":", 2)
                            If CheckUser(sUser(0), sUser(1)) Then ' yep, user and pass are good, need to make sure user has not timed out
                                If (gDebug And 512) = 512 Then
                                    fDEBUG_SERVER("Read_Authorization: User/Pass ACCEPTED, Checking Timeout")
                                End If

                                ' A user who is past the timeout is not authorized on this
                                ' request. gLcnt is raised so that ServerRead_DoLoginPrompt, which
                                ' builds its realm from gLcnt, sends a new realm name.
                                If CheckUserTimedOut(sUser(0).ToLower) Then
                                    If (gDebug And 512) = 512 Then
                                        fDEBUG_SERVER("Read_Authorization: User/Pass ACCEPTED, Timeout invoked, displaying LOGIN prompt.")
                                    End If

                                    gLcnt += 1

                                Else

                                    If (gDebug And 512) = 512 Then
                                        fDEBUG_SERVER("Read_Authorization: User/Pass ACCEPTED, Not Timed Out")
                                    End If

                                    authorized = True
                                    ' These globals are shared by all connections. The last
                                    ' request that authenticates decides the current user.
                                    gLastLoggedInUser = sUser(0).ToLower

                                    SetCurrentUserObj(gLastLoggedInUser)

                                    ' hdrs is indexed from 1 elsewhere in the class, so hdrs(1) is
                                    ' the first stored line, the request line. Only GET and HEAD
                                    ' requests can write the login to the log.
                                    If (InStr(1, state.hdrs(1), "GET") <> 0 Or InStr(1, state.hdrs(1), "HEAD") <> 0) Then
                                        If (gWebSvrLogLoginsEnabled And Not local_add) Then
                                            ' The login is logged only when the user had no
                                            ' session yet or the address differs from
                                            ' glastiplogin. Repeated requests from the same
                                            ' browser therefore do not flood the log. This check
                                            ' has to run before LoginUser below records the
                                            ' session.
                                            If (Not CheckLoggedIn(sUser(0).ToLower)) Or (ip.ToString <> glastiplogin) Then ' only log on first login
                                                WriteMon("Web Server", "Web Server authorized login successful from: " & ip.ToString & " User: " & gLastLoggedInUser)
                                            End If
                                        End If
                                    End If

                                    ' Runs after the logging check, so CheckLoggedIn above sees
                                    ' the sessions as they were before this request.
                                    LoginUser(sUser(0).ToLower, gLcnt)


                                    ' For a request with a nonzero MYHSClientID, the host address
                                    ' is remembered instead of the client's.
                                    If state.MYHSClientID = 0 Then
                                        glastiplogin = ip.ToString
                                    Else
                                        glastiplogin = gHostIP
                                    End If
                                End If
                                ' Reached from both the timed-out branch and the accepted branch.
                                ' state gets the lower-case user name and the Rights of whatever
                                ' gCurrentUserObj holds at this point.
                                state.UserName = sUser(0).ToLower
                                state.UserRights = gCurrentUserObj.Rights
                                Exit Sub
                            Else
                                ' default user/pass are not valid
                                If (gDebug And 512) = 512 Then
                                    fDEBUG_SERVER("Read_Authorization: User/Pass INVALID")
                                End If

                                ' Bad credentials from a local address leave authorized as the
                                ' caller passed it in. A local client can therefore still be let
                                ' in without valid credentials.
                                If local_add Then
                                    If (gDebug And 512) = 512 Then
                                        fDEBUG_SERVER("Read_Authorization: User/Pass INVALID, authorized by Local Subnet")
                                    End If

                                Else
                                    authorized = False
                                    gLastLoggedInUser = ""
                                    If gWebSvrLogLoginsEnabled Then WriteMon("Web Server", "Web Server login failed from: " & ip.ToString & " User: " & sUser(0))
                                End If
                                ' Stops after the first Basic header, whether or not it was
                                ' accepted.
                                Exit Sub
                            End If

                        End If
                    End If
                Next
            Catch ex As Exception
                ' Any failure counts as a rejected login and clears the shared current-user name.
                authorized = False
                gLastLoggedInUser = ""
                If gWebSvrLogLoginsEnabled Then
                    Dim usr As String = ""
                    Try
                        ' sUser is still Nothing when decoding failed before the split. This inner
                        ' Try keeps that case from throwing out of the handler.
                        usr = sUser(0)
                    Catch
                    End Try
                    WriteMon("Web Server", "Web Server login failed due to bad user/pass format, from: " & ip.ToString & " User: " & usr)
                End If

            End Try
        End Sub

        ''' <summary>
        ''' Sets up the user for a request that carries no credentials. The client is authorized
        ''' when CheckUser accepts an empty user name and password, or when it comes from a local
        ''' address. The user then becomes GetLocalUser and is recorded as logged in.
        ''' </summary>
        Private Sub ServerRead_SetLocalUser(ByRef state As StateObject, ByRef authorized As Boolean, ByRef local_add As Boolean, ByRef ip As String)
            Try
                ' Ensures gCurrentUserObj and its username are not Nothing before they are copied
                ' into state. Without this, the copies below would fail.
                If gCurrentUserObj Is Nothing Then gCurrentUserObj = New Users
                If gCurrentUserObj.username Is Nothing Then gCurrentUserObj.username = ""
                state.UserName = gCurrentUserObj.username
                state.UserRights = gCurrentUserObj.Rights


                Dim sPassword As String = ""
                Dim GuestUser As String = ""

                ' An empty user name and password are passed to CheckUser. A local address alone
                ' is also enough to authorize the client.
                If CheckUser(GuestUser, sPassword) Or local_add Then
                    authorized = True ' user is OK even though they did not provide identification
                    gLastLoggedInUser = GetLocalUser()

                    SetCurrentUserObj(gLastLoggedInUser)
                    state.UserName = gCurrentUserObj.username
                    state.UserRights = gCurrentUserObj.Rights

                    ' Logging needs both gWebSvrLogLoginsEnabled and gLogLocalLogins. The inner
                    ' CheckLoggedIn test means only a user with no session is logged, even when
                    ' the address changed.
                    If gWebSvrLogLoginsEnabled And (Not CheckLoggedIn(gLastLoggedInUser) Or (ip <> glastiplogin)) Then
                        If gLogLocalLogins Then
                            If Not CheckLoggedIn(gLastLoggedInUser) Then
                                WriteMon("Web Server", "Web Server authorized local login successful from: " & ip & " User: " & gLastLoggedInUser)
                            End If
                        End If
                    End If

                    ' Runs after the logging tests, so those tests see the sessions as they were
                    ' before this login.
                    LoginUser(gLastLoggedInUser, gLcnt)
                    glastiplogin = ip
                    gForceLoginPrompt = True ' set so if we are not authorized, we can send back a force login prompt

                End If

            Catch ex As Exception
                ' ip is already a String, so ToString returns it unchanged.
                WriteMon("Error", "Error setting local user for client at " & ip.ToString & " :" & ex.Message)

            End Try
        End Sub

        ''' <summary>
        ''' Serves pages registered by plugins in two passes. First, entries in gRegLinks are
        ''' matched by the last path segment of the link. Then, only if nothing matched, entries in
        ''' gRegConfLinks are matched by the whole path after the leading "/". Each match sets
        ''' link_handled and sends a page.
        ''' </summary>
        Private Sub ServerRead_Handle_Registered_Links(ByRef state As StateObject, ByRef link_handled As Boolean, ByRef lnk As String)
            Dim linkname As String = ""
            Dim regl As RegLinks
            Dim page_to_send As String = ""
            ' The link is shown here before it is unescaped, so the trace holds the raw request
            ' text.
            If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcpserver_Read->Checking Registered Links for " & lnk)

            ' Decoding before the match lets "%20" in the request match a space in a registered
            ' link. Plugins also receive the decoded link.
            lnk = Uri.UnescapeDataString(lnk)

            Dim idx As Integer
            Dim de As DictionaryEntry
            Dim e As IDictionaryEnumerator
            Try
                ' The loop does not stop after a match, so each gRegLinks entry with the same link
                ' name sends its page.
                For idx = 0 To gRegLinks.Count - 1
                    If gRegLinks(idx) Is Nothing Then
                        Continue For
                    End If
                    regl = gRegLinks(idx)
                    Try
                        linkname = regl.wpdObj.link
                    Catch ex As Exception
                        Continue For
                    End Try

                    Dim linkToCheck As String = lnk
                    ' The query and any directory part are removed before comparing. For example,
                    ' "/dir/page?x=1" is compared as "page".
                    If linkToCheck.Contains("?") Then
                        linkToCheck = linkToCheck.Substring(0, linkToCheck.IndexOf("?"))
                    End If
                    If linkToCheck.Contains("/") Then
                        linkToCheck = linkToCheck.Substring(linkToCheck.LastIndexOf("/") + 1)
                    End If
                    If linkname = linkToCheck Then
                        link_handled = True
                        ' check to see if user has config access

                        If CheckUserAccess(1) Then
                            page_to_send &= "<p><b>Guests are not authorized to access this feature</b></p>"
                            Dim pp As New PageBuilderAndMenu.clsPageBuilder("temp")
                            pp.reset()
                            pp.AddBody(pp.AddTitleBar(regl.wpdObj.page_title) & page_to_send)
                            tcpsend_data(state, pp.BuildPage)
                        Else
                            ' this is a plugin link, send back the plugin page
                            If regl.wpdObj.IsJUI Then
                                ' JUI pages are built by gHSPI.GenJUIPage from the page
                                ' description itself, and GenPage is not called.
                                tcpsend_data(state, gHSPI.GenJUIPage(regl.wpdObj, state, lnk))
                            Else
                                Try
                                    ' A failing GenPage is logged, and page_to_send stays as it
                                    ' was, normally "". That empty text then goes out wrapped in
                                    ' the title bar.
                                    page_to_send = gHSPI.GenPage(regl.wpdObj.plugInName, lnk)
                                Catch ex As Exception
                                    WriteMon("Error", "Calling GenPage for plugin, link: " & lnk & " Error: " & ex.Message)
                                End Try
                                If (page_to_send Is Nothing) Then
                                    page_to_send = ""
                                End If
                                ' Plugin output is sent in one of three ways. Output containing
                                ' "HTTP/1.0" or "HTTP/1.1" anywhere, in any case, is sent raw as a
                                ' complete response. Output that starts with "\" after trimming is
                                ' treated as a file path. Anything else gets the title bar and is
                                ' sent as a built page.
                                If page_to_send.ToUpper.Contains("HTTP/1.0") Or page_to_send.ToUpper.Contains("HTTP/1.1") Then
                                    ' this is a page with a header already attached, send completely unaltered
                                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcpserver_Read->Sending RAW page " & lnk)

                                    tcp_start_send(state, page_to_send, True)
                                ElseIf page_to_send.Trim.StartsWith("\") Then
                                    ' just a filename, send a file
                                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcpserver_Read->Sending file " & lnk)
                                    TCPSendFile(state, page_to_send)
                                Else
                                    ' no header, send with standard header and footer
                                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcpserver_Read->Adding header/footer and sending to client " & lnk)
                                    Dim pp As New PageBuilderAndMenu.clsPageBuilder("temp")

                                    pp.reset()

                                    pp.AddBody(pp.AddTitleBar(regl.wpdObj.page_title) & page_to_send)
                                    tcpsend_data(state, pp.BuildPage)
                                End If
                            End If

                        End If

                        ' Cleared so the next matching entry starts from empty output.
                        page_to_send = ""
                    End If

                Next

            Catch ex As Exception
                WriteMon("Error", "Error processing plug-in links for " & lnk & " requested by " & state.UserName & " from " & state.remoteip & ", " & ex.Message)
            End Try

            ' process registered links for pages that do not appear in the system tab

            Try
                ' The second pass runs only when the first pass found no matching link.
                If Not link_handled Then
                    If (Not gRegConfLinks Is Nothing) Then
                        If gRegConfLinks.Count > 0 Then

                            e = gRegConfLinks.GetEnumerator
                            Do While (e.MoveNext())
                                de = CType(e.Current, DictionaryEntry)
                                regl = de.Value
                                Err.Clear()
                                Try
                                    linkname = regl.wpdObj.link
                                Catch ex As Exception
                                    Continue Do
                                End Try

                                If Err.Number = 0 Then
                                    ' idx becomes the length passed to Mid, which starts after the
                                    ' "/". Without a query, "/page" gives Len 5 - 1 = 4, so the
                                    ' compared text is "page". With "/page?x=1", the "?" is at 6,
                                    ' giving 6 - 2 = 4 and again "page". A path with directories
                                    ' such as "/a/b" is compared as "a/b".
                                    idx = InStr(1, lnk, "?")
                                    If idx = 0 Then
                                        idx = Len(lnk) - 1
                                    Else
                                        idx = idx - 2
                                    End If
                                    If linkname = Mid(lnk, 2, idx) Then ' note 2, lnk starts with /
                                        link_handled = True

                                        ' This guest notice uses PageTitle and PageFooter rather
                                        ' than the page builder used in the first pass.
                                        If CheckUserAccess(1) Then
                                            page_to_send = Web_UI_Util.PageTitle("", regl.wpdObj.page_title, state.UserName)
                                            page_to_send &= "<p><b>Guests are not authorized to access this feature</b></p>"
                                            page_to_send &= Web_UI_Util.PageFooter()
                                            tcpsend_data(state, page_to_send)
                                        Else
                                            If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcpserver_Read->get page from plugin " & lnk)

                                            Try
                                                page_to_send = gHSPI.GenPage(regl.wpdObj.plugInName, lnk)
                                            Catch ex As Exception
                                                WriteMon("Error", "Calling GenPage for plugin, link: " & lnk & " Error: " & ex.Message)
                                            End Try
                                            If (page_to_send Is Nothing) Then
                                                page_to_send = ""
                                            End If

                                            If page_to_send.ToUpper.Contains("HTTP/1.0") Or page_to_send.ToUpper.Contains("HTTP/1.1") Then
                                                ' this is a page with a header already attached, send completely unaltered
                                                If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcpserver_Read->Sending RAW page " & lnk)
                                                tcp_start_send(state, page_to_send, True)
                                            ElseIf page_to_send.Trim.StartsWith("\") Then
                                                ' just a filename, send a file
                                                If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcpserver_Read->Sending file " & lnk)
                                                TCPSendFile(state, page_to_send)
                                            Else
                                                ' no header, send with standard header and footer
                                                If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcpserver_Read->Adding header/footer and sending to client " & lnk)
                                                ' Output without its own header is wrapped in the
                                                ' standard page title and footer before sending.
                                                page_to_send = Web_UI_Util.PageTitle("", regl.wpdObj.page_title, state.UserName) & page_to_send
                                                page_to_send = page_to_send & Web_UI_Util.PageFooter()

                                                tcpsend_data(state, page_to_send)
                                            End If
                                        End If
                                        page_to_send = ""
                                    End If
                                End If
                            Loop

                        End If
                    End If
                End If

            Catch ex As Exception
                WriteMon("Error", "Error processing plug-in config links for " & lnk & " requested by " & state.UserName & " from " & state.remoteip & ", at:" & Erl.ToString & ", " & ex.Message)
            End Try

        End Sub


#End Region ' authen thread stuff

#End Region ' web server

    End Class

End Namespace
