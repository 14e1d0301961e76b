Imports System.Collections.Specialized
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports Scheduler.clsJQuery
Imports Scheduler.PageBuilderAndMenu
Imports Scheduler.PageBuilderAndMenu.clsPageBuilder
Imports Scheduler

Namespace SyvoNia
Partial Class Web_Server

    ''' <summary>
    ''' Serves built-in pages. It splits off the query, maps help and about to their .html pages,
    ''' and looks up a registered page builder. The default builder handles .html names; other links
    ''' use a builder registered under the whole lower-case link. Failing that, it handles
    ''' /device/&lt;ref&gt;/config/&lt;id&gt; plugin device pages, then short legacy commands.
    ''' link_handled starts True and is cleared when the link is unknown or longer than five
    ''' characters.
    ''' </summary>
    Private Sub ServerRead_BigCaseStatement(
            ByRef state As StateObject,
            ByRef link_handled As Boolean,
            ByRef st As String,
            ByRef lnk As String,
            localip As String)
        Dim k As Integer
        Dim user_agent As String = ""
        Dim c As String = ""
        Dim inst As Integer = -1

        ' confPage is shared by the built-in pages, so it is cleared before Replace_Device or
        ' others add to it.
        confPage.reset()

        ' Assumes success. The legacy section below clears the flag when nothing matched.
        link_handled = True

        Dim query As String = ""
        Dim nopageU As String = ""
        Dim nopageL As String = ""
        Dim NVC As NameValueCollection
        Dim PB As clsPageBuilder

        ' For "/status?x=1", query becomes "x=1" and nopageU becomes "status", with the leading
        ' "/" and the "?" removed.
        If lnk.Contains("?") Then
            query = lnk.Substring(lnk.IndexOf("?") + 1)
            nopageU = lnk.Substring(1, lnk.IndexOf("?") - 1)
            NVC = HttpUtility.ParseQueryString(query)

        Else
            nopageU = lnk.Substring(1)
        End If
        state.htmlpage = nopageU
        nopageL = nopageU.ToLower
        ' nopageL is already lower case, so "/HELP" is mapped too. lnk.Replace is case-sensitive
        ' and changes every lower-case "help" in the link.
        If nopageL.ToLower = "help" Then
            nopageL = "help.html"
            lnk = lnk.Replace("help", "help.html")
            state.htmlpage = "help.html"
        End If
        ' /about, which the licence gate lets through, is the about page
        If nopageL = "about" Then
            nopageL = "about.html"
            lnk = lnk.Replace("about", "about.html")
            state.htmlpage = "about.html"
        End If

        ' All .html names share the builder registered as "default", with state.htmlpage carrying
        ' the file name. Other links are looked up by the whole lower-case link, query included.
        If nopageL.EndsWith(".html") Then
            ' do default
            PB = clsPageBuilder.findRegisteredPage("default")
        Else
            PB = clsPageBuilder.findRegisteredPage(lnk.ToLower)
        End If

        If PB IsNot Nothing Then
            PB.PageUserName = state.UserName


            ' The first User-Agent header is stored whole, including its "User-Agent:" prefix.
            For Each h As String In state.hdrs
                If h.ToLower.StartsWith("user-agent") Then
                    PB.Browser = h
                    Exit For
                End If
            Next

            state.Link = lnk
            Dim page As String = ""
            ' A page builder that throws does not abort the request. The error text is sent as the
            ' page, with the builder's content type.
            Try
                page = PB.GetPage(state, query)

            Catch ex As Exception
                page = "Error generating page: " & ex.Message
                Console.WriteLine("Error: In web server generating requested page: " & ex.Message)
            End Try

            tcpsend_data(state, page, PB.ContentType)

        Else
            'Handle Plugin Config Page bypass for V2 Plugins
            Dim page_parts = nopageL.Split("/"c)
            If page_parts IsNot Nothing Then
                Select Case page_parts(0)
                    Case "device"
                        Try
                            'Below is in the form of /device/<ref>/config/<ID> where <ID> is the HS3 or HS4 Plugin ID
                            Dim ref = Convert.ToInt32(page_parts(1))
                            Dim InterfacePath = page_parts(2)


                            If InterfacePath = "config" Then
                                If page_parts(3) IsNot Nothing Then
                                    Dim PlugID = page_parts(3)
                                    ' The plugin is looked up by the id from the link. Only
                                    ' plugins whose SupportsConfigDevice is true are served here.
                                    Dim NewPlug = gHSPI.GetV2PluginByID(PlugID)

                                    If NewPlug.SupportsConfigDevice Then
                                        Dim pageStr = NewPlug.PluginInterface.GetJuiDeviceConfigPage(CInt(ref.ToString))
                                        Dim html As String = ""
                                        Try
                                            ' The plugin returns the page as JSON. It is parsed,
                                            ' cached per device ref in the plugin's
                                            ' DeviceConfigPageCache, and rendered to HTML. A parse
                                            ' error is shown in place of the page.
                                            Dim PageObj As HomeSeer.Jui.Views.Page = HomeSeer.Jui.Views.Page.FromJsonString(pageStr)
                                            NewPlug.DeviceConfigPageCache(ref) = PageObj
                                            html = PageObj.ToHtml
                                        Catch ex As Exception
                                            html = "Error with device config page JSON: " & ex.Message
                                        End Try

                                        ' The rendered HTML and the plugin id are left in shared
                                        ' fields of functions. htmlpage is switched to
                                        ' plugwrapper.html before the default builder is asked for
                                        ' the page.
                                        functions.plugin_html = html
                                        functions.plugwrapper_pluginid = PlugID
                                        state.htmlpage = "plugwrapper.html"

                                        'Process the page HTML (tell PageBuilder we are in admin mode, strip off the querystring)
                                        Dim PB_wrapper As clsPageBuilder = clsPageBuilder.findRegisteredPage("default")
                                        PB_wrapper.PageUserName = state.UserName

                                        ' wf is the query with its leading "?", or the whole link
                                        ' when there is no query. For example,
                                        ' "/device/5/config/p?a=1" gives "?a=1". The main path
                                        ' above passes the query without the "?".
                                        Dim wf = lnk
                                        If wf.Contains("?") Then
                                            wf = wf.Substring(wf.IndexOf("?"))
                                        End If

                                        Dim page As String = PB_wrapper.GetPage(state, wf)

                                        'Send the page
                                        tcpsend_data(state, page, "text/html")

                                        ' Returning here keeps the legacy section from running,
                                        ' and link_handled stays True.
                                        Exit Sub
                                    End If
                                End If
                            End If


                        Catch ex As Exception

                        End Try

                End Select
            End If
            'Check for Legacy pages or requests
            If lnk.Length > 5 Then
                ' Links longer than five characters, such as "/logoff", are reported as unhandled
                ' even when a case below matches and acts on them.
                link_handled = False
            End If

            ' The four characters after "/" pick the command. For example, "/logoff" gives "logo"
            ' and "/replace" gives "repl".
            Select Case Mid(lnk, 2, 4).ToLower
                Case "garb"
                    Console.WriteLine("Performing a garbage collection")
                    ' Forces a full collection and sends nothing back.
                    GC.Collect()
                Case "blan"
                    tcpsend_data(state, "&nbsp;", "text/html")
                Case "help"
                    state.redirect = "help.html"
                    TCPSendRedirect(state, state.redirect)
                Case "logo"
                    ' log me off
                    If state.hdrs.Count > 0 Then
                        Dim x As Int16
                        ' state.hdrs is indexed from 1. Only the first Basic Authorization header
                        ' is removed, and the loop exits at once, so removing during the loop does
                        ' not skip items.
                        For x = 1 To state.hdrs.Count
                            c = state.hdrs.Item(x).ToString
                            If c.ToUpper.Contains("AUTHORIZATION") Then
                                k = InStr(1, UCase(c), "BASIC", CompareMethod.Binary)
                                If k <> 0 Then
                                    state.hdrs.Remove(x)
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    ' Clears the shared user and sets flags that prompt for a login again.
                    ' ServerRead_DoLoginPrompt clears gForceLoginPrompt once it has sent its 401.
                    gLastLoggedInUser = ""
                    SetCurrentUserObj(gLastLoggedInUser)
                    state.UserName = ""
                    state.UserRights = 0
                    gForceLoginPrompt = True
                    gNeedToLogIn = True
                    ' From here on state.hdrs is Nothing for this state object, so no header can
                    ' be read from it.
                    state.hdrs = Nothing
                    state.redirect = "devices.html"

                    TCPSendRedirect(state, state.redirect)
                Case "evdr"
                    state.redirect = "events.html"

                    TCPSendRedirect(state, state.redirect)
                Case "repl"
                    ' The replace page is built with an empty status, so no message row is shown.
                    tcpsend_data(state, Replace_Device(confPage, state, ""), "text/html")
                Case "vorm"
                    state.redirect = "setup.html"

                    TCPSendRedirect(state, state.redirect)
                Case Else
                    link_handled = False
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Builds the device replace form. It reads any earlier replace_delete and replace_keep choices
    ''' from the posted pairs and lists every device sorted by its location and name text in two
    ''' drop lists. The device chosen in one list appears as a dashed entry with value -1 in the
    ''' other, so it cannot be picked twice. A non-empty Status is shown as an error message.
    ''' </summary>
    Friend Function Replace_Device(
            ByRef confPage As confPageBuilder,
            ByRef state As StateObject,
            Optional Status As String = "") As String

        Dim sb As New StringBuilder
        Dim DevBD As DeviceClass = Nothing
        Dim DevGD As DeviceClass = Nothing

        Dim tDevice As DeviceClass = Nothing

        Dim i As Integer
        Dim tPair() As HomeSeerAPI.Pair
        Dim pPair() As HomeSeerAPI.Pair
        Dim DeleteRef As Integer = -1
        Dim KeepRef As Integer = -1
        Dim DeleteDev As Integer = 0
        Dim KeepDev As Integer = 0
        Dim col_count As Integer = 3

        sb.Append(confPage.AddTitleBar("Device Replace", state.UserName))

        If Status <> "" Then
            sb.Append("<br>" & vbCrLf)
            sb.Append(HTML_Font("", "", "errormessage"))
            sb.Append(Status)
            sb.Append("</font>")
            sb.Append("<br>" & vbCrLf & "<br>" & vbCrLf)
        End If

        '*** get device refs
        Try
            ' The scan stops once both refs are found. Val gives 0 for text that is not a number,
            ' and an exception leaves both refs at -1, so neither counts as chosen.
            For i = 0 To state.lPairs - 1
                If state.tPair(i).Name.ToLower = "replace_delete" Then
                    DeleteRef = CInt(Val(state.tPair(i).Value.Trim))
                ElseIf state.tPair(i).Name.ToLower = "replace_keep" Then
                    KeepRef = CInt(Val(state.tPair(i).Value.Trim))
                End If
                If (DeleteRef > 0) And (KeepRef > 0) Then Exit For
            Next
        Catch ex As Exception

        End Try


        If DeleteRef > 0 Then
            Try
                ' The device list is keyed by "K" and the ref; ref 42 is looked up as "K42". A ref
                ' with no device is set to 0 and counts as not chosen.
                DevBD = CType(Scheduler.Global_Lists.DeviceListSL("K" & DeleteRef.ToString), DeviceClass)
            Catch ex As Exception
                DevBD = Nothing
            End Try
            If DevBD Is Nothing Then DeleteRef = 0
        End If
        If KeepRef > 0 Then
            Try
                DevGD = CType(Scheduler.Global_Lists.DeviceListSL("K" & KeepRef.ToString), DeviceClass)
            Catch ex As Exception
                DevGD = Nothing
            End Try
            If DevGD Is Nothing Then KeepRef = 0
        End If

        Dim dvl As New SortedList
        Dim dvld As RDC
        Dim st As String = ""

        ' The device list is locked while it is read. Missing location or name fields are set to
        ' "" on the device objects themselves, so Trim below cannot fail.
        SyncLock Scheduler.Global_Lists.DeviceListSync.SyncRoot
            For i = 0 To Scheduler.Global_Lists.DeviceListSync.Count - 1
                tDevice = CType(Scheduler.Global_Lists.DeviceListSync.GetByIndex(i), DeviceClass)
                If tDevice IsNot Nothing Then
                    st = ""
                    If tDevice.HSLocation Is Nothing Then tDevice.HSLocation = ""
                    If tDevice.HSLocation2 Is Nothing Then tDevice.HSLocation2 = ""
                    If tDevice.HSName Is Nothing Then tDevice.HSName = ""

                    ' The label is location, second location and name, in the order bLocationFirst
                    ' gives. Without bUseLocation2 it is just location and name. An empty first
                    ' part or name becomes eight spaces, which keeps columns aligned. For example,
                    ' location "Kitchen" and name "Light" give "Kitchen Light".
                    If SyvoNia.Global_Vars.bUseLocation2 Then
                        If SyvoNia.Global_Vars.bLocationFirst Then
                            If tDevice.HSLocation.Trim = "" Then
                                st &= "        "
                            Else
                                st &= tDevice.HSLocation.Trim & " "
                            End If
                            st &= tDevice.HSLocation2.Trim & " "
                        Else
                            If tDevice.HSLocation2.Trim = "" Then
                                st &= "        "
                            Else
                                st &= tDevice.HSLocation2.Trim & " "
                            End If
                            st &= tDevice.HSLocation.Trim & " "
                        End If
                    Else
                        If tDevice.HSLocation.Trim = "" Then
                            st &= "        "
                        Else
                            st &= tDevice.HSLocation.Trim & " "
                        End If
                    End If

                    If tDevice.HSName.Trim = "" Then
                        st &= "        "
                    Else
                        st &= tDevice.HSName
                    End If

                    dvld = New RDC
                    dvld.dvRef = tDevice.HSRef
                    dvld.key = st
                    Try
                        ' Adding "-" and the ref keeps devices with equal labels apart. The
                        ' SortedList orders the entries by this text, so the lists come out
                        ' alphabetical. A key that still collides is skipped.
                        dvl.Add(st & "-" & tDevice.HSRef.ToString, dvld)
                    Catch ex As Exception

                    End Try

                End If
            Next
        End SyncLock
        '  *** Build option arrays and locate any previous entered devices
        ReDim tPair(dvl.Count)
        ' Each array has dvl.Count+1 slots. Slot 0 is a blank entry with value "0", and device i
        ' goes in slot i+1.
        ReDim pPair(dvl.Count)
        tPair(0).Name = ""
        tPair(0).Value = "0"
        pPair(0).Name = ""
        pPair(0).Value = "0"
        For i = 0 To dvl.Count - 1
            dvld = CType(dvl.GetByIndex(i), RDC)
            If dvld IsNot Nothing Then
                tPair(i + 1).Name = dvld.key
                tPair(i + 1).Value = dvld.dvRef.ToString
                pPair(i + 1).Name = dvld.key
                pPair(i + 1).Value = dvld.dvRef.ToString
                ' The device marked for deletion is hidden from the keep list (pPair) as a dashed
                ' entry with value -1. The kept device is hidden from the delete list (tPair) in
                ' the same way.
                If DeleteRef = dvld.dvRef Then
                    ' *** set screen location
                    DeleteDev = i + 1
                    pPair(i + 1).Name = "-------------------------"
                    pPair(i + 1).Value = "-1"
                End If
                If KeepRef = dvld.dvRef Then
                    KeepDev = i + 1
                    tPair(i + 1).Name = "-------------------------"
                    tPair(i + 1).Value = "-1"
                End If
            End If
        Next

        sb.Append(clsPageBuilder.FormStart("replace_form", "replace_form", "post"))
        ' The hidden field ref_page with the value "repl" identifies this form when it is posted
        ' back.
        sb.Append(AddHidden("ref_page", "repl"))
        sb.Append(HTML_StartTable(1, 0, 100, "", "full_width_table"))
        If Status.Trim = "" Then
            sb.Append(HTML_StartRow)
            sb.Append(HTML_StartCell("", col_count, HTML_Align.left))
            Dim tt As New clsJQuery.jqToolTip("Use to replace an existing device with a newly added device such as when a device is replaced due to a hardware failure.")
            sb.Append(tt.build)
            sb.Append("</td>")
            sb.Append("</tr>" & vbCrLf)
        End If
        sb.Append(HTML_StartRow)
        sb.Append(HTML_StartCell("tablecolumn", 1))
        sb.Append(RM.GS("to_be_delete"))
        sb.Append("</td>")
        sb.Append(HTML_StartCell("tablecolumn", 1))
        sb.Append(RM.GS("take_place"))
        sb.Append("</td>")
        sb.Append(HTML_StartCell("tablecolumn", 1))
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)
        sb.Append(HTML_StartRow)
        sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.Right))
        ' *** Add drop list delete
        Dim DList As clsJQuery.jqDropList = New clsJQuery.jqDropList("replace_delete", "", False)
        ' With autoPostBack off, changing a list sends nothing. The choices go to the server only
        ' with the Replace button.
        DList.autoPostBack = False
        For i = 0 To UBound(tPair)
            DList.AddItem(tPair(i).Name, tPair(i).Value, False)
        Next
        sb.Append(DList.Build)
        sb.Append("</td>")
        sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.Right))
        ' *** Add drop list get
        Dim GList As clsJQuery.jqDropList = New clsJQuery.jqDropList("replace_keep", "", False)
        GList.autoPostBack = False
        For i = 0 To UBound(pPair)
            GList.AddItem(pPair(i).Name, pPair(i).Value, False)
        Next
        sb.Append(GList.Build)
        sb.Append("</td>")
        sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.Right))
        ' *** Add Submit button
        Dim btn As New clsJQuery.jqButton("replace_submit", "Replace", "", True)
        ' With stayOnPage set to False, the button performs a normal submit of the form.
        btn.stayOnPage = False
        sb.Append(btn.Build)
        sb.Append("</td>")
        sb.Append("</tr>" & vbCrLf)
        sb.Append("</table>" & vbCrLf)
        sb.Append("</form>" & vbCrLf)

        ' The form is added as the body of the shared confPage, and the page is then built.
        confPage.AddBody(sb.ToString)
        Return confPage.BuildPage()
    End Function

    ''' <summary>
    ''' Handles a post of the replace form and returns a status text for Replace_Device. It returns
    ''' "" when no replace_submit pair was posted. On a valid submit, the kept device takes over the
    ''' ref of the deleted device.
    ''' </summary>
    Private Function HandleReplaceDevicePost(ByRef state As StateObject) As String
        Dim DevBD As DeviceClass = Nothing
        Dim DevGD As DeviceClass = Nothing
        Dim i As Integer
        Dim DeleteRef As Integer = -1
        Dim KeepRef As Integer = -1
        Dim SubmitFlag As Boolean = False

        If state.lPairs > 0 Then
            For i = 0 To state.lPairs - 1
                ' Names are matched in lower case. Posting a replace_submit pair at all sets the
                ' flag, whatever its value.
                Select Case state.tPair(i).Name.ToLower
                    Case "replace_delete"
                        DeleteRef = CInt(Val(state.tPair(i).Value.Trim))
                    Case "replace_keep"
                        KeepRef = CInt(Val(state.tPair(i).Value.Trim))
                    Case "replace_submit"
                        SubmitFlag = True
                End Select
            Next
        End If
        If DeleteRef > 0 Then
            Try
                DevBD = CType(Scheduler.Global_Lists.DeviceListSL("K" & DeleteRef.ToString), DeviceClass)
            Catch ex As Exception
                DevBD = Nothing
            End Try
            If DevBD Is Nothing Then DeleteRef = 0
        End If
        If KeepRef > 0 Then
            Try
                DevGD = CType(Scheduler.Global_Lists.DeviceListSL("K" & KeepRef.ToString), DeviceClass)
            Catch ex As Exception
                DevGD = Nothing
            End Try
            If DevGD Is Nothing Then KeepRef = 0
        End If
        If SubmitFlag Then
            ' A replacement needs two existing devices that differ. Refs whose device was not
            ' found were already set to 0 above.
            If (Not KeepRef = DeleteRef) And (KeepRef > 0) And (DeleteRef > 0) Then
                ' ** legal replacement
                If (DevGD IsNot Nothing) And (DevBD IsNot Nothing) Then
                    ' *** get existing device
                    Dim Dev1 As New DeviceClass
                    ' The kept device is copied before anything is removed, so its settings
                    ' survive both removals.
                    CopyDeviceClass(Dev1, DevGD)
                    ' *** Make old device disappear (but dont remove it's states or voices.
                    i = DevBD.HSRef
                    Try
                        ' The old device's ref was saved in i first, so the copy can reuse it. A
                        ' failing removal is ignored and the steps continue.
                        RemoveDeviceFromHomeSeer(DevBD)
                        DevBD = Nothing
                    Catch ex As Exception

                    End Try

                    ' *** copy old ref to new device
                    Dev1.HSRef = i
                    ' *** Make new device Disappear
                    i = DevGD.HSRef
                    Try
                        ' The kept device is removed under its own ref. Its copy, now carrying the
                        ' old ref, is added back below.
                        RemoveDeviceFromHomeSeer(DevGD)
                        DevGD = Nothing
                    Catch ex As Exception

                    End Try

                    ' *** put new device where old one was
                    Scheduler.Global_Utils.DV_Request(DeviceList_Request.Add_Dev, Dev1)
                    AlvoTra.Database_Utils.DoDBConfigItem(1, Dev1, Dev1.HSRef)
                    gSpeech.CreateVoiceCommands()
                    ' ** reset pairs so page does not keep re-sending old form information like an infinite loop
                    state.lPairs = 0
                    ' Sets the "errormessage" element, the class used for status text in
                    ' Replace_Device, to "Done".
                    confPage.divToUpdate.Add("errormessage", "Done")
                    Return "Done - Please verify the change made."
                    ' ***** no redirect needed, please stay on this page to be sure it worked 
                Else
                    ' ** illegal replacement
                    If DevGD Is Nothing Then Return "The device to be kept could not be found in the system. (Was it removed?)"
                    If DevBD Is Nothing Then Return "The device to be deleted at the end of the operation could not be found in the system. (Was it removed already?)"
                End If
            Else
                ' Only the first missing or invalid choice is reported, checked in this order:
                ' keep, then delete, then same device.
                If KeepRef <= 0 Then
                    Return "Please specify the device you wish to keep."
                ElseIf DeleteRef <= 0 Then
                    Return "Please specify the device that will be deleted at the end of the operation."
                ElseIf KeepRef = DeleteRef Then
                    Return "Your Keep and Delete devices cannot be the same."
                End If

            End If
        End If
        ' Also reached when no replace_submit pair was posted, so Replace_Device then shows no
        ' message.
        Return ""
    End Function

    ''' <summary>
    ''' Sends a 401 with a Basic realm of "HomeSeer" plus a counter, then the default header. gLcnt
    ''' is raised first, so each prompt uses a new realm name; for example, a count of 4 becomes
    ''' "HomeSeer5". Browsers keep credentials per realm, so a new realm makes them ask again.
    ''' Errors are logged only when gDebug is nonzero.
    ''' </summary>
    Private Sub ServerRead_DoLoginPrompt(ByRef state As StateObject)
        Dim logoutstr As String = ""

        Try
            'have to extract the user's IP address from the state object
            Dim clientEndPoint As System.Net.IPEndPoint = CType(state.workSocket.RemoteEndPoint, System.Net.IPEndPoint)
            Dim clientIPAddress As System.Net.IPAddress = clientEndPoint.Address

            gLcnt += 1
            logoutstr = "HTTP/1.0 401 " & vbCrLf & "WWW-Authenticate: Basic realm=""HomeSeer" & gLcnt.ToString & """" & vbCrLf & vbCrLf
            state.DevBookmark = 0
            Send(state, logoutstr)
            TCPSendDefaultHeader(state, "HTML")

            ' Cleared only after the 401 was sent. If sending throws, the flag stays set.
            gForceLoginPrompt = False

        Catch oExcept As Exception
            If gDebug > 0 Then
                WriteMon("Error", "DoLoginPrompt exception, " & oExcept.Message)
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Gathers the request headers and body. On Error Resume Next skips any failing statement and
    ''' continues with the next one. If state.hdrs already has lines, it only totals their lengths
    ''' and checks for the blank end-of-headers line. Otherwise it splits strData at CRLF into
    ''' state.hdrs, recording Content-Length and any multipart boundary, and takes the body after
    ''' the blank line.
    ''' </summary>
    Private Sub ServerRead_GetHeaders(
            ByRef state As StateObject,
            ByRef GotLine As Boolean,
            ByRef datap As String,
            ByRef strData As String,
            ByRef HeadLen As Integer,
            ByRef dataByteBuffer As Byte())

        Dim sLine As String = ""
        Dim i As Integer
        Dim o As Integer
        Dim p As String = ""
        Dim strFormBoundary As String = ""
        Dim nTemp As Integer
        Dim bHasBound As Boolean = False
        On Error Resume Next

        GotLine = False
        HeadLen = 0
        ' A boundary stored by an earlier read marks this data as multipart body, so strData is
        ' handed over whole.
        If Not String.IsNullOrEmpty(state.boundary) Then bHasBound = True
        If state.hdrs.Count > 0 Then
            For Each sLine In state.hdrs
                If String.IsNullOrEmpty(sLine) Then sLine = ""
                If gDebug And &H200 Then
                    If Not bHasBound Then fDEBUG_SERVER("Read_Headers: Header=" & sLine)
                End If
                ' HeadLen totals the lengths of the stored header lines, without their CRLFs.
                HeadLen = HeadLen + sLine.Length
                If sLine = "" Then
                    GotLine = True
                    If gDebug And &H200 Then fDEBUG_SERVER("Read_Headers: Got All Headers")
                End If
            Next
        End If

        If bHasBound Then
            datap = strData
        Else
            '** if we got here the first time we did not have all of the data.
            If GotLine Then
                datap = strData
                ' The raw bytes of this read are copied, so binary body data is not lost by the
                ' text conversion.
                If state.bytesRead > 0 Then
                    ReDim dataByteBuffer(0 To state.bytesRead - 1)
                    Array.Copy(state.buffer, dataByteBuffer, state.bytesRead)
                End If
            Else
                ' ** its not finished send or done, go get the rest of the data.
                If gDebug And &H200 Then
                    Global.SyvoNia.Global_Utils.fDEBUG_SERVER("Read_Headers: Getting Headers")
                End If
                i = 1
                Do
                    ' Each line ends at a CRLF. Text after the last CRLF is not added as a header.
                    o = InStr(i, strData, vbCrLf)
                    If o = 0 Then Exit Do
                    sLine = Mid(strData, i, o - i)
                    state.hdrs.Add(sLine)

                    nTemp = InStr(1, UCase(sLine), "CONTENT-LENGTH")
                    If nTemp <> 0 Then
                        nTemp = InStr(1, sLine, ":")
                        ' For example, "Content-Length: 123" sets post_len to 123. Val stops at
                        ' the first character that is not a number.
                        state.post_len = CInt(Val(Mid(sLine, nTemp + 1).Trim))
                    End If
                    nTemp = InStr(1, UCase(sLine), "CONTENT-TYPE")
                    If nTemp <> 0 Then
                        nTemp = InStr(1, sLine, ":")
                        If nTemp <> 0 Then
                            ' The media type is read from two characters past the colon, which
                            ' assumes one space after it. For "Content-Type: multipart/form-data;
                            ' boundary=xyz", the colon is at 13, the search for "boundary=" starts
                            ' at 33, and the 9 characters of "boundary=" are skipped, giving
                            ' "xyz".
                            If Mid(sLine, nTemp + 2).ToUpper.StartsWith("MULTIPART/FORM-DATA;") Then
                                nTemp = InStr(nTemp + 20, sLine.ToLower, "boundary=")
                                If nTemp <> 0 Then
                                    state.boundary = Mid(sLine, nTemp + 9).Trim
                                    If gDebug And &H200 Then fDEBUG_SERVER("Read_Headers: MultiPart Form Data Boundary: " & state.boundary)
                                End If
                            End If
                        End If
                    End If
                    ' ** get the rest of the data if any exists (this should help those servers that are not standards compliant.
                    If gDebug And &H200 Then fDEBUG_SERVER("Read_Headers: Processing...|||" & sLine & "|||")
                    If sLine = "" Then
                        GotLine = True
                        ' *** changed to do the length from reported length instead of grabing everything after the blank line 
                        ' *** horrible hack for HTC cell phone web server  It does null termination in a get end of headers
                        datap = Mid(strData, i + 2, state.post_len)
                        ' Character position i+2 corresponds to zero-based byte index i+1. For
                        ' "GET / HTTP/1.0" followed by two CRLFs, the blank line is at i = 17 and
                        ' bytesRead is 18, so the array is empty and nothing is copied.
                        ReDim dataByteBuffer(0 To state.bytesRead - (i + 2))
                        Array.Copy(state.buffer, i + 1, dataByteBuffer, 0, dataByteBuffer.Length)
                        If gDebug And &H200 Then
                            If String.IsNullOrEmpty(datap) Then fDEBUG_SERVER("Read_Headers: No Data")
                        End If
                        Exit Do
                    End If
                    ' The next line starts right after this CRLF.
                    i = o + 2
                Loop While Not (o = 0)
            End If
        End If

    End Sub

End Class
End Namespace
