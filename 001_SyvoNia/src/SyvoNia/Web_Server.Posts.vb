Option Strict Off
Option Explicit On

Imports Scheduler
Imports HomeSeer.Web.HSWebSocket
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Threading
Imports System.Text
Imports HomeSeerAPI

Namespace SyvoNia
	Partial Friend Class Web_Server

#Region "Variables"

#End Region


#Region "Page-related routines"
        '' From include in page. Format is: <!--#include file="mytextfile.txt"-->
        '' As of version 47, we'll interpret the directive as: <!--#include file|virtual|url="filename"-->
        Private Function HandleIncludes(ByRef data As String, ByRef cpath As String, ByRef lang As String) As String
            Dim directive As String
            Dim lastpos As Integer
            Dim parsedata As String
            Dim mypos As Integer
            Dim retstr As String
            Dim tempstr, hdrstr As String
            Dim epos As Integer
            Dim qpos1 As Integer
            Dim qpos2 As Integer
            Dim fname As String
            Dim loopCounter As Short
            Dim readError As Short

            lastpos = 0
            retstr = ""
            hdrstr = ""
            loopCounter = 0
DoAgain:   ' Label for recursive code, located below

            lastpos = 1
            parsedata = data
            Do
                mypos = InStr(lastpos, parsedata, "<!--")
                If mypos > 0 Then
                    retstr = retstr & Mid(parsedata, lastpos, mypos - lastpos)
                Else
                    retstr = retstr & Mid(parsedata, lastpos)
                    Exit Do
                End If
                epos = InStr(mypos, parsedata, "-->")

                ' if there is no ending tag then that is the end of processing
                If epos = 0 Then
                    HandleIncludes = data
                    Exit Function
                End If
                directive = Mid(parsedata, mypos, epos - mypos + 3)

                If InStr(1, UCase(directive), "INCLUDE") <> 0 Then   'handle include type directives

                    ' Files with name containing spaces were not resolving correctly on normal Web Page specification
                    ' Determine the position of the first double quote
                    qpos1 = InStr(1, directive, """")
                    ' Get the position of the next double quote
                    qpos2 = InStr(qpos1 + 1, directive, """")

                    ' If the first double quote exists, extract the filename from between the first 
                    ' and last double-quote marks in the directive line. This replaces all the other 
                    ' previous logic and should work in all cases
                    If qpos2 > qpos1 Then
                        fname = (Mid(directive, qpos1 + 1, (qpos2 - qpos1) - 1)).Trim
                        If InStr(1, fname, ":") <> 0 Then
                            'can't allow use of absolute paths
                            fname = ""
                        ElseIf InStr(1, UCase(directive), "FILE") <> 0 Then ' this is a path name 
                            fname = cpath & fname
                        ElseIf InStr(1, UCase(directive), "VIRTUAL") <> 0 Then ' this is a path name
                            fname = gExePath & "\html\" & fname
                        End If
                        If fname <> "" Then
                            tempstr = TextFileToString(fname, True, readError, False)
                            retstr = retstr & tempstr
                        End If
                    End If
                Else
                    retstr = retstr & directive 'put it back on our output
                End If

                lastpos = epos + 3
            Loop

            loopCounter = loopCounter + 1

            If loopCounter < 10 Then
                If InStr(1, retstr, "<!--#") <> 0 Then
                    data = retstr
                    retstr = ""
                    GoTo DoAgain
                End If
            End If
            '-----------

            mypos = InStr(1, retstr, "<%@")
            If mypos <> 0 Then
                hdrstr = Left(retstr, mypos - 1)
                epos = InStr(mypos, retstr, "%>")
                If epos = 0 Then
                Else
                    directive = Mid(retstr, mypos, epos - mypos - 1)
                    mypos = InStr(1, directive, "=")
                    directive = Right(directive, Len(directive) - mypos)
                    lang = directive
                End If
                hdrstr = hdrstr & Right(retstr, Len(retstr) - epos - 1)
                retstr = hdrstr
            End If
            HandleIncludes = retstr
        End Function

#End Region

#Region "Web Server Functions"
        ' We'll assume this is called from a ASP.NET server page and attempt to handle the request.
        ' ASP.NET Server Page - code is code associated with the page (in code behind)
        ' The We we're calling should have code: Inherits System.Web.UI.Page
        Private Sub handle_aspnet(ByRef state As StateObject, ByRef lnk As String, ByRef query_data As String, ByVal action As String)
            Dim tempstr As String
            Dim myhost As ASPHost.ASPRuntimeHost = Nothing
            Dim link As String
            Dim queryString As String = ""
            Dim pos As Integer
            Dim query_string_pos As Integer

            ' This code is to handle ASP.NET server pages.

            If Not ASPNetStarted Then
                ASPNetStarted = True
                WriteMon("Startup", "Creating ASP.NET application host...")

                If Not gWebServer.CreateASPNETHost() Then ASPNetStarted = False
                WriteMon("Startup", "ASP.NET application host created")

                If Not ASPNetStarted Then Exit Sub
            End If

            Try
                link = lnk
                If Mid(link, 1, 1) = "/" Then
                    link = Mid(link, 2)
                End If
                query_string_pos = InStr(link, "?")
                If query_string_pos <> 0 Then
                    queryString = Mid(link, query_string_pos + 1)
                    link = Mid(link, 1, query_string_pos - 1)
                End If

                myhost = ASPHostsCache

            Catch ex As Exception
                WriteMon("Error", "Processing link in asp.net page " & ex.Message)
            End Try


            If state Is Nothing Then Console.WriteLine("state is nothing")
            state.redirect = "" 'in case we set it in here
            state.end_processing = False
            state.content_type = "text/html"

            Try
                If myhost Is Nothing Then Console.WriteLine("host1 is nothing")
                SyncLock myhost
                Do
                    System.Threading.Thread.Sleep(1)
                Loop While myhost.busy
                myhost.skt = state.workSocket
                myhost.action = action
                myhost.username = state.UserName
                myhost.headers = New ArrayList
                myhost.remote_ip = state.remoteip

                '  ok, here we go with new code, used for IIS (asp) support
                Dim strHeader As String = ""
                Dim separatorPos As Integer
                Dim headerName As String = ""
                Dim headerValue As String = ""
                pos = 1

                Dim c As Integer = state.hdrs.Count
                While pos <= c

                    strHeader = state.hdrs(pos)
                    'find ": " and get name/value pair

                    separatorPos = strHeader.IndexOf(":")

                    If separatorPos > 0 Then
                        headerName = strHeader.Substring(0, separatorPos).Trim()
                        headerValue = strHeader.Substring(separatorPos + 1).Trim()
                        myhost.headers.Add(headerName)
                        myhost.headers.Add(headerValue)
                    End If
                    pos += 1

                End While
                ' ok, code done for asp support, continue below ***********

                ' If the query data has URI and HTTP strings remove them 
                pos = query_data.IndexOf(" HTTP")
                If pos >= 0 Then
                    query_data = query_data.Substring(0, pos)
                End If

                If action = "POST" Then

                    If query_data Is Nothing Then
                    Else

                        If Len(query_data) >= 2 AndAlso Mid(query_data, Len(query_data) - 1) = vbCrLf Then
                            query_data = Mid(query_data, 1, Len(query_data) - 2) 'remove trailing crlf if present
                        End If
                        myhost.AddPostBuffer(System.Text.Encoding.Default.GetBytes(query_data))
                    End If

                    myhost.ProcessRequestToString(link, queryString)
                Else    'request is get or head 
                    Dim s As String = ""
                    s = myhost.ProcessRequestToString(link, query_data)
                End If
                End SyncLock


            Catch ex As Exception
                tempstr = "Processing ASP.NET page: " & ex.Message

                WriteMon("Error", tempstr)
                tcpsend_header(state, "text/html")
                tcp_start_send(state, "<html><body>Error " & tempstr & "</body></html>", True)

            End Try

        End Sub

        Public Function CreateASPNETHost() As Boolean

            Dim hostPath As String
            Dim tempstr As String
            Dim assemblies As String
            Dim rtemp As Integer
            Dim vpath As String

            hostPath = ""
            vpath = "/"

            If ASPHostsCache IsNot Nothing Then
                Try
                    ASPHostsCache.Stop()
                Catch ex As Exception
                End Try
            End If


            Try
                hostPath = gExePath & "/html/"

                'fix path here

                hostPath = Replace(hostPath, "/", "\")

                hostPath = FixPath(hostPath)
                Application.DoEvents()

                host1 = New ASPHost.ASPRuntimeHost

                Application.DoEvents()

                Application.DoEvents()
                host1.cVirtualPath = vpath

                Application.DoEvents()
                host1.cPhysicalDirectory = hostPath

                Application.DoEvents()

                rtemp = InStr(hostPath, "html")
                host1.cApplicationBase = Mid(hostPath, 1, rtemp - 2)

                host1.ParameterData = hsiface

                Application.DoEvents()

                tempstr = "" 'in part due to current bug in system.web assembly load from ashost.dll.

                tempstr = gExePath & "/Scheduler.dll;" & gExePath & "/bin/homeseer/HomeSeerUtil.dll;" & gExePath & "/HSCF.dll;" & gExePath & "/HomeSeerAPI.dll;" & _
                  gExePath & "/bin/homeseer/pluginsdk_1_5_0_0/PluginSdk.dll;" & gExePath & "/SyvoNia.dll"

                assemblies = FixPath(tempstr)

                Application.DoEvents()

                host1.ShadowCopyAssemblies = assemblies

                Application.DoEvents()

                host1.Start()

                Application.DoEvents()
                Application.DoEvents()
                If host1.bError Then

                    WriteMon("Error", "Creating ASP Host (1): " & host1.cErrorMsg)

                    Return False

                End If
                Application.DoEvents()
                ASPHostsCache = host1
                ASPNetStarted = True
                Return True

            Catch ex As Exception
                Dim s As String = "Creating ASP Host (2): " & ex.Message
                WriteMon("Error", s)
                ASPNetStarted = False
                Return False
            End Try

        End Function


        Public Sub UpdateASPHostAssemblies()
        End Sub


        ' Code to handle script request from web browser

        Private Sub handle_script(ByRef state As StateObject, ByRef lnk As String, ByRef send_header As Boolean)
        End Sub

#End Region
        Public Sub SetContentType(ByRef state As StateObject, ByRef new_type As String)
            state.content_type = new_type
        End Sub
        Private Sub SendLoginChallenge(ByRef state As StateObject)
            Dim q As String = "HTTP/1.0 401 " & vbCrLf & "WWW-Authenticate: Basic realm=""HomeSeer" & gLcnt.ToString & """" & vbCrLf & vbCrLf
            state.disconnect = 1
            Send(state, q)
            state.lPairs = 0
        End Sub
        Private Sub ServerPost(ByRef state As StateObject, ByRef data As String, ByRef post As String, ByRef authorized As Boolean)

            Dim pos As Integer
            Dim pos2 As Integer
            Dim file As String
            Dim tstr As String
            Dim scriptLink As String
            Dim config_link As Boolean
            Dim send_header As Boolean
            Dim q As String

            config_link = False

            q = ""

            '*****************************************************************************
            ' We look in three(3) possibilities here.
            ' The primary one can be found in the Post itself. Like this
            '   POST /default?id=HSController,startPlugin&Username=&MsgTarget=5&Password= HTTP/1.0
            ' The secondary one is found after the POST in the content. It is referred to
            ' as the ref_page.  An example follows:

            '   Content-Length: 218
            '   ref_page=/plugins/HSController/configuration.html

            '   id=HSController,startPlugin&Username=&MsgTarget=5&Password=

            ' The last one is in the query data that is never passed here.
            '*************************************************************************************
            ' Ok, what can be in the query data:  Home page edits (after submit)
            '   
            ' Now we are going to decode the path, query data is in the variable(data)
            ' 
            '''' ------- new post decoding code

            If String.IsNullOrEmpty(state.boundary) Then

                ' there is no need for this part of the query data if it's the upload of a file from the client.  
                ' The query data is double posted in the body, and mess things up.

                pos = InStr(1, post, "?") 'after page name

                If pos <> 0 Then

                    pos2 = InStr(pos, post, " ")
                    If pos2 <> 0 Then
                        q = Mid(post, pos + 1, pos2 - pos - 1)
                    Else
                        q = Mid(post, pos + 1)
                    End If
                    If InStr(1, q, "=") = 0 Then
                        q = ""
                    End If
                End If

                If q <> "" Then
                    data = q & "&" & data
                End If

            End If

            '''' -------- end new post decoding

            GetFormData(data, state)

            Dim filepath2 As String() = post.Split({" "c})
            Dim path2 As String = filepath2(1)


            '' Check for a file upload request

            Dim isFileUpload As Boolean = False
            If path2.Contains("?") Then path2 = path2.Substring(0, path2.IndexOf("?"))

            If InStr(UCase(path2), ".ASPX") <> 0 Or InStr(UCase(path2), ".AXD") <> 0 Or InStr(UCase(path2), ".ASMX") <> 0 Then

                'asp.net site

                'get the query out 
                If String.IsNullOrEmpty(state.boundary) Then

                    ' there is no need for this part of the query data if it's the upload of a file from the client.  
                    ' The query data is double posted in the body, and mess things up.

                    pos = InStr(1, post, "?") 'after page name

                    If pos <> 0 Then

                        pos2 = InStr(pos, post, " ")
                        If pos2 <> 0 Then
                            q = Mid(post, pos + 1, pos2 - pos - 1)
                        Else
                            q = Mid(post, pos + 1)
                        End If
                        If InStr(1, q, "=") = 0 Then
                            q = ""
                        End If
                    End If

                    If q <> "" AndAlso Not data.StartsWith(q & "&") Then
                        data = q & "&" & data
                    End If

                End If

                If (gDebug And DBG_SERVER) = DBG_SERVER Then fDEBUG_SERVER("Post: Calling ASP.NET Handler: " & path2)

                handle_aspnet(state, path2, data, "POST")

                state.lPairs = 0
                Return

            End If

            Dim pageName As String

            pageName = path2.Substring(1)

            Dim builder As PageBuilderAndMenu.clsPageBuilder = Nothing
            If pageName.EndsWith(".html") Then
                state.htmlpage = pageName
                pageName = "default"
            End If

            builder = PageBuilderAndMenu.clsPageBuilder.findRegisteredPage(pageName)

            ' Returns Nothing when the specified page is not a registered page (i.e. legacy page)
            If builder Is Nothing Then
                '' Legacy page.
                GoTo LegacyPostCode
            Else
                If Not authorized Then
                    SendLoginChallenge(state)
                    Exit Sub
                End If
                builder.PageUserName = state.UserName
            End If


            Dim tstring As String = ""
            If post.Contains("qqfile") Then
                tstring = post.Substring(post.IndexOf("qqfile"))
                isFileUpload = True
                'upload from browser 
            Else
                'find qqfile parameter if present
                For Each p As HomeSeerAPI.Pair In state.tPair
                    If p.Name.StartsWith("qqfile") Then
                        tstring = p.Name.Substring(p.Name.IndexOf("filename"))
                        data = p.Value
                        isFileUpload = True
                    End If
                Next
            End If

            If isFileUpload Then 'this is not a normal post, this is a file upload from the client 
                'get file from post
                'get id of end element on page to return status 
                'parse name of the post field 
                'status format is:
                'fieldname_Status - success, fail
                'fieldname_Temp_File - full path to temp file containing posted file data
                'fieldname_Original_File - name of the file posted before the temp file was copied.
                'request file name (timestamp to prevent same file uploaded twice in a row without edit)


                Try
                    Dim uploadQuery As System.Collections.Specialized.NameValueCollection

                    tstring = tstring.Substring(tstring.IndexOf("=") + 1)  'remove all but filename
                    If tstring.IndexOf(" ") <> -1 Then tstring = tstring.Substring(0, tstring.IndexOf(" ")) 'remove trailing crap after filename

                    Dim tempFileName As String = FixPath(gExePath & "/temp/tempfile" & tempfilenumber.ToString)
                    tempfilenumber += 1

                    Dim elementId As String
                    Dim querystring As String = post
                    If post.Contains("?") Then
                        querystring = post.Substring(post.IndexOf("?") + 1)
                    End If
                    If querystring.Contains(" ") Then
                        querystring = querystring.Substring(0, querystring.IndexOf(" "))
                    End If
                    uploadQuery = System.Web.HttpUtility.ParseQueryString(querystring)
                    elementId = uploadQuery("id")
                    uploadQuery.Remove("id")

                    'make post array into temp file
                    'If zipfile. finish data write
                    If state.post_array IsNot Nothing Then
                        AppendAllBytes(FixPath(gExePath & "\temp\post" & state.file_index.ToString), state.post_array)
                        state.post_array = Nothing
                        state.post_array = New Byte() {}
                        state.post_data.Clear()
                    End If

                    uploadQuery.Add(elementId & "_Status", "success")
                    uploadQuery.Add(elementId & "_Temp_File", FixPath(gExePath & "\temp\post" & state.file_index.ToString))
                    uploadQuery.Add(elementId & "_Original_File", tstring)

                    Dim newdata As String
                    newdata = String.Join("&", Array.ConvertAll(uploadQuery.AllKeys,
                        Function(k) String.Format("{0}={1}", k, uploadQuery(k))))

                    newdata = newdata.Replace("_ID598385", "")


                    tcpsend_data(state, builder.postBackProc(state, newdata))
                    Exit Sub
                Catch ex As Exception
                    WriteMon("Error", "Processing upload file from web page: " & ex.Message & "->" & ex.StackTrace)
                    tcpsend_data(state, "<html><body>Error processing upload file</body></html>")
                    Exit Sub
                End Try
            End If

            'remove any page load timestamp on posts
            data = data.Replace("_ID598385", "")

            state.Link = path2

            ' get the response

            Dim returnResponse As String = ""
            SyncLock postbackLock

                returnResponse = builder.postBackProc(state, data)

            End SyncLock

            tcpsend_data(state, returnResponse)
            Exit Sub


LegacyPostCode:

            Dim plugparts As String() = path2.Split({"/"c})
            Dim plugname As String = ""
            Dim pathbase As String = ""
            Try
                plugname = plugparts(1)
                pathbase = path2.Substring(plugname.Length + 2)
            Catch ex As Exception

            End Try
            If plugname <> "" Then
                'try plug-in page 
                Dim plug As HomeSeer.PluginSdk.IPlugin = Nothing
                Try
                    Dim p2 As ModernPluginHolder = gHSPI.GetV2PluginByID(plugname)

                    If p2 IsNot Nothing Then
                        plug = p2.GetInterface
                        If plug IsNot Nothing Then
                            'we have a plug-in page
                            If Not authorized Then
                                SendLoginChallenge(state)
                                Exit Sub
                            End If
                            Try
                                tcpsend_data(state, plug.PostBackProc(pathbase, data, state.UserName, state.UserRights))
                            Catch ex2 As Exception
                                WriteMon("Error", "Processing plug-in post back: " & ex2.Message)
                                tcpsend_data(state, "<html><body>Error processing post</body></html>")
                            End Try
                            Exit Sub
                        End If
                    End If
                Catch ex As Exception
                End Try

            End If


            'get ref_page , parse entire post since location of ref_page and DB can vary depending on form  
            For pos = 0 To state.lPairs - 1
                If state.tPair(pos).Name.Trim.ToLower = "ref_page" Then

                    'fix page name if it's wrong
                    path2 = state.tPair(pos).Value.Trim
                    If path2.EndsWith(vbLf) Then ' somehow often the data ends up onetrailing char off from the true stream
                        path2 = path2.TrimEnd(vbLf)
                    End If
                    If path2.EndsWith(vbCr) Then
                        path2 = path2.TrimEnd(vbCr)
                    End If

                    Exit For
                ElseIf state.tPair(pos).Name.ToLower.Contains("ref_page") Then
                    'ref_page is often corrupted and returns with leading and trailing nonsense - log these to debug file if debug enabled
                    'also add to warning mon if a potential decoding error was noted - skip logging these events as Info mon messages
                    If (gDebug And DBG_SERVER) = DBG_SERVER Then fDEBUG_SERVER("Possible ref page problem: Name/Value=[" & state.tPair(pos).Name & "/" & state.tPair(pos).Value & "]")
                    WriteMon("Warning", "Possible web server page decoding error for page reference: [" & state.tPair(pos).Name & "/" & state.tPair(pos).Value & "]")
                End If
            Next

            For pos = 0 To state.lPairs - 1
                If state.tPair(pos).Name = "bookmark" Then
                    state.DevBookmark = Val(state.tPair(pos).Value)
                    Exit For
                End If
            Next

            'set up the new redirect header despite the looser language
            state.hdrs = New Microsoft.VisualBasic.Collection
            tstr = ""
            file = ""
            scriptLink = ""

            If path2 Is Nothing Then path2 = ""


            If path2.Trim = "" Then
            Else
                If path2.StartsWith("/") Or path2.StartsWith("\") Then path2 = Mid(path2, 2)


                If Not authorized Then
                    q = "HTTP/1.0 401 " & vbCrLf & "WWW-Authenticate: Basic realm=""HomeSeer" & gLcnt.ToString & """" & vbCrLf & vbCrLf
                    state.disconnect = 1
                    Send(state, q)
                    state.lPairs = 0

                    Exit Sub
                End If

                Dim handled As Boolean = False
                Try
                    ServerPost_BigCaseStatement(path2, state, handled)
                Catch
                End Try
                state.DevBookmark = 0

                If Not handled Then ServerPost_CheckRegLinks(path2, handled, data, state)

                If Not handled Then ServerPost_CheckConfigLinks(path2, handled, data, state)

                If handled Then Exit Sub

            End If

            send_header = True
            pos = InStr(1, post.ToLower, ".asp") + InStr(1, post.ToLower, ".ash")
            If pos = 0 Then pos = InStr(1, post.ToLower, ".vbs") + InStr(1, post.ToLower, ".vbh")
            If pos <> 0 Then
                pos = InStr(6, post, " ")
                If pos <> 0 Then
                    scriptLink = Mid(post, 6, pos - 6)
                Else
                    scriptLink = Mid(post, 1, pos + 3)
                    pos = InStr(1, scriptLink, "/")
                    scriptLink = Mid(scriptLink, pos)
                End If
                handle_script(state, scriptLink, True)
                state.lPairs = 0
            Else
                If send_header Then
                    If config_link Then
                        tcpsend_data(state, "ok")
                    Else
                        If gLastPage = "/" Then gLastPage = gLastPage & gCustomPageFile1
                        TCPSendFile(state, gLastPage, False, False)
                    End If
                Else
                    If config_link Then
                        tcpsend_data(state, "ok")
                    Else
                        tcpsend_data(state, "<BODY> Unknown post/put request, data is " & data & " Page: " & path2 & "</BODY>")
                    End If
                End If
                state.lPairs = 0
            End If
        End Sub
        Private Sub ServerPost_CheckConfigLinks(ByRef page As String, ByRef page_handled As Boolean, ByRef data As String, ByRef state As StateObject)
            Dim tIDE As System.Collections.IDictionaryEnumerator
            Dim tRegLinks As RegLinks
            Dim reflink As String = ""
            Dim retstr As String = ""
            Dim genstr As String = ""

            Dim tDE As DictionaryEntry
            On Error Resume Next
            tIDE = gRegConfLinks.GetEnumerator
            While (tIDE.MoveNext)
                tDE = tIDE.Current
                tRegLinks = tDE.Value
                If Not tRegLinks Is Nothing Then

                    Err.Clear()
                    reflink = tRegLinks.wpdObj.link
                    If Err.Number = 0 Then
                        If page = reflink Then

                            page_handled = True
                            retstr = ""
                            If Not CheckUserAccess(1) Then
                                'page access to this page is not limited to members of the administrators group
                                retstr = gHSPI.PagePut(tRegLinks.wpdObj.plugInName, data)
                            End If
                            If retstr Is Nothing Then retstr = ""
                            If retstr.ToUpper.Contains("HTTP/1.0") Or retstr.ToUpper.Contains("HTTP/1.1") Then
                                'registered raw http 
                                If (gDebug And DBG_SERVER) = DBG_SERVER Then fDEBUG_SERVER("tcp_post->(ConfLinks)Returning RAW plug-in PagePut: " & reflink)
                                tcp_start_send(state, retstr, True)
                            Else
                                If Len(retstr) > 0 Then
                                    'cooked client script 
                                    If (gDebug And DBG_SERVER) = DBG_SERVER Then fDEBUG_SERVER("tcp_post->(ConfLinks)Returning plug-in PagePut data: " & reflink)
                                    Dim pb As New PageBuilderAndMenu.clsPageBuilder("temp")
                                    pb.reset()
                                    pb.AddBody(pb.AddTitleBar(tRegLinks.wpdObj.page_title) & retstr)
                                    tcpsend_data(state, pb.BuildPage)
                                Else
                                    genstr = gHSPI.GenPage(tRegLinks.wpdObj.plugInName, gLastPage)
                                    If genstr Is Nothing Then genstr = ""
                                    If genstr.ToUpper.Contains("HTTP/1.0") Or genstr.ToUpper.Contains("HTTP/1.1") Then
                                        'registered raw http 
                                        If (gDebug And DBG_SERVER) = DBG_SERVER Then fDEBUG_SERVER("tcp_post->(ConfLinks)Empty PagePut Return, Returning plug-in GenPage data RAW: " & reflink)
                                        tcpsend_data(state, genstr)
                                    Else
                                        If (gDebug And DBG_SERVER) = DBG_SERVER Then fDEBUG_SERVER("tcp_post->(ConfLinks)Empty PagePut Return, Returning plug-in GenPage data COOKED: " & reflink)
                                        Dim pb As New PageBuilderAndMenu.clsPageBuilder("temp")
                                        pb.reset()
                                        pb.AddBody(pb.AddTitleBar(tRegLinks.wpdObj.page_title) & genstr)
                                        tcpsend_data(state, pb.BuildPage)
                                    End If
                                End If
                            End If

                            Return
                        End If 'reflink =
                    End If 'err.number
                End If ' trreglinks nothing 
            End While ' loop thru ref lnks

        End Sub

    End Class
End Namespace
