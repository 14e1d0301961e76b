' Builds and sends the web server's HTTP responses. A POST is first offered to the registered
' plug-in links. A plug-in's output is sent raw when it already carries an HTTP status line, and
' is wrapped in a generated page otherwise. The POST is then offered to a short list of built-in
' pages that Server_Link_Exception admits. The tcpsend_* and tcp_start_send* methods write
' HTTP/1.0 headers, take the status from state.returnErrorCode when it is set, and pass headers
' and bodies to Send, several of them also incrementing state.disconnect.
#Region "Imports"
Imports System.Net.Sockets
Imports System.Text
Imports System.Web
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

#End Region

Namespace SyvoNia
Partial Friend Class Web_Server

    ''' <summary>
    ''' Offers a POST to the first registered link whose link text equals page exactly, case
    ''' included. It sets page_handled to True on a match, even if no response is sent. If nothing
    ''' matches, page_handled is left unchanged and nothing is sent.
    ''' </summary>
    Private Sub ServerPost_CheckRegLinks(ByRef page As String, ByRef page_handled As Boolean, ByRef data As String, ByRef state As StateObject)

        Dim pRegLinks As Web_Server.RegLinks
        Dim i As Integer
        Dim link As String = ""
        Dim post_data As String = ""
        Dim new_page As String = ""

        ' With errors resumed, a failing step goes on to the next line instead of aborting the
        ' loop, so each error-sensitive read below is bracketed by Err.Clear and an Err.Number
        ' check.
        On Error Resume Next

        Err.Clear()

        ' Entries that are Nothing are skipped, so a sparse gRegLinks list is tolerated.
        For i = 0 To gRegLinks.Count - 1
            If gRegLinks.Item(i) Is Nothing Then Continue For
            pRegLinks = gRegLinks.Item(i)

            ' If reading wpdObj.link fails, link keeps the previous entry's value under On Error
            ' Resume Next. Checking Err.Number keeps that stale value from being matched against
            ' page.
            Err.Clear()
            link = pRegLinks.wpdObj.link
            If Err.Number = 0 Then
                If page = link Then
                    page_handled = True
                    If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcp_post->Calling plug-in PagePut with data: " & link)
                    post_data = ""
                    ' Check user's access level to see if they should be allowed to perform this action
                    Dim access_level As Integer = 1
                    ' When the access check fails, PagePut is never called and post_data stays
                    ' empty, so the response comes from the GenPage branch below.
                    If SyvoNia.Global_Utils.CheckUserAccess(access_level) Then
                        post_data = gHSPI.PagePut(pRegLinks.wpdObj.plugInName, data)
                    End If

                    ' PagePut may return Nothing, which is normalised so the ToUpper and Len calls
                    ' below always see a string.
                    If post_data Is Nothing Then post_data = ""

                    ' Output containing "HTTP/1.0" or "HTTP/1.1" anywhere, in any case, is treated
                    ' as a complete response with its own status line and headers. It is sent
                    ' unchanged with disconnect set to True, and no headers are added here.
                    If post_data.ToUpper.Contains("HTTP/1.0") Or post_data.ToUpper.Contains("HTTP/1.1") Then
                        If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcp_post->Returning RAW plug-in PagePut: " & link)
                        tcp_start_send(state, post_data, True)
                    Else
                        Dim pagetemp As clsPageBuilder
                        Dim st As String
                        ' Non-empty plug-in text is placed under a title bar built from the link's
                        ' page_title, then sent with full headers through tcpsend_data.
                        If Len(post_data) > 0 Then
                            If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcp_post->Returning plug-in PagePut data: " & link)
                            pagetemp = New clsPageBuilder("temp")
                            pagetemp.reset()
                            pagetemp.AddBody(pagetemp.AddTitleBar(pRegLinks.wpdObj.page_title, "", False) & post_data)
                            st = pagetemp.BuildPage()
                            tcpsend_data(state, st, "text/html")
                        Else
                            ' An empty PagePut result asks the plug-in for a page instead, passing
                            ' gLastPage. The result goes through the same raw-or-wrapped choice as
                            ' above.
                            new_page = gHSPI.GenPage(pRegLinks.wpdObj.plugInName, gLastPage)
                            If new_page Is Nothing Then new_page = ""
                            If new_page.ToUpper.Contains("HTTP/1.0") Or new_page.ToUpper.Contains("HTTP/1.1") Then
                                If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcp_post->Empty PagePut Return, Returning plug-in GenPage data RAW: " & link)
                                tcp_start_send(state, new_page, True)
                            Else
                                If (gDebug And 512) = 512 Then fDEBUG_SERVER("tcp_post->Empty PagePut Return, Returning plug-in GenPage data COOKED: " & link)
                                pagetemp = New clsPageBuilder("temp")
                                pagetemp.reset()
                                pagetemp.AddBody(pagetemp.AddTitleBar(pRegLinks.wpdObj.page_title, "", False) & new_page)
                                st = pagetemp.BuildPage()
                                tcpsend_data(state, st, "text/html")
                            End If
                        End If
                    End If

                    ' Stops at the first matching link, so at most one response is sent per
                    ' request even if several entries share the same link text.
                    Exit For
                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Handles the few built-in POST pages. It sets page_handled to True only when one of its cases
    ''' sends a response.
    ''' </summary>
    Private Sub ServerPost_BigCaseStatement(ByRef page As String, ByRef state As StateObject, ByRef page_handled As Boolean)
        Dim st As String = ""
        Dim index2 As Integer = -1
        Dim new_page As String

        ' confPage is reset and given a menu bar before the link check, so this happens even when
        ' the method returns without handling the page.
        confPage.reset()
        confPage.AddMenuBar()
        '------------------------------------------
        'here are the links that should always be checked
        If Server_Link_Exception(page) = False Then
            Return
        End If

        ' page_handled is set optimistically here and cleared again in Case Else. The caller
        ' therefore sees True only when "blan" or "repl" produced a response.
        page_handled = True
        ' Dispatch uses the first four characters of page as received, without the
        ' leading-separator stripping that Server_Link_Exception applies.
        Select Case Mid(page, 1, 4)
            Case "blan"
                tcpsend_data(state, "&nbsp;", "text/html")
            Case "repl"
                ' The replace-device POST is processed first, and its returned text is passed to
                ' Replace_Device along with confPage to build the page that is sent.
                new_page = HandleReplaceDevicePost(state)
                tcpsend_data(state, Replace_Device(confPage, state, new_page), "text/html")
            Case Else
                page_handled = False
        End Select

    End Sub

    ''' <summary>
    ''' This function checks the EXCEPTIONS to the handling pages on their own
    ''' </summary>
    ''' <param name="Link_Page">The actual HTML page request.</param>
    ''' <returns>True if the link was an exception, otherwise false.</returns>
    ''' <remarks>This function is for exceptions ONLY.</remarks>
    Private Function Server_Link_Exception(ByVal Link_Page As String) As Boolean

        ' A Nothing argument is treated as an empty request and returns False through the checks
        ' below.
        If Link_Page Is Nothing Then Link_Page = ""

        If Link_Page.Trim = "" Then
            Return False
        ElseIf Link_Page.Trim.Length < 4 Then
            Return False
        End If

        ' At most one leading "/", then one "\", then one "." are removed, in that order. For
        ' example, "/.evop" becomes "evop", but "./evop" becomes "/evop".
        Dim Work_String As String = Link_Page.Trim
        If Work_String.StartsWith("/") Then Work_String = Mid(Work_String, 2)
        If Work_String.StartsWith("\") Then Work_String = Mid(Work_String, 2)
        If Work_String.StartsWith(".") Then Work_String = Mid(Work_String, 2)

        ' The first length check ran before stripping. For example, "/abc" passes it with length 4
        ' but is only "abc" here, so it returns False.
        If Work_String.Length < 4 Then
            Return False
        ElseIf Work_String.Length = 4 Then
            Return True
        Else
            ' Longer requests are matched case-insensitively against known page prefixes; the
            ' first prefix that matches returns True.
            If Work_String.Trim.ToLower = "code" Then
                '' Plug-in link
                Return True
            ElseIf Work_String.ToLower.StartsWith("conf_") Then
                '' Edit/Configure Events
                Return True
            ElseIf Work_String.ToLower.StartsWith("even0") Then
                '' Event/Triggers
                Return True
            ElseIf Work_String.ToLower.StartsWith("deun") Then
                '' Devices Unassigned
                Return True
            ElseIf Work_String.ToLower.StartsWith("dvop") Then
                '' Devices (List, Watch, By Floor, By Room, By Type, By Name)
                Return True
            ElseIf Work_String.ToLower.StartsWith("dvgp") Then
                '' Device Groups
                Return True
            ElseIf Work_String.ToLower.StartsWith("devc") Then
                '' Devices - Edit/Configure
                Return True
            ElseIf Work_String.ToLower.StartsWith("evop") Then
                '' Events (Enabled, Status, ByName, By Device)
                Return True
            ElseIf Work_String.ToLower.StartsWith("evcd") Then
                '' Events Custom
                Return True
            ElseIf Work_String.ToLower.StartsWith("evdr") Then
                '' Events Device Related
                Return True
            ElseIf Work_String.ToLower.StartsWith("mnzw") Then
                '' Menu Zone Walkthrough
                Return True
            ElseIf Work_String.ToLower.StartsWith("mnza") Then
                '' Menu Zone Walkthrough / Actions
                Return True
            ElseIf Work_String.ToLower.StartsWith("mnzs") Then
                '' Menu Zone Walkthrough / Status
                Return True
            ElseIf Work_String.ToLower.Trim = "plug" Then
                '' Plug-in link
                Return True
            ElseIf Work_String.ToLower.StartsWith("repl") Then
                '' Replace
                Return True
            ElseIf Work_String.ToLower.StartsWith("swlo") Then
                '' SWitch LOgs
                Return True
            ElseIf Work_String.ToLower.Trim = "tool" Then
                '' ToolBar
                Return True
            ElseIf Work_String.ToLower.StartsWith("zwcf") Then
                '' ZWave CoNFig
                Return True
            ElseIf Work_String.ToLower.StartsWith("zwsn") Then
                '' ZWave StatisticsNode
                Return True
            ElseIf Work_String.ToLower.Trim = "zwho" Then
                Return True
            Else
                ' For unlisted prefixes, the fifth character decides. "&" or "?" accepts any
                ' four-character name with a query, so "abcd?x=1" returns True.
                Select Case Mid(Work_String, 5, 1).ToLower
                    Case "&", "?"
                        Return True
                    Case Else
                        Dim is_numeric As Boolean = False
                        ' Character codes 48 to 57 are the digits 0 to 9. So "mail3" is accepted
                        ' by the checks below and "mailx" is not.
                        If Asc(Mid(Work_String, 5, 1)) >= 48 And Asc(Mid(Work_String, 5, 1)) <= 57 Then is_numeric = True
                        If Work_String.ToLower.StartsWith("deva") And is_numeric Then
                            Return True
                        ElseIf Work_String.ToLower.StartsWith("evoc") And is_numeric Then
                            '' Event Log Options Customize
                            Return True
                        ElseIf Work_String.ToLower.StartsWith("mail") And is_numeric Then
                            Return True
                        ElseIf Work_String.ToLower.StartsWith("mrep") And is_numeric Then
                            Return True
                        ElseIf Work_String.ToLower.StartsWith("mess") And is_numeric Then
                            '' Mobile Device MESSage
                            Return True
                        Else
                            ' A five-or-more-character request whose fifth character is neither a
                            ' query mark nor a digit after one of these prefixes is rejected.
                            Return False
                        End If
                End Select
            End If
        End If

    End Function

    ''' <summary>
    ''' Returns the value of the first hseventnumber or hsdevicenumber pair in the request state,
    ''' with names matched case-insensitively. Returns -1 when state is Nothing or neither pair is
    ''' present.
    ''' </summary>
    Private Function GetEvDvNumber(ByRef state As StateObject) As Integer

        Dim i As Integer
        Dim Node As Integer = -1

        If state Is Nothing Then Return -1

        ' Pairs are scanned in stored order, so whichever of the two names appears first wins,
        ' even if the other is present too.
        For i = 0 To state.lPairs - 1
            If state.tPair(i).Name.ToLower = "hseventnumber" Then
                ' Val reads the leading number and ignores the rest, and Convert.ToInt32 rounds
                ' it. So "42abc" gives 42, "abc" gives 0, and "12.7" gives 13.
                Node = Convert.ToInt32(Val(state.tPair(i).Value.Trim))
                Return Node
            ElseIf state.tPair(i).Name.ToLower = "hsdevicenumber" Then
                Node = Convert.ToInt32(Val(state.tPair(i).Value.Trim))
                Return Node
            End If
        Next
        Return -1

    End Function

    ''' <summary>
    ''' Sends only a header block with a zero Content-Length. Because disconnect is True,
    ''' state.disconnect is not incremented.
    ''' </summary>
    Private Sub TCPSendDefaultHeader(ByRef state As StateObject, sRequest As String)

        Dim st As New StringBuilder
        Dim send_this_data As String
        On Error Resume Next

        st.Append("HTTP/1.0 200 OK" & vbCrLf)
        st.Append("Server: Nimbus" & vbCrLf)
        st.Append("Cache-Control: no-cache" & vbCrLf)
        st.Append(GetContentType(sRequest))
        st.Append("Accept-Ranges: none" & vbCrLf)
        ' The double CRLF after the zero length ends the header block, so no body is expected.
        st.Append("Content-Length: " & "0" & vbCrLf & vbCrLf)

        send_this_data = st.ToString
        tcp_start_send(state, send_this_data, True)

    End Sub

    ''' <summary>
    ''' Chooses a Content-Type line by the request's trailing text, with no dot required. Branches
    ''' are tried in order and the first match wins, so "SONG.MP3" gets audio/mpeg.
    ''' </summary>
    Private Function GetContentType(sRequest As String) As String
        Dim newHead As New System.Text.StringBuilder

        ' EndsWith here is case-sensitive, so only upper-case suffixes match. A request ending in
        ' "gif" falls through to the final branch.
        If sRequest.EndsWith("GIF") Then
            newHead.Append("Content-Type: image/gif" & vbCrLf)
            ' Several media branches add two DLNA header lines after the Content-Type; their
            ' values are sent exactly as written.
            newHead.Append("contentFeatures.dlna.org: DLNA.ORG_PN=GIF_LRG;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            newHead.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("JPG") Or sRequest.EndsWith("JPEG") Then
            newHead.Append("Content-Type: image/jpeg" & vbCrLf)
            newHead.Append("contentFeatures.dlna.org: DLNA.ORG_PN=JPEG_LRG;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            newHead.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("PNG") Then
            newHead.Append("Content-Type: image/png" & vbCrLf)
            newHead.Append("contentFeatures.dlna.org: DLNA.ORG_PN=PNG_LRG;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            newHead.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("SVG") Then
            newHead.Append("Content-Type: image/svg+xml" & vbCrLf)
            newHead.Append("contentFeatures.dlna.org: DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            newHead.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("HTM") Or sRequest.EndsWith("HTML") Then
            newHead.Append("Content-Type: text/html" & vbCrLf)
        ElseIf sRequest.EndsWith("WML") Then
            newHead.Append("Content-Type: text/vnd.wap.wml" & vbCrLf)
        ElseIf sRequest.EndsWith("WBMP") Then
            newHead.Append("Content-Type: image/vnd.wap.wbmp" & vbCrLf)
        ElseIf sRequest.EndsWith("WMLC") Or sRequest.EndsWith("WSC") Then
            newHead.Append("Content-Type: application/vnd.wap.wmlc" & vbCrLf)
        ElseIf sRequest.EndsWith("WMLS") Or sRequest.EndsWith("WMLSCRIPT") Or sRequest.EndsWith("WS") Then
            newHead.Append("Content-Type: text/vnd.wap.wmlscript" & vbCrLf)
        ElseIf sRequest.EndsWith("WAV") Then
            newHead.Append("Content-Type: audio/x-wav" & vbCrLf)
            newHead.Append("contentFeatures.dlna.org: DLNA.ORG_OP=00;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            newHead.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("SWF") Then
            newHead.Append("Content-Type: application/x-shockwave-flash" & vbCrLf)
        ElseIf sRequest.EndsWith("SPF") Then
            newHead.Append("Content-Type: application/futuresplash" & vbCrLf)
        ElseIf sRequest.EndsWith("CSS") Then
            newHead.Append("Content-Type: text/css" & vbCrLf)
        ElseIf sRequest.EndsWith("MP3") Then
            newHead.Append("Content-Type: audio/mpeg" & vbCrLf)
            newHead.Append("contentFeatures.dlna.org: DLNA.ORG_PN=MP3;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            newHead.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("MPG") Then
            newHead.Append("Content-Type: video/mpeg" & vbCrLf)
            newHead.Append("contentFeatures.dlna.org: DLNA.ORG_PN=MPEG1;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            newHead.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("AVI") Then
            newHead.Append("Content-Type: video/avi" & vbCrLf)
            newHead.Append("contentFeatures.dlna.org: DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            newHead.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("MP4") Then
            newHead.Append("Content-Type: video/mp4" & vbCrLf)
            newHead.Append("contentFeatures.dlna.org: DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            newHead.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("WMV") Then
            newHead.Append("Content-Type: video/x-ms-wmv" & vbCrLf)
            newHead.Append("contentFeatures.dlna.org: DLNA.ORG_PN=WMVMED_BASE;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            newHead.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("WMA") Then
            newHead.Append("Content-Type: audio/x-ms-wma" & vbCrLf)
            newHead.Append("contentFeatures.dlna.org: DLNA.ORG_PN=WMABASE;DLNA.ORG_OP=01;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            newHead.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("OGG") Then
            newHead.Append("Content-Type: audio/ogg" & vbCrLf)
            newHead.Append("contentFeatures.dlna.org: DLNA.ORG_OP=00;DLNA.ORG_CI=1;DLNA.ORG_FLAGS=01500000000000000000000000000000" & vbCrLf)
            newHead.Append("transferMode.dlna.org: Streaming" & vbCrLf)
        ElseIf sRequest.EndsWith("JS") Then
            newHead.Append("Content-Type: application/javascript" & vbCrLf)
        ElseIf sRequest.EndsWith("ICO") Then
            newHead.Append("Content-Type: image/x-ico" & vbCrLf)
        ElseIf sRequest.EndsWith("ZIP") Then
            newHead.Append("Content-Type: application/zip" & vbCrLf)
        Else
            ' Requests matching no suffix get the bare "application/" type, with an empty subtype.
            newHead.Append("Content-Type: application/" & vbCrLf)
        End If

        Return newHead.ToString

    End Function

    Private Sub TCPSendRedirect(ByRef state As StateObject, ByRef redirect As String)

        Dim st As New StringBuilder
        Dim send_this_data As String = ""

        On Error Resume Next

        ' A page with the status line and headers; the browser moves on through a zero-second meta refresh.
        send_this_data = "<html><head>"
        send_this_data &= "<META HTTP-EQUIV=REFRESH CONTENT=""0;URL=" & redirect & """>"
        send_this_data &= "</head><body></body></html>"

        ' tcpsend_data adds the status line, headers and byte length, and its default content type
        ' of text/html applies to this page.
        tcpsend_data(state, send_this_data)

    End Sub

    ''' <summary>
    ''' Tell the web browsers about our AJAX call
    ''' And send our data to the browser
    ''' </summary>
    ''' <param name="state"></param>
    ''' <param name="data"></param>
    ''' <param name="content_type"></param>
    ''' <remarks></remarks>
    Friend Sub tcpsend_data(ByRef state As StateObject, ByRef data As String, Optional content_type As String = "text/html")
        ' Writes a complete response: the status line, headers, a Content-Length taken from the
        ' encoded body, and then the body bytes.
        Dim st As New StringBuilder
        Dim errmsg As String = "200 OK"

        ' now check to see if is this is an error msg that we want to send
        If state.returnErrorCode <> "" Then
            errmsg = state.returnErrorCode
        End If

        st.Append("HTTP/1.0 " + errmsg + vbCrLf)

        st.Append("Server: Nimbus" + vbCrLf)
        st.Append("Cache-Control: no-cache" + vbCrLf)
        st.Append("Access-Control-Allow-Origin: *" + vbCrLf)

        st.Append("Content-Type: " + content_type + "; charset=" + WebEncoding.WebName + vbCrLf)

        st.Append("Accept-Ranges: none" + vbCrLf)

        Dim b() As Byte
        ' The body is encoded once and the byte count is taken from that result. Content-Length
        ' therefore counts bytes, not characters; with a UTF-8 WebEncoding, "é" counts as 2.
        b = WebEncoding.GetBytes(data)

        st.Append("Content-Length: " + b.Length.ToString + vbCrLf + vbCrLf)
        ' Unlike tcp_start_send, this counter is incremented on every call, with no disconnect
        ' argument involved.
        state.disconnect += 1

        ' Headers are sent before the body bytes, so the two Send calls must stay in this order.
        Send(state, st.ToString)
        Send(state, b, b.Length)

    End Sub

    ''' <summary>
    ''' Sends only the status line and headers, with no Content-Length, ending in the blank line
    ''' that closes the header block. The body has to follow through a later send on the same state.
    ''' </summary>
    Friend Sub tcpsend_header(ByRef state As StateObject, ByRef mime_type As String)
        Dim st As New StringBuilder
        Dim errmsg As String = "200 OK"

        ' now check to see if is this is an error msg that we want to send
        If state.returnErrorCode <> "" Then
            errmsg = state.returnErrorCode
        End If

        st.Append("HTTP/1.0 " + errmsg + vbCrLf)

        st.Append("Server: Nimbus" + vbCrLf)
        st.Append("Cache-Control: no-cache" + vbCrLf)
        st.Append("Access-Control-Allow-Origin: *" + vbCrLf)
        st.Append("Content-Type: " + mime_type + "; charset=" + WebEncoding.WebName + vbCrLf)
        st.Append("Accept-Ranges: none" + vbCrLf + vbCrLf)

        ' Sent with disconnect set to False, which increments state.disconnect before Send.
        tcp_start_send(state, st.ToString, False)

    End Sub

    ''' <summary>Sends the script.</summary>
    ''' <param name="state">The queue object.</param>
    ''' <param name="st">The string to send.</param>
    ''' <param name="disconnect">Set to "true" to disconnect after send else "false".</param>
    ''' <remarks>Do not send binary data via this function.</remarks>
    Public Sub tcp_start_send_script(ByRef state As StateObject, ByRef st As String, ByRef disconnect As Boolean)

        Dim st2 As New StringBuilder
        Dim errmsg As String = "200 OK"
        Dim mime_type As String = ""

        ' A header block is written only when state.content_type is set. Otherwise st goes out as
        ' is, with no headers.
        If state.content_type <> "" Then

            ' now check to see if is this is an error msg that we want to send
            If state.returnErrorCode <> "" Then
                errmsg = state.returnErrorCode
            End If

            mime_type = state.content_type

            st2.Append("HTTP/1.0 " + errmsg + vbCrLf)
            st2.Append("Server: Nimbus" + vbCrLf)
            st2.Append("Cache-Control: no-cache" + vbCrLf)
            st2.Append("Content-Type: " + mime_type + "; charset=" + WebEncoding.WebName + vbCrLf + vbCrLf)

            ' Headers are sent first, with disconnect set to False, so the body sent below follows
            ' on the same state.
            tcp_start_send(state, st2.ToString, False)
            ' Clearing content_type means later calls on the same state send only their text, so
            ' the header block goes out once.
            state.content_type = ""
        End If

        tcp_start_send(state, st, disconnect)

    End Sub

    ''' <summary>Sends the binary writed data.</summary>
    ''' <param name="state">The queue object.</param>
    ''' <param name="st">The byte() to send.</param>
    ''' <param name="disconnect">Set to "true" to disconnect after send else "false".</param>
    ''' <remarks>This function will send binary data.</remarks>
    Public Sub tcp_start_send_binarywrite(ByRef state As StateObject, ByRef st() As Byte, ByRef disconnect As Boolean)

        Dim st2 As New StringBuilder
        Dim errmsg As String = "200 OK"
        Dim mime_type As String = ""

        If state.content_type <> "" Then

            ' now check to see if is this is an error msg that we want to send
            If state.returnErrorCode <> "" Then
                errmsg = state.returnErrorCode
            End If

            mime_type = state.content_type

            st2.Append("HTTP/1.0 " + errmsg + vbCrLf)
            st2.Append("Server: Nimbus" + vbCrLf)
            st2.Append("Cache-Control: no-cache" + vbCrLf)
            ' The charset named here is the system default encoding's web name, not WebEncoding's
            ' as in the other senders.
            st2.Append("Content-Type: " + mime_type + "; charset=" + System.Text.Encoding.Default.WebName + vbCrLf + vbCrLf)

            tcp_start_send(state, st2.ToString, False)
            state.content_type = ""

        End If

        ' The bytes go to the byte-array overload of tcp_start_send with the caller's disconnect
        ' flag.
        tcp_start_send(state, st, disconnect)

    End Sub

    ''' <summary>
    ''' Sends a string as it stands, adding no headers.
    ''' </summary>
    Public Sub tcp_start_send(ByRef state As StateObject, ByRef st As String, ByRef disconnect As Boolean)

        Dim errmsg As String = ""

        If state Is Nothing Then
            Exit Sub
        End If

        ' In VB, a Nothing string compares equal to "", so both an empty and a Nothing st return
        ' here without sending.
        If st = "" Then Exit Sub

        If gHTTPServerRunning = False Then Exit Sub

        ' Only a False disconnect increments state.disconnect; a True value leaves the counter
        ' unchanged.
        If disconnect = False Then
            state.disconnect += 1
        End If

        Send(state, st)

    End Sub

    ''' <summary>
    ''' Byte-array counterpart of tcp_start_send. It returns early on a Nothing state or array, or
    ''' when the server is not running.
    ''' </summary>
    Public Sub tcp_start_send(ByRef state As StateObject, ByRef st() As Byte, ByRef disconnect As Boolean)

        Dim errmsg As String = ""

        ' Errors raised by the checks or by Send are resumed past rather than reaching the caller.
        On Error Resume Next

        If state Is Nothing Then
            Exit Sub
        End If

        If st Is Nothing Then
            Exit Sub
        End If

        If gHTTPServerRunning = False Then Exit Sub

        ' The counter follows the same rule as the string overload: it is incremented only when
        ' disconnect is False.
        If disconnect = False Then
            state.disconnect += 1
        End If

        Send(state, st, st.Length)

    End Sub

End Class
End Namespace
