Imports System.IO
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler.Classes

Namespace SyvoNia
    Partial Public Class DeviceUtilityPageBuilder
        Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

        ''' <summary>
        ''' Handles one postback from the device utility pages and its dialogs. The posted query
        ''' string is split into key/value pairs, and the method branches on the posting control's
        ''' id (parts1) and on the "action" field. Its output is the entries it queues in
        ''' divToUpdate, pageCommands and propertySet, after which the base class result is
        ''' returned. Only the file-tree listing and two early error exits return their own string
        ''' instead. The selection in checkedDevices persists between posts, so a bulk action is
        ''' chosen in one post and applied in a later one.
        ''' </summary>
        Public Overrides Function postBackProc(ByRef state As Scheduler.StateObject, ByVal Data As String) As String
            Dim idx As Integer
            Dim value As String
            Dim name As String = ""
            Dim ref As Integer
            Dim dv As DeviceClass = Nothing
            Dim Redraw As Boolean = False
            ' Sort and state data for the view named by sViewKey, fetched from gSelectors.SDGet.
            ' It stays Nothing when no usable view key arrives, and every later use checks for
            ' that or for sViewKey below 1 first.
            Dim sViewDataKey As Scheduler.clsSelector.clsViewSortStateData = Nothing
            ' Set to -1 so that a post without a view key, or with one that will not parse, skips
            ' the view refresh. Valid keys start at 1. Both the "viewkey" field and the numbers
            ' embedded in filter control names can set it, and the last one parsed wins.
            Dim sViewKey As Integer = -1
            Dim DState As Scheduler.clsSelector.clsViewSortStateData.ViewDeviceStateData
            Dim Selector As Scheduler.clsSelector.clsSelectorData = Nothing
            ' Set by a "filter_reset" key in the first pass over the pairs. When set, it makes the
            ' second pass over the filter controls be skipped entirely.
            Dim filterReset As Boolean = False
            Dim selStr As String = ""
            Dim ae As Exception
            Dim usern As String
            Dim action As String
            ' Marks that at least one selected device was modified in a bulk action. In the move,
            ' copy and delete cases it gates the voice command rebuild.
            Dim changed As Boolean
            ' Holds two meanings within a single post. In "devicecontrol" it flags that a slider
            ' value was found. In the copy and delete cases it flags that a device with automatic
            ' voice commands was involved. Only one action runs per post, so the two uses never
            ' meet.
            Dim speechUpdate As Boolean
            Dim m_checkedDevices_NameChanged As Boolean
            ' Incremented once per device removed by a bulk delete.
            Dim _num_devs_changed As Integer

            Try

                ' Guards against re-entry. If another post is already being processed on this page
                ' builder instance, this post makes no changes at all and only returns the base
                ' result. The flag is set under the lock so that two posts cannot both see it as
                ' clear. Every exit path below clears it again.
                SyncLock Me
                    If PostBusy = True Then
                        Return MyBase.postBackProc(state, Data)
                    End If

                    PostBusy = True
                End SyncLock

                Dim parts As Collections.Specialized.NameValueCollection
                ' HttpUtility.ParseQueryString URL-decodes the body into a NameValueCollection.
                ' Looking up a missing key yields Nothing. A key posted more than once yields its
                ' values joined by commas.
                parts = HttpUtility.ParseQueryString(Data)

                ' parts1 is the id of the control that raised the post. Most edit page buttons and
                ' list page controls are told apart by this value rather than by "action".
                Dim parts1 As String = parts("id")
                ' The two "done" buttons skip all parsing and only navigate back to backto. They
                ' still fall through to postBackProcStatusGraphics at the end.
                If parts1 = "devdonestatusgraphics" Or parts1 = "devdoneadvanced" Then
                    pageCommands.Add("newpage", backto)
                Else

                    ' A missing "ref" converts to 0. A non-numeric ref raises an exception, which
                    ' the outer Catch logs; the post then ends with only the base result.
                    ref = CInt(parts("ref"))

                    action = parts.Item("action")
                    ' Defaulting to an empty string lets the Select Case below run without a null
                    ' check, matching none of its cases.
                    If action Is Nothing Then action = ""
                    name = parts.Item("name")

                    usern = state.UserName

                    ' The "Unknown" fallback only affects the name passed to rendering and plugin
                    ' calls. The selector lookup just below still uses the raw state.UserName.
                    If usern = "" Then usern = "Unknown"
                    Try
                        ' Each user has one device-view selector holding the filter arrays
                        ' Select1, Select2 and Select4. A failed lookup is treated the same as
                        ' none found.
                        Selector = gSelectors.GetSelector(state.UserName, Scheduler.clsSelector.D_or_E.Device)
                    Catch ae
                        Selector = Nothing
                    End Try
                    If Selector Is Nothing Then
                        ' A user with no stored selector gets a fresh one, saved immediately, so
                        ' the filter changes below always have an object to write into.
                        Selector = New Scheduler.clsSelector.clsSelectorData(state.UserName)
                        PostBusy = False
                        If Selector Is Nothing Then Return "Error: creating storage for the view state failed"
                        gSelectors.Save(Selector, Scheduler.clsSelector.D_or_E.Device)
                    End If
                    If parts IsNot Nothing Then
                        If parts.Count > 0 Then
                            ' First pass over all pairs. It handles the keys that must be known
                            ' before the filters are applied: per-device type strings, the view
                            ' key and the filter reset flag. Bookkeeping keys are skipped.
                            For idx = 0 To parts.Count - 1
                                'parse key value pairs
                                name = parts.GetKey(idx)
                                ' Trimmed values are used throughout. A key that was posted twice
                                ' arrives here as one comma-joined string.
                                value = parts.Item(name).Trim
                                If value Is Nothing Then value = ""
                                If StringIsNullOrEmpty(name) Then
                                    Continue For
                                End If

                                If (name = "devices") Then Continue For
                                If (name = "action") Then Continue For
                                If (name = "device_count") Then Continue For
                                If (name = "update_status") Then Continue For
                                ' The prefix "devicetypestring_" is 17 characters long, so the
                                ' rest of the key is the device ref. For example,
                                ' "devicetypestring_42=Sensor" sets device 42's type string to
                                ' "Sensor". A bad ref or an unknown device is silently ignored.
                                If (name.StartsWith("devicetypestring_")) Then
                                    Try
                                        GetDeviceByRef(Convert.ToInt32(name.Substring(17))).HSDevice_Type_String = value
                                    Catch ae

                                    End Try
                                    Continue For
                                End If

                                ' Key names are compared after trimming and lowercasing, so
                                ' "ViewKey" and "viewkey" both match. A value that is not an
                                ' integer leaves sViewKey at -1.
                                If (name.Trim.ToLower = "viewkey") Then
                                    Try
                                        sViewKey = Convert.ToInt32(value.Trim)
                                    Catch ae
                                        sViewKey = -1
                                    End Try
                                    Continue For
                                ElseIf (name.Trim.ToLower = "filter_reset") Then
                                    filterReset = True
                                    Continue For
                                End If

                            Next idx
                        End If
                    End If


                    ' A reset overrides any filter selections posted with it. Select1, Select2 and
                    ' Select4 each become the single entry "All". The selector is saved, and a
                    ' redraw is requested for the view.
                    If filterReset Then
                        'make sure we got a good selector
                        If Selector IsNot Nothing Then
                            ' New String(0) declares an array with upper bound 0, which is a
                            ' one-element array holding "All". The same array instance is assigned
                            ' to all three filters.
                            Dim allSel As String() = New String(0) {"All"}
                            Selector.Select1 = allSel
                            Selector.Select2 = allSel
                            Selector.Select4 = allSel
                            gSelectors.Save(Selector, Scheduler.clsSelector.D_or_E.Device)
                            Redraw = True
                        End If
                    Else

                        ' Second pass, used only without a reset. A filter drop list sends its
                        ' result under a key of the form prefix + view key + ".close". The number
                        ' embedded in the key also sets sViewKey for the redraw below.
                        If parts IsNot Nothing Then
                            If parts.Count > 0 Then
                                For idx = 0 To parts.Count - 1
                                    'parse key value pairs
                                    name = parts.GetKey(idx)
                                    value = parts.Item(name).Trim

                                    If value Is Nothing Then value = ""

                                    If StringIsNullOrEmpty(name) Then
                                        Continue For
                                    End If
                                    If (name = "devices") Then Continue For
                                    If (name = "action") Then Continue For
                                    If (name = "device_count") Then Continue For
                                    If (name = "update_status") Then Continue For

                                    ' The name is lowercased, so matching is case-insensitive.
                                    ' "set_location2_..." never matches this branch, because the
                                    ' character after "set_location" is "2", not "_". The order of
                                    ' the three branches therefore does not matter.
                                    If name.ToLower.Trim.StartsWith("set_location_") AndAlso name.ToLower.Trim.EndsWith(".close") Then
                                        If Selector IsNot Nothing Then
                                            selStr = name.ToLower.Trim
                                            selStr = Replace(selStr, ".close", "")
                                            selStr = Replace(selStr, "set_location_", "")
                                            Try
                                                ' For example, "set_location_12.close" becomes "12"
                                                ' once both fixed parts are removed, so sViewKey is
                                                ' 12. A non-numeric middle part gives -1, which
                                                ' suppresses the redraw even though the filter is
                                                ' still saved.
                                                sViewKey = Convert.ToInt32(selStr)
                                            Catch ae
                                                sViewKey = -1
                                            End Try
                                            ' A value with no "|" becomes a one-element array of
                                            ' the trimmed value. Otherwise it is split on "|"
                                            ' without trimming and with empty entries kept. For
                                            ' example, "Kitchen|Garage" becomes
                                            ' {"Kitchen","Garage"}, and "A|" becomes {"A",""}.
                                            If Not value.Contains("|") Then
                                                Selector.Select1 = New String(0) {value.Trim}
                                            Else
                                                Selector.Select1 = Split(value, "|")
                                            End If
                                            gSelectors.Save(Selector, Scheduler.clsSelector.D_or_E.Device)
                                            Redraw = True
                                        End If

                                    ElseIf name.ToLower.Trim.StartsWith("set_location2_") AndAlso name.ToLower.Trim.EndsWith(".close") Then
                                        If Selector IsNot Nothing Then
                                            selStr = name.ToLower.Trim
                                            selStr = Replace(selStr, ".close", "")
                                            selStr = Replace(selStr, "set_location2_", "")
                                            Try
                                                sViewKey = Convert.ToInt32(selStr)
                                            Catch ae
                                                sViewKey = -1
                                            End Try
                                            If Not value.Contains("|") Then
                                                Selector.Select2 = New String(0) {value.Trim}
                                            Else
                                                Selector.Select2 = Split(value, "|")
                                            End If
                                            gSelectors.Save(Selector, Scheduler.clsSelector.D_or_E.Device)
                                            Redraw = True
                                        End If
                                    ElseIf name.ToLower.Trim.StartsWith("type_filter_") AndAlso name.ToLower.Trim.EndsWith(".close") Then
                                        If Selector IsNot Nothing Then
                                            selStr = name.ToLower.Trim
                                            selStr = Replace(selStr, ".close", "")
                                            selStr = Replace(selStr, "type_filter_", "")
                                            Try
                                                sViewKey = Convert.ToInt32(selStr)
                                            Catch ae
                                                sViewKey = -1
                                            End Try
                                            If Not value.Contains("|") Then
                                                Selector.Select4 = New String(0) {value.Trim}
                                            Else
                                                Selector.Select4 = Split(value, "|")
                                            End If
                                            gSelectors.Save(Selector, Scheduler.clsSelector.D_or_E.Device)
                                            Redraw = True
                                        End If

                                    End If
                                Next idx
                            End If
                        End If

                    End If

                    'sViewKey and seletors should be reasonable at this point.

                    'if the sViewKey is less than 1 then do nothing.

                    sViewDataKey = Nothing
                    ' Without a valid view key nothing is refreshed, even if a filter changed
                    ' above. The page then keeps its current table until the next post that names
                    ' a view.
                    If sViewKey < 1 Then
                        'nothing to do here
                    Else
                        'we need info about the current view
                        Try
                            ' A lookup failure is treated the same as an unknown key. The redraw
                            ' block below then does nothing.
                            sViewDataKey = gSelectors.SDGet(sViewKey)
                        Catch ae
                            sViewDataKey = Nothing
                        End Try
                        If sViewDataKey IsNot Nothing Then
                            ' A redraw is also forced when the view data was last accessed on a
                            ' different day of the month. Only the Day component is compared, so
                            ' the month and year play no part in this check.
                            If Now.Day <> sViewDataKey.LastAccessed.Day Then Redraw = True
                        End If

                        If Redraw Then
                            If sViewDataKey IsNot Nothing Then
                                Try
                                    ' The selector area is rebuilt with a hidden ViewKey field, so
                                    ' the browser's next post carries the view key back. Each of
                                    ' the three regions is rebuilt in its own Try, so a failure in
                                    ' one does not stop the others from being sent.
                                    divToUpdate.Add("device_selectors", AddHidden("ViewKey", sViewDataKey.DataKey.ToString) & vbCrLf & GetStatusPage_Selectors(state.UserName, sViewDataKey.DataKey, Scheduler.clsSelector.D_or_E.Device, PAGE_NAME))
                                Catch ae
                                End Try
                                Try
                                    divToUpdate.Add("devicetableheader", GetStatusPage_TableHeader(state.UserName))
                                Catch ae
                                End Try
                                Try
                                    divToUpdate.Add("main_content", GetStatusPage_MainContent(state.UserName, sViewDataKey))
                                Catch ae
                                End Try
                            End If
                        End If
                    End If

                    If action IsNot Nothing Then
                        Try
                            ' Devices are keyed in DeviceListSync as "K" plus the ref, so ref 42
                            ' is looked up as "K42". A failed lookup or cast leaves dv as Nothing.
                            ' The device-specific actions below check for that before using it.
                            dv = CType(DeviceListSync("K" & ref.ToString), DeviceClass)
                        Catch ae
                        End Try
                    End If

                    ' In VB a missing key (Nothing) compares equal to "", so this branch runs only
                    ' when a non-empty "dir" is posted. It answers a file-tree request with an
                    ' HTML list and returns that list directly, bypassing the base result.
                    If parts("dir") <> "" Then
                        Dim sbTree As New StringBuilder
                        Dim ext As String = "*.*"
                        Dim folder As String = parts("dir")
                        ext = parts("ext")
                        Dim di As DirectoryInfo = Nothing
                        Try
                            di = New DirectoryInfo(FixPath(folder))
                            ' only html/images/ (the tree's root) and the folders below it are listed, their files by name patterns
                            If Not (di.FullName & Path.DirectorySeparatorChar).StartsWith(Path.GetFullPath(FixPath("html/images/")), StringComparison.OrdinalIgnoreCase) Then Throw New ArgumentException("Invalid folder")
                            sbTree.Append("<ul class=""jqueryFileTree"" style=""display: none;"">" & vbLf)
                            For Each subDir As DirectoryInfo In di.GetDirectories
                                ' Each subfolder's rel value is the requested folder plus the
                                ' subfolder name plus "/". When the user expands that entry, the
                                ' client's next request asks for exactly that path. Names are
                                ' HTML-encoded before being written into the markup.
                                sbTree.Append(vbTab & "<li class=""directory collapsed""><a href=""#"" rel=""" & HttpUtility.HtmlAttributeEncode(folder & subDir.Name & "/") & """>" & HttpUtility.HtmlEncode(subDir.Name) & "</a></li>" & vbLf)
                            Next
                        Catch ae
                            ' Any failure, including a rejected folder or an unreadable directory,
                            ' releases the busy flag and returns an empty string.
                            PostBusy = False
                            Return ""
                        End Try
                        ' "ext" holds comma-separated file patterns. Path.GetFileName keeps only
                        ' the last path segment of each pattern, so a pattern cannot name another
                        ' directory. A file that matches several patterns is listed once for each
                        ' of them.
                        For Each filter As String In Split(ext, ",")
                            For Each fi As FileInfo In di.GetFiles(Path.GetFileName(filter))
                                Dim fileExt As String = ""
                                ' The class suffix is the lowercased extension without its dot,
                                ' prefixed with "*". For example, "Lamp.PNG" gets "ext_*png". A
                                ' file without an extension gets a bare "ext_".
                                If fi.Extension.Length > 1 Then
                                    fileExt = fi.Extension.Substring(1).ToLower
                                    If Not fileExt.StartsWith("*") Then fileExt = "*" & fileExt
                                End If
                                ' Files whose names contain "_64_64" are left out of the listing.
                                ' Subfolders are always listed.
                                If Not fi.Name.Contains("_64_64") Then sbTree.Append(vbTab & "<li class=""file ext_" & HttpUtility.HtmlAttributeEncode(fileExt) & """><a href=""#"" rel=""" & HttpUtility.HtmlAttributeEncode(folder & fi.Name) & """>" & HttpUtility.HtmlEncode(fi.Name) & "</a></li>" & vbLf)
                            Next
                        Next
                        sbTree.Append("</ul>" & vbCrLf)
                        PostBusy = False
                        Return sbTree.ToString
                    End If

                    Select Case action

                        ' Sent back by the large image file dialog built for
                        ' "deveditdeviceimagelarge". A path starting with "http" (in any case) is
                        ' stored as given; any other path goes through FixPath first.
                        ' GetDeviceImagePaths is then called, and the configuration and
                        ' information panels are re-rendered.
                        Case "setdeviceimagepathlarge"
                            ref = Convert.ToInt32(parts("ref"))
                            Dim path As String = parts("path")


                            If Not dv Is Nothing Then
                                Dim s As String = ""
                                Dim s2 As String = ""

                                If path.ToLower.StartsWith("http") Then
                                    dv.HSImageLarge = path
                                    GetDeviceImagePaths(dv, s, s2, True, True)
                                Else
                                    dv.HSImageLarge = FixPath(path)
                                    GetDeviceImagePaths(dv, s, s2, True, True)
                                End If

                                divToUpdate.Add("Configuration", DeviceConfig(dv, False, usern))
                                divToUpdate.Add("Device_InformationID", DeviceInfo(dv))

                            End If

                        ' Sent back by the small image dialog. Unlike the large image case, the
                        ' path is stored exactly as posted, with no FixPath and no
                        ' GetDeviceImagePaths call.
                        Case "setdeviceimagepathsmall"
                            ref = Convert.ToInt32(parts("ref"))
                            Dim path As String = parts("path")

                            If Not dv Is Nothing Then
                                dv.HSImage = path

                                divToUpdate.Add("Configuration", DeviceConfig(dv, False, usern))
                                divToUpdate.Add("Device_InformationID", DeviceInfo(dv))
                            End If


                        ' Applies a control command from the device list. The CAPI control is
                        ' selected by device ref plus the "CAPIControl" index. Its value or string
                        ' is then filled in from whichever input type was posted, and the control
                        ' handler is run.
                        Case "devicecontrol"

                            Dim error_in_control As Boolean = False

                            ref = Convert.ToInt32(parts("ref"))
                            For idx = 0 To parts.Count - 1
                                name = parts.GetKey(idx)
                                ' Only the first "slider_" key is used. Its value must be an
                                ' integer string: "37" works, while "37.5" raises an exception
                                ' that is caught by the outer handler.
                                If name.StartsWith("slider_") Then
                                    value = CStr(Convert.ToInt32(parts.Item(name).Trim))
                                    speechUpdate = True

                                    Exit For
                                End If
                            Next


                            If ref = 0 Then Exit Select

                            Dim c As CAPI.CAPIControl = Nothing
                            Try
                                ' If the control cannot be found or the index will not parse, c
                                ' stays Nothing and the case ends without doing anything.
                                c = CAPICode.CAPIGetControlByRefAndIndex(ref, Convert.ToInt32(parts("CAPIControl")))
                            Catch ex As Exception
                            End Try

                            If c Is Nothing Then Exit Select

                            If speechUpdate Then
                                c.ControlValue = CDbl(value)
                            End If

                            For idx = 0 To parts.Count - 1
                                name = parts.GetKey(idx)
                                ' Drop list and radio values are parsed as Double into
                                ' ControlValue. A malformed value throws and is caught by the
                                ' outer handler.
                                If name.StartsWith("droplist") Or name.StartsWith("capi_action_radio_") Then
                                    value = parts.Item(name).Trim
                                    c.ControlValue = Convert.ToDouble(value)
                                ElseIf name.StartsWith("textbox") Then
                                    value = parts.Item(name).Trim
                                    ' Numeric text boxes that fail to parse set ControlValue to 0
                                    ' and flag an error. That flag stops the control handler from
                                    ' running and triggers the error log entry below. Other text
                                    ' boxes store the raw text in ControlString.
                                    If c.ControlType = Enums.CAPIControlType.TextBox_Number Then
                                        Try
                                            c.ControlValue = Convert.ToDouble(value.Trim)
                                        Catch ex As Exception
                                            c.ControlValue = 0
                                            error_in_control = True
                                        End Try
                                    Else
                                        c.ControlString = value
                                    End If
                                ElseIf name.StartsWith("multiselect") And name.EndsWith("close") Then
                                    value = parts.Item(name)
                                    c.ControlStringList = value.Split("|"c)
                                ElseIf name.StartsWith("colorpicker") Then
                                    value = parts.Item(name)
                                    ' The color picker value is used only when it contains a
                                    ' comma, and only the part before the first comma is kept. For
                                    ' example, "ff0000,x" stores "ff0000". A value without a comma
                                    ' is ignored.
                                    If value.Contains(",") Then
                                        value = value.Split(","c)(0)
                                        c.ControlString = value
                                    End If
                                End If
                            Next
                            If Not c Is Nothing Then
                                If Not error_in_control Then
                                    ' Any result other than All_Success is written to the log, but
                                    ' the page gets no error message.
                                    If CAPICode.CAPIControlHandler(c) <> CAPI.CAPIControlResponse.All_Success Then
                                        WriteMon("Error", "CAPIControlHandler reports a failure to carry out a control command(aa) - see the log for more information.", "", 0, "HomeSeer", 0, True, 0, 0)
                                    End If
                                End If
                                If error_in_control Then WriteMon("Error", "A CAPI device action for " & IIf(ref > 0, DeviceName(ref), "(Unknown Device)") & " could not be carried out because of a bad value in the CAPIControl object.", "", 0, "HomeSeer", 0, True, 0, 0)
                            End If

                        Case "dev_delete_confirmed"

                            ' Deletes a device after the plugin-owned confirmation dialog. For a
                            ' root parent, every associated device is deleted first, and then the
                            ' posted ref. The posted ref is deleted even if no device object was
                            ' found for it.
                            If dv IsNot Nothing AndAlso dv.HSRelationship = Enums.eRelationship.Parent_Root Then
                                For Each id In dv.HSAssociatedDevices
                                    hsiface.DeleteDevice(Convert.ToInt32(id))
                                Next
                            End If
                            hsiface.DeleteDevice(Convert.ToInt32(ref))
                            pageCommands.Add("newpage", PAGE_NAME)


                        ' Periodic status refresh for the device list. It re-renders only the rows
                        ' whose cached state differs from the live device. If it cannot do that,
                        ' it asks for a full page reload. It ends with GoTo PostDone, so the
                        ' checkbox handling and postBackProcStatusGraphics do not run for these
                        ' posts.
                        Case "update_status"

                            If sViewKey < 1 Or sViewDataKey Is Nothing Then
                                pageCommands.Add("newpage", PAGE_NAME)
                                GoTo PostDone
                            End If

                            ' The count the page was drawn with is compared with the live device
                            ' count. A missing value converts to 0. Any difference means a device
                            ' was added or removed, so a full reload is needed instead of row
                            ' updates.
                            Dim DeviceCount As Integer = Convert.ToInt32(parts("device_count"))
                            If Not DeviceCount = DeviceListSync.Count Then
                                'ugg we have to redraw the whole page (device added , deleted , must redraw).
                                pageCommands.Add("newpage", PAGE_NAME)
                            Else

                                Dim IsGood As Boolean = False

                                If sViewDataKey IsNot Nothing Then
                                    If sViewDataKey.VDDCount > 0 Then
                                        For idx = 0 To sViewDataKey.VDDCount - 1
                                            'get the VDD object
                                            DState = sViewDataKey.VDDGetByIndex(idx)

                                            If DState.Ref < 1 Then Continue For
                                            Dim d As DeviceClass = Nothing
                                            d = CType(DeviceListSync("K" & DState.Ref.ToString), DeviceClass)
                                            ' A tracked device that no longer exists forces a full
                                            ' reload, and checking stops at that point.
                                            If d Is Nothing Then
                                                pageCommands.Add("newpage", PAGE_NAME)
                                                Exit For
                                            Else
                                                ' A row is re-rendered when the device's value,
                                                ' status string, last change time or invalid flag
                                                ' differs from the cached state. For example, if
                                                ' device 42's value changes from 0 to 100, then
                                                ' dv_Status42, dv_Control42 and dv_Time42 are all
                                                ' replaced.
                                                If d.HSdevValue <> DState.Value Or
                                                    d.HSdevString <> DState.sString Or
                                                    Not d.HSLast_Change = DState.Last Or
                                                    Not d.InvalidValue = DState.InvalidValue Then
                                                    'update is required
                                                    Dim sb2 As New StringBuilder
                                                    GetStatusPage_Status(d, sb2)
                                                    divToUpdate.Add("dv_Status" & d.HSRef.ToString, sb2.ToString)
                                                    divToUpdate.Add("dv_Control" & d.HSRef.ToString, GetStatusPage_Control(d))
                                                    Dim sb3 As String = ""
                                                    ' When the last change time is reported as unknown,
                                                    ' the time cell gets AddNBSP(10) output instead of a
                                                    ' formatted date.
                                                    If TimeLastChange(d).Trim.ToLower = "unknown" Then
                                                        sb3 = AddNBSP(10)
                                                    Else

                                                        sb3 = FormatDate(d.HSLast_Change, True)

                                                    End If
                                                    divToUpdate.Add("dv_Time" & d.HSRef.ToString, sb3)


                                                    ' The cache is updated to the values just rendered,
                                                    ' so the same change is not sent again on the next
                                                    ' poll.
                                                    DState.Value = d.HSdevValue
                                                    DState.sString = d.HSdevString
                                                    DState.Last = d.HSLast_Change
                                                    DState.InvalidValue = d.InvalidValue
                                                    Try
                                                        sViewDataKey.VDDAdd(DState)
                                                        IsGood = True
                                                    Catch ae
                                                    End Try
                                                End If
                                            End If
                                        Next idx
                                        ' IsGood is set only after at least one updated entry was
                                        ' stored back with VDDAdd. Only then is the view data
                                        ' written back to gSelectors.
                                        If IsGood Then
                                            Try
                                                gSelectors.SDAdd(sViewDataKey)
                                            Catch ae
                                            End Try
                                        End If
                                    End If
                                End If
                            End If

                            ' The "devicelist" div carries the query string for the next status
                            ' poll, for example "device_count=57&ViewKey=3&action=update_status".
                            ' It is sent even when a full reload was requested.
                            divToUpdate.Add("devicelist", "device_count=" & DeviceListSync.Count.ToString & "&ViewKey=" & sViewDataKey.DataKey.ToString & "&action=update_status")

                            GoTo PostDone

                        ' Stores the text from the note dialog opened by a "note_<ref>" post. It
                        ' saves the device and replaces that device's note icon span.
                        Case "editnote"
                            If Not dv Is Nothing Then
                                Dim note As String = parts("notetext")
                                dv.HSUserNote = note
                                SaveDevice(dv)
                                divToUpdate.Add("noteimage_" & dv.HSRef.ToString, BuildUserNoteSpan(dv))
                            End If


                        ' Applies the category dialog to every checked device. Each device's
                        ' categories are replaced by the selection. Cancel leaves via Exit Select,
                        ' so on Cancel the selection is kept and no reload is sent, unlike most of
                        ' the bulk actions below.
                        Case "PROCESS_CATEGORY"


                            If parts("Cancel") = "True" Then
                                Exit Select
                            End If

                            If parts("categorydisplay") IsNot Nothing Then
                                Dim catsel As String = parts("categorydisplay")

                                ' checkedDevices is locked for the whole loop, so the set being
                                ' processed cannot change part way through.
                                SyncLock checkedDevices.SyncRoot
                                    For Each sRef As String In checkedDevices
                                        dv = CType(DeviceListSync("K" & sRef), DeviceClass)
                                        If dv Is Nothing Then Continue For
                                        gCategories.RemoveAllCategoriesFromDevice(dv.HSRef)

                                        ' Empty parts of a "|" list are skipped. A single value
                                        ' without "|" is added as it is.
                                        If catsel.Contains("|") Then
                                            Dim s As String() = catsel.Split("|"c)
                                            For Each cat As String In s
                                                If cat <> "" Then gCategories.AddCategoryToDevice(dv.HSRef, cat)
                                            Next
                                        Else
                                            gCategories.AddCategoryToDevice(dv.HSRef, catsel)
                                        End If

                                    Next
                                End SyncLock
                            End If

                            'need to reset everything. /redraw the page
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' Applies the user access dialog to every checked device. The raw "|" list
                        ' is stored first. If "Any" appears among several entries, the access is
                        ' then replaced by "Any" alone; for example, "bob|Any" ends as "Any". As
                        ' with categories, Cancel skips the clear and the reload.
                        Case "PROCESS_ACCESS"

                            If parts("Cancel") = "True" Then
                                Exit Select
                            End If

                            If parts("multiuseraccess") IsNot Nothing Then
                                Dim access As String = parts("multiuseraccess")

                                SyncLock checkedDevices.SyncRoot
                                    For Each sRef As String In checkedDevices
                                        dv = CType(DeviceListSync("K" & sRef), DeviceClass)
                                        If dv Is Nothing Then Continue For
                                        dv.HSUserAccess = access
                                    Next
                                End SyncLock
                                If access.Contains("|") Then
                                    Dim s As String() = access.Split("|"c)
                                    For Each u As String In s
                                        If u <> "" Then
                                            If u = "Any" Then
                                                'access given to Any user so we do not need to check any
                                                'other users.
                                                SyncLock checkedDevices.SyncRoot
                                                    For Each sRef As String In checkedDevices
                                                        dv = CType(DeviceListSync("K" & sRef), DeviceClass)
                                                        If dv Is Nothing Then Continue For
                                                        dv.HSUserAccess = "Any"
                                                    Next
                                                End SyncLock
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                            'need to reset everything. /redraw the page
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)


                        ' Moves every checked device to another first-level location. Text typed
                        ' into the box takes priority over the drop list choice: with "Kitchen"
                        ' chosen and "Den" typed, "Den" is used. Here Cancel still clears the
                        ' selection and reloads the page.
                        Case "PROCESS_MOVE"

                            If parts("Cancel") <> "True" Then
                                Dim location As String = parts("dl_location")
                                Dim location_txt As String = parts("txt_location")
                                Dim up_loc As String

                                If location_txt = "" Then
                                    up_loc = location
                                Else
                                    up_loc = location_txt
                                End If

                                SyncLock checkedDevices.SyncRoot
                                    For Each sRef As String In checkedDevices
                                        dv = CType(DeviceListSync("K" & sRef), DeviceClass)
                                        If dv Is Nothing Then Continue For
                                        WriteMon("MultiDevice Move", "Old " & gLocLabel & ": " & dv.HSLocation & ", New " & gLocLabel & ": " & up_loc & ", Device name is: " & dv.HSName, "", 0, "HomeSeer", 0, True, 0, 0)
                                        dv.HSLocation = up_loc
                                        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.Save, dv, 0)
                                        changed = True
                                        ' Voice commands are rebuilt once, after the loop, and
                                        ' only if at least one moved device has the automatic
                                        ' voice command flag.
                                        If (dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) = Enums.dvMISC.AUTO_VOICE_COMMAND Then
                                            m_checkedDevices_NameChanged = True
                                        End If

                                        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.Save, dv, 0)
                                    Next
                                End SyncLock
                                If changed Then
                                    If m_checkedDevices_NameChanged Then gSpeech.CreateVoiceCommands()
                                End If
                            End If

                            'need to reset everything. /redraw the page
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)


                        ' The same as the first location move, but it writes HSLocation2 and reads
                        ' the fields ending in "2".
                        Case "PROCESS_MOVE2"

                            If parts("Cancel") <> "True" Then
                                Dim location As String = parts("dl_location2")
                                Dim location_txt As String = parts("txt_location2")
                                Dim up_loc As String

                                If location_txt = "" Then
                                    up_loc = location
                                Else
                                    up_loc = location_txt
                                End If

                                SyncLock checkedDevices.SyncRoot
                                    For Each sRef As String In checkedDevices
                                        dv = CType(DeviceListSync("K" & sRef), DeviceClass)
                                        If dv Is Nothing Then Continue For
                                        WriteMon("MultiDevice Move", "Old " & gLocLabel2 & ": " & dv.HSLocation2 & ", New " & gLocLabel2 & ": " & up_loc & ", Device name is: " & dv.HSName, "", 0, "HomeSeer", 0, True, 0, 0)
                                        dv.HSLocation2 = up_loc
                                        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.Save, dv, 0)
                                        changed = True
                                        If (dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) = Enums.dvMISC.AUTO_VOICE_COMMAND Then
                                            m_checkedDevices_NameChanged = True
                                        End If

                                        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.Save, dv, 0)
                                    Next
                                End SyncLock
                                If changed Then
                                    If m_checkedDevices_NameChanged Then gSpeech.CreateVoiceCommands()
                                End If
                            End If

                            'need to reset everything. /redraw the page
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)


                        ' Sets the hidden flag on each checked device that does not already have
                        ' it. For each device changed, it logs the change, saves the device and
                        ' raises a modify config change event.
                        Case "PROCESS_HIDE"

                            If parts("Cancel") <> "True" Then
                                SyncLock checkedDevices.SyncRoot
                                    For Each sRef As String In checkedDevices
                                        dv = CType(DeviceListSync("K" & sRef), DeviceClass)
                                        If dv Is Nothing Then Continue For
                                        If (dv.Misc And Enums.dvMISC.HIDDEN) > 0 Then Continue For

                                        WriteMon("MultiDevice Hide", "Device: " & DeviceName(dv, False, False, False) & " is being hidden.", "", 0, "HomeSeer", 0, True, 0, 0)
                                        ' The flag is set with Or, so all other Misc bits keep
                                        ' their values.
                                        dv.Misc = dv.Misc Or Enums.dvMISC.HIDDEN
                                        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.Save, dv, 0)
                                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Modify, "Device Hidden")
                                        changed = True
                                    Next
                                End SyncLock
                            End If
                            'need to reset everything. /redraw the page
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' The same pattern as hiding, but it uses the hide-in-mobile flag.
                        Case "PROCESS_HIDE_MOBILE"

                            If parts("Cancel") <> "True" Then
                                SyncLock checkedDevices.SyncRoot
                                    For Each sRef As String In checkedDevices
                                        dv = CType(DeviceListSync("K" & sRef), DeviceClass)
                                        If dv Is Nothing Then Continue For
                                        If (dv.Misc And Enums.dvMISC.HIDE_IN_MOBILE) > 0 Then Continue For

                                        WriteMon("MultiDevice Hide from Mobile", "Device: " & DeviceName(dv, False, False, False) & " is being hidden from mobile views.", "", 0, "HomeSeer", 0, True, 0, 0)
                                        dv.Misc = dv.Misc Or Enums.dvMISC.HIDE_IN_MOBILE
                                        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.Save, dv, 0)
                                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Modify, "HIDE MOBILE")
                                        changed = True
                                    Next
                                End SyncLock
                            End If
                            'need to reset everything. /redraw the page
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' Clears the hidden flag with And Not, and only on devices that currently
                        ' have it. Devices that are already visible are not saved again.
                        Case "PROCESS_UNHIDE"

                            If parts("Cancel") <> "True" Then
                                SyncLock checkedDevices.SyncRoot
                                    For Each sRef As String In checkedDevices
                                        dv = CType(DeviceListSync("K" & sRef), DeviceClass)
                                        If dv Is Nothing Then Continue For
                                        If (dv.Misc And Enums.dvMISC.HIDDEN) > 0 Then
                                            WriteMon("MultiDevice UnHide", "Device: " & DeviceName(dv, False, False, False) & " is being unhidden.", "", 0, "HomeSeer", 0, True, 0, 0)
                                            dv.Misc = dv.Misc And (Not Enums.dvMISC.HIDDEN)
                                            AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.Save, dv, 0)
                                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Modify, "Device Unhidden")
                                        End If
                                        changed = True
                                    Next
                                End SyncLock
                            End If
                            'need to reset everything. /redraw the page
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' Clears the hide-in-mobile flag on the checked devices that have it, in
                        ' the same way.
                        Case "PROCESS_UNHIDE_MOBILE"

                            If parts("Cancel") <> "True" Then
                                SyncLock checkedDevices.SyncRoot
                                    For Each sRef As String In checkedDevices
                                        dv = CType(DeviceListSync("K" & sRef), DeviceClass)
                                        If dv Is Nothing Then Continue For
                                        If (dv.Misc And Enums.dvMISC.HIDE_IN_MOBILE) > 0 Then
                                            WriteMon("MultiDevice Show in Mobile", "Device: " & DeviceName(dv, False, False, False) & " is being shown in mobile views.", "", 0, "HomeSeer", 0, True, 0, 0)
                                            dv.Misc = dv.Misc And (Not Enums.dvMISC.HIDE_IN_MOBILE)
                                            AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.Save, dv, 0)
                                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Modify, "SHOW MOBILE")
                                        End If
                                        changed = True
                                    Next
                                End SyncLock
                            End If
                            'need to reset everything. /redraw the page
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' Copies each checked device to a new ref at the chosen location, using
                        ' the same box-over-list rule as the move. The copy's name gets a numbered
                        ' " Copy(n)" suffix, using the first n that is not already taken in the
                        ' destination location pair.
                        Case "PROCESS_COPY"

                            If parts("Cancel") <> "True" Then
                                Dim location As String = parts("dl_location")
                                Dim location_txt As String = parts("txt_location")

                                Dim up_loc As String

                                If location_txt = "" Then
                                    up_loc = location
                                Else
                                    up_loc = location_txt
                                End If

                                SyncLock checkedDevices.SyncRoot
                                    For Each sRef As String In checkedDevices
                                        dv = CType(DeviceListSync("K" & sRef), DeviceClass)
                                        If dv Is Nothing Then Continue For
                                        WriteMon("MultiDevice Copy", "Source: " & DeviceName(dv, False, False, False) & ", Destination location: " & up_loc, "", 0, "HomeSeer", 0, True, 0, 0)

                                        Dim dv2 As New DeviceClass

                                        CopyDeviceClass(dv2, dv)

                                        dv2.HSRef = GenDevRef()
                                        dv2.HSLocation = up_loc
                                        ' " Copy" is appended only once, so copying "Lamp Copy(1)"
                                        ' does not produce "Lamp Copy(1) Copy".
                                        If dv2.HSName.Contains(" Copy") = False Then dv2.HSName &= " Copy"

                                        Dim i As Integer = 1
                                        Dim NewName As String

                                        Do

                                            Dim ilocationCopy As Integer
                                            If dv2.HSName.Contains(" Copy(") Then
                                                ' InStr gives a 1-based position, so Substring(0,
                                                ' position - 1) keeps the text before the space. For
                                                ' example, "Lamp Copy" gives position 5, so the base
                                                ' is "Lamp" and the first candidate is "Lamp
                                                ' Copy(1)". If that name exists, "Lamp Copy(2)" is
                                                ' tried next.
                                                ilocationCopy = InStr(dv2.HSName, " Copy(")
                                            Else
                                                ilocationCopy = InStr(dv2.HSName, " Copy")
                                            End If

                                            If ilocationCopy = 0 Then
                                                NewName = dv2.HSName & " Copy(" & i.ToString & ")"
                                            Else

                                                NewName = dv2.HSName.Substring(0, ilocationCopy - 1) & " Copy(" & i.ToString & ")"
                                            End If

                                            If Not DeviceExistsLocationName(dv2.HSLocation, dv2.HSLocation2, NewName) Then
                                                Exit Do
                                            End If
                                            ' Candidates run from Copy(1) to Copy(151). Once past
                                            ' 150, the loop ends and the last candidate is used
                                            ' whether or not it is free.
                                            If i > 150 Then
                                                Exit Do
                                            End If
                                            i = i + 1
                                        Loop

                                        dv2.HSName = NewName


                                        ' The copy is registered in the device list first. It is
                                        ' then saved, and an add config change event is raised for
                                        ' its new ref.
                                        DV_Request(DeviceList_Request.Add_New, dv2)
                                        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.Save, dv2, 0)
                                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv2.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Add, "Device Added")
                                        changed = True
                                        If (dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) = Enums.dvMISC.AUTO_VOICE_COMMAND Then
                                            speechUpdate = True
                                        End If
                                    Next
                                End SyncLock
                                If changed Then
                                    If speechUpdate Then gSpeech.CreateVoiceCommands()
                                End If
                            End If

                            'need to reset everything. /redraw the page
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' On Cancel, only the selection is cleared. Otherwise each checked device
                        ' is deleted, and root parents have their associated devices deleted
                        ' first. Voice commands are rebuilt afterwards if any deleted device had
                        ' automatic voice commands.
                        Case "PROCESS_DELETE"

                            If parts("Cancel") = "True" Then
                                checkedDevices.Clear()
                            Else

                                SyncLock checkedDevices.SyncRoot
                                    For Each sRef As String In checkedDevices
                                        If sRef Is Nothing Then Continue For

                                        dv = CType(DeviceListSync("K" & sRef), DeviceClass)
                                        If dv Is Nothing Then Continue For

                                        If (dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) = Enums.dvMISC.AUTO_VOICE_COMMAND Then
                                            speechUpdate = True
                                        End If

                                        If dv.HSRelationship = Enums.eRelationship.Parent_Root Then
                                            For Each id In dv.HSAssociatedDevices
                                                hsiface.DeleteDevice(Convert.ToInt32(id))
                                            Next
                                        End If
                                        hsiface.DeleteDevice(dv.HSRef)

                                        _num_devs_changed += 1
                                        changed = True
                                    Next
                                End SyncLock

                                If changed Then
                                    If speechUpdate Then gSpeech.CreateVoiceCommands()
                                End If

                                checkedDevices.Clear()
                            End If
                            pageCommands.Add("newpage", PAGE_NAME)

                        ' Turns on automatic voice commands for each checked device that lacks the
                        ' flag. Each changed device is logged, saved and reported with a config
                        ' change event.
                        Case "PROCESS_ENABLEV"

                            If parts("Cancel") <> "True" Then
                                SyncLock checkedDevices.SyncRoot
                                    For Each sRef As String In checkedDevices
                                        dv = CType(DeviceListSync("K" & sRef), DeviceClass)
                                        If dv Is Nothing Then Continue For
                                        If (dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) > 0 Then Continue For

                                        WriteMon("MultiDevice Enable Voice Control", "Device: " & DeviceName(dv, False, False, False) & " is enabled.", "", 0, "HomeSeer", 0, True, 0, 0)
                                        dv.Misc = dv.Misc Or Enums.dvMISC.AUTO_VOICE_COMMAND
                                        AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.Save, dv, 0)
                                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Modify, "Device Voice Enabled")
                                        changed = True
                                    Next
                                End SyncLock
                            End If
                            'need to reset everything. /redraw the page
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)


                        ' Clears the automatic voice command flag on each checked device that has
                        ' it, with the same logging, save and event.
                        Case "PROCESS_DISABLEV"

                            If parts("Cancel") <> "True" Then
                                SyncLock checkedDevices.SyncRoot
                                    For Each sRef As String In checkedDevices
                                        dv = CType(DeviceListSync("K" & sRef), DeviceClass)
                                        If dv Is Nothing Then Continue For
                                        If (dv.Misc And Enums.dvMISC.AUTO_VOICE_COMMAND) > 0 Then
                                            WriteMon("MultiDevice Disabe Voice Control", "Device: " & DeviceName(dv, False, False, False) & " is disable.", "", 0, "HomeSeer", 0, True, 0, 0)
                                            dv.Misc = dv.Misc And (Not Enums.dvMISC.AUTO_VOICE_COMMAND)
                                            AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.Save, dv, 0)
                                            SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, dv.HSRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Modify, "Device Voice Disabled")
                                        End If
                                        changed = True
                                    Next
                                End SyncLock
                            End If
                            'need to reset everything. /redraw the page
                            checkedDevices.Clear()
                            pageCommands.Add("newpage", PAGE_NAME)

                        Case "PROCESS_DVREF"
                            pageCommands.Add("popwarningmessage", "TBD")

                        ' Works through the queued devices to poll in slices of about one second.
                        ' pollBusy stops overlapping polling posts. Progress text is appended to
                        ' the "pollcontent" div, and the client timer is stopped once the queue is
                        ' empty.
                        Case "polling"
                            If Not pollBusy Then
                                pollBusy = True

                                Dim t As New Stopwatch
                                Dim device As DeviceClass
                                Dim sb2 As New StringBuilder
                                t.Start()
                                Do
                                    If pollDeviceCollection IsNot Nothing AndAlso pollDeviceCollection.Count > 0 Then
                                        ' Devices are dequeued and polled one at a time. The count
                                        ' shown is the number still queued after this one.
                                        device = CType(pollDeviceCollection.Dequeue, DeviceClass)
                                        If device IsNot Nothing Then
                                            sb2.Append("<br>" & vbCrLf & pollDeviceCollection.Count.ToString & " @ " & RM.GS("Polling") & " <b>" & DeviceName(device, False, False, False) & "</b>")
                                            sb2.Append(RM.GS("Stat") & gHSPI.PollPluginDevice(device) & ")")
                                        End If
                                        If pollDeviceCollection.Count < 1 Then
                                            sb2.Append("<br>Done<br>")
                                            pageCommands.Add("stoptimer", "")
                                            Exit Do
                                        End If
                                    Else
                                        pageCommands.Add("stoptimer", "")
                                        Exit Do
                                    End If
                                    ' The time is checked after each device. For example, with
                                    ' devices taking 400 ms each, three are polled before 1000 ms
                                    ' is exceeded, and the rest wait for the next timer post.
                                    If t.ElapsedMilliseconds > 1000 Then
                                        Exit Do
                                    End If
                                Loop
                                t.Stop()
                                propertySet.Add("pollcontent", "appenddiv=" & sb2.ToString)

                                pollBusy = False
                            End If

                        ' Passes the raw post data to the plugin whose name and instance match
                        ' case-insensitively. The plugin's answer decides whether to save,
                        ' navigate back, stop the timer or re-render its tab. An exception from
                        ' one plugin is logged, and the loop goes on to the next holder.
                        Case "pluginpost"

                            Dim plug As String = parts("plugin")
                            Dim instance As String = parts("instance")
                            If instance Is Nothing Then instance = ""

                            If IOobjs Is Nothing Then
                                GoTo PostDone
                            End If

                            For Each aPluginIO As AbstractPluginHolder In IOobjs.Values
                                If (Not aPluginIO Is Nothing) Then
                                    If (aPluginIO.PluginName.ToLower() = plug.ToLower()) And (aPluginIO.InstanceName.ToLower() = instance.ToLower()) Then

                                        Try

                                            ' dv is the device looked up from "ref" near the top,
                                            ' so the plugin receives that device object together
                                            ' with the user and rights.
                                            Select Case gHSPI.PluginConfigDevicePost(plug, instance, dv, usern, state.UserRights, Data)
                                                Case Enums.ConfigDevicePostReturn.DoneAndSave
                                                    SaveDevice(dv)
                                                    pageCommands.Add("stoptimer", "")
                                                    pageCommands.Add("newpage", backto)
                                                Case Enums.ConfigDevicePostReturn.DoneAndCancelAndStay
                                                    pageCommands.Add("stoptimer", "")
                                                Case Enums.ConfigDevicePostReturn.DoneAndCancel
                                                    pageCommands.Add("stoptimer", "")
                                                    pageCommands.Add("newpage", backto)
                                                ' The tab's div id is the plugin name with spaces
                                                ' changed to underscores, plus "_" and the instance
                                                ' if there is one. For example, plugin "My Plug"
                                                ' with instance "2" gives "My_Plug_2".
                                                Case Enums.ConfigDevicePostReturn.CallbackOnce

                                                    Dim id = ""
                                                    If (instance <> "") Then
                                                        id = plug.Replace(" ", "_") & "_" & instance.Replace(" ", "_")
                                                    Else
                                                        id = plug.Replace(" ", "_")
                                                    End If

                                                    Dim stm As String = gHSPI.GetPlugConfigDevice(aPluginIO.PluginName, aPluginIO.InstanceName, dv, usern, state.UserRights, False)

                                                    divToUpdate.Add(id, BuildPluginDeviceTab(stm, ref, aPluginIO.PluginName, aPluginIO.InstanceName))

                                                    pageCommands.Add("stoptimer", "")
                                                ' Uses the plugin-name-only id and an empty instance
                                                ' name. It then starts a run-once timer, so the
                                                ' client posts again and the plugin is called back.
                                                Case Enums.ConfigDevicePostReturn.CallbackTimer
                                                    Dim id = ""
                                                    id = plug.Replace(" ", "_")

                                                    Dim stm As String = gHSPI.GetPlugConfigDevice(aPluginIO.PluginName, aPluginIO.InstanceName, dv, usern, state.UserRights, False)

                                                    divToUpdate.Add(id, BuildPluginDeviceTab(stm, ref, aPluginIO.PluginName, ""))

                                                    pageCommands.Add("starttimerrunonce", "")
                                            End Select
                                        Catch ae
                                            WriteMon("Error", "Posting device config web page for plugin " & aPluginIO.PluginName & ": " & ae.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                        End Try

                                    End If
                                End If

                            Next

                            GoTo PostDone

                        ' Sent by the dialog opened from "but_new_category". The device is
                        ' assigned the category and the edit page is reloaded only when
                        ' AddCategoryByName's result converts to True.
                        Case "newcategory"

                            If parts("category") IsNot Nothing Then
                                Dim newcat = parts("category")
                                If newcat <> "" Then

                                    If CBool(gCategories.AddCategoryByName(parts("category"), "")) Then
                                        gCategories.AddCategoryToDevice(dv.HSRef, newcat)
                                        pageCommands.Add("newpage", "deviceutility?ref=" & dv.HSRef.ToString & "&edit=1")
                                    End If

                                End If
                            End If
                        ' Sent by the dialog from "but_new_location2". An empty name is ignored.
                        ' The drop list div is rebuilt either way, so the new name shows up in it.
                        Case "newlocation2"

                            Dim t1 As String = parts("location2")
                            If dv IsNot Nothing And t1 <> "" Then
                                dv.HSLocation2 = t1
                            End If
                            Dim s As String = location2DropListDiv(dv, usern)
                            divToUpdate.Add("location2droplist", s)

                        ' Unlike the second location, this sets HSLocation even when the posted
                        ' value is empty or missing.
                        Case "newlocation"

                            Dim t1 As String = parts("location")
                            If dv IsNot Nothing Then
                                dv.HSLocation = t1
                            End If
                            Dim s As String = locationDropListDiv(dv, usern)
                            divToUpdate.Add("locationdroplist", s)

                        ' Saves the device edit form. Text fields are copied only when their key
                        ' is present. Each option flag follows the same rule: "checked" sets it,
                        ' any other posted value clears it, and an absent key leaves it unchanged.
                        ' A post that carries a single field therefore changes only that field.
                        Case "edit_device"
                            ' Category and user selections are applied only when their ".close"
                            ' key is also present, that is, when the multiselect was closed. Each
                            ' one then reloads the edit page.
                            If parts("categoryselect") IsNot Nothing AndAlso parts("categoryselect.close") IsNot Nothing Then
                                Dim s As String() = parts("categoryselect").Split("|"c)
                                gCategories.RemoveAllCategoriesFromDevice(dv.HSRef)
                                For Each item As String In s
                                    gCategories.AddCategoryToDevice(dv.HSRef, item)
                                Next
                                pageCommands.Add("newpage", "deviceutility?ref=" & dv.HSRef.ToString & "&edit=1")
                            End If

                            If parts("userselect") IsNot Nothing AndAlso parts("userselect.close") IsNot Nothing Then
                                Dim usersel As String = parts("userselect")
                                dv.HSUserAccess = usersel
                                ' Follows the same rule as the bulk access action: when "Any"
                                ' appears among several entries, the access collapses to "Any".
                                If usersel.Contains("|") Then
                                    Dim s As String() = usersel.Split("|"c)
                                    For Each u As String In s
                                        If u <> "" Then
                                            If u = "Any" Then
                                                'access given to Any user so we do not need to check any
                                                'other users.
                                                dv.HSUserAccess = "Any"
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                                pageCommands.Add("newpage", "deviceutility?ref=" & dv.HSRef.ToString & "&edit=1")
                            End If

                            If parts("devname") IsNot Nothing Then dv.HSName = parts("devname")
                            If parts("location2") IsNot Nothing Then dv.HSLocation2 = parts("location2")
                            If parts("location") IsNot Nothing Then dv.HSLocation = parts("location")
                            If parts("voice_command_text") IsNot Nothing Then dv.HSVoiceCommand = parts("voice_command_text")

                            If parts("dvmisc_statusonly") IsNot Nothing Then
                                If parts("dvmisc_statusonly") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.STATUS_ONLY)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.STATUS_ONLY)
                                End If
                            End If
                            ' The dimmable option maps straight onto HSCan_Dim instead of a Misc
                            ' bit. Any value other than "checked" sets it to False.
                            If parts("dvmisc_dimmable") IsNot Nothing Then dv.HSCan_Dim = (parts("dvmisc_dimmable") = "checked")
                            If parts("hide_device") IsNot Nothing Then
                                If parts("hide_device") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.HIDDEN)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.HIDDEN)
                                End If
                            End If
                            If parts("hide_device_mobile") IsNot Nothing Then
                                If parts("hide_device_mobile") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.HIDE_IN_MOBILE)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.HIDE_IN_MOBILE)
                                End If
                            End If
                            If parts("no_logging") IsNot Nothing Then
                                If parts("no_logging") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.NO_LOG)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.NO_LOG)
                                End If
                            End If

                            If parts("voice_command") IsNot Nothing Then
                                If parts("voice_command") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.AUTO_VOICE_COMMAND)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.AUTO_VOICE_COMMAND)
                                End If
                            End If
                            If parts("is_light") IsNot Nothing Then
                                If parts("is_light") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.IS_LIGHT)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.IS_LIGHT)
                                End If
                            End If
                            If parts("voice_confirm") IsNot Nothing Then
                                If parts("voice_confirm") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.VOICE_COMMAND_CONFIRM)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.VOICE_COMMAND_CONFIRM)
                                End If
                            End If
                            If parts("include_pf") IsNot Nothing Then
                                If parts("include_pf") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.INCLUDE_POWERFAIL)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.INCLUDE_POWERFAIL)
                                End If
                            End If
                            If parts("use_popup") IsNot Nothing Then
                                If parts("use_popup") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.CONTROL_POPUP)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.CONTROL_POPUP)
                                End If
                            End If
                            If parts("no_lastchange_update") IsNot Nothing Then
                                If parts("no_lastchange_update") = "checked" Then
                                    dv.dvMISC_Set(Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE)
                                Else
                                    dv.dvMISC_Clear(Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE)
                                End If
                            End If

                            ' The device is saved before the button-specific handling, except when
                            ' the delete button raised the post.
                            If parts1 <> "devdelete" Then SaveDevice(dv)

                            ' The edit page buttons are distinguished by the posting control's id.
                            ' A button post runs the field handling above first, so pending edits
                            ' are saved before its dialog or navigation.
                            Select Case parts1

                                Case "deveditdeviceimagelarge"

                                    Dim npath As String = ""
                                    Dim npath2 As String = ""
                                    Dim form_dev As String = ""
                                    Dim form_params As New clsKeyValueCollection

                                    ' These parameters are sent back by the file dialog. That is
                                    ' what makes its reply arrive as action
                                    ' "setdeviceimagepathlarge" for the same ref.
                                    form_params.Add("action", "setdeviceimagepathlarge")
                                    form_params.Add("ref", parts("ref"))

                                    GetDeviceImagePaths(dv, npath, npath2, False, False)

                                    BuildAndShowFileSelectionDialogStatusGraphics(npath, "textinputdialog", PAGE_NAME, form_params, "64", "64", False)
                                    ' Leaves early, so the address and code handling and the
                                    ' second save below do not run for this button. The small
                                    ' image button has no such jump.
                                    GoTo PostDone

                                Case "deveditdeviceimagesmall"

                                    Dim npath As String = ""
                                    Dim npath2 As String = ""
                                    Dim form_dev As String = ""
                                    Dim form_params As New clsKeyValueCollection

                                    form_params.Add("action", "setdeviceimagepathsmall")
                                    form_params.Add("ref", parts("ref"))
                                    GetDeviceImagePaths(dv, npath, npath2, False, False)

                                    BuildAndShowFileSelectionDialogStatusGraphics(npath2, "textinputdialog", PAGE_NAME, form_params, "64", "64", False)


                                Case "deveditstatusgraphics"
                                    If Not dv Is Nothing Then
                                        pageCommands.Add("newpage", "editstatusvalue?dvref=" & dv.HSRef.ToString)
                                    End If


                                Case "devdelete"
                                    Dim sb3 As StringBuilder
                                    If Not dv Is Nothing Then
                                        ' A device with a non-empty HSInterface is not deleted at
                                        ' once. A confirmation dialog is shown instead, which
                                        ' posts "dev_delete_confirmed" with this ref. Devices
                                        ' without an interface are deleted and the list is
                                        ' reloaded.
                                        If dv.HSInterface <> "" Then
                                            sb3 = New StringBuilder
                                            sb3.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                            sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Delete device", "Ok", -1, -1, False, False, False))
                                            sb3.Append("<input  name='action' value='dev_delete_confirmed' type='hidden'>")
                                            sb3.Append("<input  name='ref' value='" & ref & "' type='hidden'>")
                                            sb3.Append("You are about to delete a device owned by a plug-in,<br>the plug-in may have its own interface to delete its devices.<br>If you are sure that it is safe to manually delete this device,<br>click OK.")
                                            sb3.Append(FormEnd())
                                            divToUpdate.Add("dyndialog", sb3.ToString)
                                            pageCommands.Add("opendialog", "dyndialog")
                                        Else
                                            hsiface.DeleteDevice(dv.HSRef)
                                            pageCommands.Add("newpage", PAGE_NAME)
                                        End If

                                    End If

                                ' Deletes the device being edited and returns to backto.
                                Case "devcancel"
                                    hsiface.DeleteDevice(dv.HSRef)
                                    pageCommands.Add("newpage", backto)


                                Case "devdone", "devdoneadvanced", "devdonestatusgraphics"
                                    pageCommands.Add("newpage", backto)

                                ' Builds a one-field dialog whose hidden action "newcategory" and
                                ' ref make its Submit arrive in the "newcategory" case above.
                                Case "but_new_category"
                                    Dim sb2 As New StringBuilder
                                    sb2.Append(FormStart("newcategory", "controlform", "post", ""))
                                    sb2.Append("<input name='action' value='newcategory' type='hidden'>")
                                    sb2.Append("<input name='ref' value='" & parts("ref") & "' type='hidden'>")
                                    sb2.Append(FormTextBox("Category:", "category", "", 40))
                                    sb2.Append(clsJQuery.AddDialog("textinputdialog", "", 0, True, PAGE_NAME, "", "New Category", "Submit", -1, -1, False, False, False))
                                    sb2.Append(FormEnd())
                                    divToUpdate.Add("textinputdialog", sb2.ToString)
                                    pageCommands.Add("opendialog", "textinputdialog")

                                ' Its Submit is handled by the "newlocation2" case, which fills
                                ' the "location2" field.
                                Case "but_new_location2"
                                    Dim sb2 As New StringBuilder
                                    sb2.Append(FormStart("newlocation2", "controlform", "post", ""))
                                    sb2.Append("<input name='action' value='newlocation2' type='hidden'>")
                                    sb2.Append("<input name='ref' value='" & parts("ref") & "' type='hidden'>")
                                    sb2.Append(FormTextBox(gLocLabel2 & ":", "location2", "", 40))
                                    sb2.Append(clsJQuery.AddDialog("textinputdialog", "", 0, True, PAGE_NAME, "", "Set Location", "Submit", -1, -1, False, False, False))
                                    sb2.Append(FormEnd())
                                    divToUpdate.Add("textinputdialog", sb2.ToString)
                                    pageCommands.Add("opendialog", "textinputdialog")

                                ' Its Submit is handled by the "newlocation" case, which fills the
                                ' "location" field.
                                Case "but_new_location"
                                    Dim sb2 As New StringBuilder
                                    sb2.Append(FormStart("newlocation", "controlform", "post", ""))
                                    sb2.Append("<input name='action' value='newlocation' type='hidden'>")
                                    sb2.Append("<input name='ref' value='" & parts("ref") & "' type='hidden'>")
                                    sb2.Append(FormTextBox(gLocLabel & ":", "location", "", 40))
                                    sb2.Append(clsJQuery.AddDialog("textinputdialog", "", 0, True, PAGE_NAME, "", "Set Location", "Submit", -1, -1, False, False, False))
                                    sb2.Append(FormEnd())
                                    divToUpdate.Add("textinputdialog", sb2.ToString)
                                    pageCommands.Add("opendialog", "textinputdialog")

                            End Select

                            Dim hc_drop As String = ""
                            Dim uc_drop As String = ""

                            Try
                                hc_drop = parts("hc_drop")
                                uc_drop = parts("uc_drop")
                            Catch ae
                                hc_drop = ""
                                uc_drop = ""
                            End Try

                            If hc_drop Is Nothing Then hc_drop = ""
                            If uc_drop Is Nothing Then uc_drop = ""

                            ' The code is cleared unless both parts are non-blank. If both are
                            ' given but the second part is not numeric, the code is left
                            ' unchanged. For example, "a" and " 5" give "A5".
                            If String.IsNullOrEmpty(hc_drop.Trim) Or String.IsNullOrEmpty(uc_drop.Trim) Then
                                dv.HSCode = ""
                            Else
                                If IsNumeric(uc_drop.Trim) Then
                                    dv.HSCode = hc_drop.ToUpper & uc_drop.Trim
                                End If
                            End If

                            Dim addr As String = dv.HSmvarAddress
                            If addr Is Nothing Then addr = ""
                            Dim dvAddr As String = ""
                            Try
                                ' The address key is searched for among all keys, ignoring case
                                ' and surrounding spaces. When found, its value replaces
                                ' HSAddress, with a missing value stored as "". Errors in the
                                ' search are swallowed.
                                For Each dvAddr In parts.AllKeys
                                    If dvAddr Is Nothing Then
                                        Continue For
                                    Else

                                        If dvAddr.Trim.ToLower = "dvaddress" Then
                                            dvAddr = parts("dvaddress")
                                            If dvAddr Is Nothing Then dvAddr = ""
                                            dv.HSAddress = dvAddr
                                        End If
                                    End If
                                Next
                            Catch ae
                            End Try
                            ' Second save, which takes in the code and address set just above. It
                            ' is skipped for delete posts.
                            If Not parts1 = "devdelete" Then SaveDevice(dv)

                    End Select

                    'first, lets check for a change in which devices
                    'are being operated upon:
                    If parts.Count > 0 Then
                        ' Keeps checkedDevices in line with the row checkboxes. Keys start with
                        ' "chkop". Substring(6) drops that prefix plus one more character, and
                        ' "_action" is removed, so "chkop_42_action" becomes "42".
                        For idx = 0 To parts.Count - 1
                            Try
                                name = parts.GetKey(idx)
                                If name Is Nothing Then Continue For
                                value = parts.Item(name).Trim
                                If name.StartsWith("chkop") Then

                                    Dim devref As String = name.Substring(6)
                                    devref = devref.Replace("_action", "")


                                    ' A newly checked ref is added only once, and the bulk actions
                                    ' control is enabled.
                                    If value = "checked" Then
                                        If Not checkedDevices.Contains(devref) Then
                                            checkedDevices.Add(devref)
                                            propertySet.Add("devactions", "removeattr=disabled")

                                        End If
                                    Else
                                        ' Any value other than "checked" unchecks the ref. When
                                        ' none remain checked, the actions control is disabled and
                                        ' the select-all box is cleared.
                                        checkedDevices.Remove(devref)
                                        If checkedDevices.Count = 0 Then
                                            propertySet.Add("devactions", "addattr=disabled=disabled")
                                            propertySet.Add("checkselect", "propclass=checked=false")
                                        End If
                                    End If
                                End If

                            Catch ex As Exception

                            End Try
                        Next
                    End If

                    ' The select-all box first clears the selection. When it is checked, the
                    ' selection is refilled with every ref tracked for the current view, so
                    ' without view data it stays empty.
                    If parts("checkall") IsNot Nothing Then
                        checkedDevices.Clear()
                        If parts("checkall") = "checked" Then
                            propertySet.Add("checkselect", "propclass=checked=true")
                            propertySet.Add("devactions", "removeattr=disabled")
                            If sViewDataKey IsNot Nothing Then
                                If sViewDataKey.VDDCount > 0 Then
                                    For idx = 0 To sViewDataKey.VDDCount - 1
                                        DState = sViewDataKey.VDDGetByIndex(idx)
                                        If DState.Ref < 1 Then Continue For
                                        checkedDevices.Add(DState.Ref.ToString)
                                    Next
                                End If
                            End If
                        Else
                            propertySet.Add("checkselect", "propclass=checked=false")
                            propertySet.Add("devactions", "addattr=disabled=disabled")
                        End If
                    End If

                    'Now process any action that has taken place on devices.
                    If Not parts1 Is Nothing Then
                        Select Case parts1

                            ' The value is "deviceRef|linkedRef". For example, "42|17" links
                            ' device 42 to device 17. A malformed value or an unknown device is
                            ' ignored.
                            Case "linked_device"

                                Try

                                    Dim res As String = parts("linked_device")


                                    dv = GetDeviceByRef(CInt(res.Split("|"c)(0)))
                                    dv.HSLinkedDevice = Convert.ToInt32(res.Split("|"c)(1))

                                Catch ex As Exception

                                End Try

                            ' The selected drop list value itself is used as the page to navigate
                            ' to.
                            Case "set_location"
                                pageCommands.Add("newpage", parts("set_location"))

                            Case "set_location2"
                                pageCommands.Add("newpage", parts("set_location2"))

                            Case "add_virtual_device"
                                pageCommands.Add("newpage", "/deviceutility?edit=1")
                                GoTo PostDone

                            Case "wide_screen_on"
                                gWideScreen = True
                                pageCommands.Add("newpage", "/deviceutility")

                            Case "wide_screen_off"
                                gWideScreen = False
                                pageCommands.Add("newpage", "/deviceutility")

                            Case "show_all"
                                pageCommands.Add("newpage", "/deviceutility?hidemarked=no")

                            Case "hide_marked"
                                pageCommands.Add("newpage", "/deviceutility?hidemarked=yes")

                            Case "poll_devices"

                                pageCommands.Add("newpage", "/deviceutility?polldevices=yes")


                            Case "group_physical"

                                ' The grouping preference is toggled, stored in the settings, and
                                ' the list is reloaded so that it takes effect.
                                groupPhysical = Not groupPhysical
                                SaveConfigSetting("HomeSeer", "Settings", "groupPhysical", groupPhysical.ToString, False, "")
                                pageCommands.Add("newpage", "/deviceutility")

                            ' Builds the confirmation or input dialog for the chosen bulk action.
                            ' Each dialog's hidden "action" names the PROCESS_ case that runs on
                            ' Submit. Its field names, such as "categorydisplay",
                            ' "multiuseraccess" and "dl_location" with "txt_location", are the
                            ' keys that case reads.
                            Case "devactions"
                                Dim sb3 As New StringBuilder
                                Select Case parts("devactions")
                                    Case "CATEGORY"

                                        sb3.Append(FormStart("devactionsdialog", "controlform", "post", ""))

                                        ' Every known category is offered, and none are
                                        ' preselected. On Submit, the selection therefore replaces
                                        ' each device's categories rather than adding to them.
                                        Dim jdl As New clsJQuery.jqMultiSelect("categorydisplay", PAGE_NAME, False)
                                        jdl.width = 200
                                        jdl.label = "Select Category(s)"

                                        Dim s() As String = gCategories.GetAllCategories
                                        If s IsNot Nothing Then
                                            For Each item As String In s
                                                If item IsNot Nothing Then jdl.AddItem(item, item, False)
                                            Next
                                        End If

                                        sb3.Append(jdl.Build)

                                        sb3.Append("<input  name='action' value='PROCESS_CATEGORY' type='hidden'>")

                                        sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Change Category", "Submit", -1, -1, True, True, False))


                                        sb3.Append(FormEnd())

                                        divToUpdate.Add("dyndialog", sb3.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")


                                    Case "ACCESS"

                                        sb3.Append(FormStart("devactionsdialog", "controlform", "post", ""))

                                        Dim jdl As New clsJQuery.jqMultiSelect("multiuseraccess", PAGE_NAME, False)
                                        jdl.label = "Select User(s)"
                                        jdl.AddItem("Any", "Any", False)
                                        Dim i As IDictionaryEnumerator = UserList.GetEnumerator

                                        While i.MoveNext
                                            Dim de As DictionaryEntry = CType(i.Current, DictionaryEntry)
                                            Dim user As Scheduler.Users = CType(de.Value, Scheduler.Users)

                                            ' Users with admin rights are left out of the list.
                                            ' "Any" is always offered first.
                                            If (user.Rights And USER_RIGHTS_ADMIN) = USER_RIGHTS_ADMIN Then Continue While
                                            jdl.AddItem(user.username, user.username, False)
                                        End While

                                        sb3.Append(jdl.Build)

                                        sb3.Append("<input  name='action' value='PROCESS_ACCESS' type='hidden'>")

                                        sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Change User Access", "Submit", -1, -1, True, True, False))


                                        sb3.Append(FormEnd())

                                        divToUpdate.Add("dyndialog", sb3.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "MOVE"

                                        sb3.Append(FormStart("devactionsdialog", "controlform", "post", ""))

                                        sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Change " & gLocLabel & " for " & checkedDevices.Count.ToString & " device(s)", "Submit", -1, -1, True, True, False))

                                        sb3.Append("<input  name='action' value='PROCESS_MOVE' type='hidden'>")

                                        sb3.Append("Select an existing " & gLocLabel & " or enter a new " & gLocLabel & ":<br><br>")

                                        Dim jdl As New clsJQuery.jqDropList("dl_location", PAGE_NAME, False)

                                        Dim s As String

                                        Dim locList As New SortedList
                                        Dim loc2List As New SortedList
                                        Dim loc3List As New SortedList

                                        ' SetLocationsList fills all three lists. This dialog uses
                                        ' only the first-level one and leaves out its "all" entry,
                                        ' ignoring case.
                                        SetLocationsList(locList, loc2List, loc3List, usern, True)

                                        Dim i As IDictionaryEnumerator = locList.GetEnumerator

                                        While i.MoveNext
                                            Dim de As DictionaryEntry = CType(i.Current, DictionaryEntry)
                                            s = CStr(de.Value)
                                            If s.ToLower <> "all" Then
                                                jdl.AddItem(s, CStr(de.Value), False)
                                            End If
                                        End While

                                        sb3.Append(jdl.Build)

                                        sb3.Append(FormTextBox("", "txt_location", "", 40))
                                        sb3.Append(FormEnd())

                                        divToUpdate.Add("dyndialog", sb3.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "MOVE2"
                                        sb3.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Change " & gLocLabel2 & " for " & checkedDevices.Count.ToString & " device(s)", "Submit", -1, -1, True, True, False))
                                        sb3.Append("<input  name='action' value='PROCESS_MOVE2' type='hidden'>")
                                        sb3.Append("Select an existing " & gLocLabel2 & " or enter a new " & gLocLabel2 & ":<br><br>")
                                        Dim jdl As New clsJQuery.jqDropList("dl_location2", PAGE_NAME, False)


                                        Dim locList As New SortedList
                                        Dim loc2List As New SortedList
                                        Dim loc3List As New SortedList

                                        SetLocationsList(locList, loc2List, loc3List, usern, True)

                                        ' The second-level list is offered in full, with no "all"
                                        ' filtering.
                                        Dim i As IDictionaryEnumerator = loc2List.GetEnumerator
                                        Dim de As DictionaryEntry

                                        While i.MoveNext
                                            de = CType(i.Current, DictionaryEntry)
                                            jdl.AddItem(CStr(de.Value), CStr(de.Value), False)
                                        End While
                                        sb3.Append(jdl.Build)
                                        sb3.Append(FormTextBox("", "txt_location2", "", 40))

                                        sb3.Append(FormEnd())
                                        divToUpdate.Add("dyndialog", sb3.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "HIDE"
                                        sb3.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Hide selected device(s)", "Ok", -1, -1, False, True, False))
                                        sb3.Append("<input  name='action' value='PROCESS_HIDE' type='hidden'>")
                                        sb3.Append("Click Ok to mark all selected devices as hidden.")
                                        sb3.Append(FormEnd())
                                        divToUpdate.Add("dyndialog", sb3.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "HIDE_MOBILE"
                                        sb3.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Hide selected device(s) from mobile", "Ok", -1, -1, False, True, False))
                                        sb3.Append("<input  name='action' value='PROCESS_HIDE_MOBILE' type='hidden'>")
                                        sb3.Append("Click Ok to hide all selected devices from mobile views.")
                                        sb3.Append(FormEnd())
                                        divToUpdate.Add("dyndialog", sb3.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "UNHIDE"
                                        sb3.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "UnHide selected device(s)", "Ok", -1, -1, False, True, False))
                                        sb3.Append("<input  name='action' value='PROCESS_UNHIDE' type='hidden'>")
                                        sb3.Append("Click Ok to unmark all selected devices as hidden.")
                                        sb3.Append(FormEnd())
                                        divToUpdate.Add("dyndialog", sb3.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "UNHIDE_MOBILE"
                                        sb3.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "UnHide selected device(s) from Mobile", "Ok", -1, -1, False, True, False))
                                        sb3.Append("<input  name='action' value='PROCESS_UNHIDE_MOBILE' type='hidden'>")
                                        sb3.Append("Click Ok to show all selected devices in mobile views.")
                                        sb3.Append(FormEnd())
                                        divToUpdate.Add("dyndialog", sb3.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "COPY"

                                        sb3.Append(FormStart("devactionsdialog", "controlform", "post", ""))

                                        sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Copy " & checkedDevices.Count.ToString & " device(s)", "Submit", -1, -1, False, True, False))

                                        sb3.Append("<input  name='action' value='PROCESS_COPY' type='hidden'>")

                                        sb3.Append("Select an existing location to copy to or enter a new location:<br><br>")

                                        Dim jdl As New clsJQuery.jqDropList("dl_location", PAGE_NAME, False)
                                        Dim s As String

                                        Dim locList As New SortedList
                                        Dim loc2List As New SortedList
                                        Dim loc3List As New SortedList

                                        SetLocationsList(locList, loc2List, loc3List, usern, True)

                                        ' The same first-level location list as the move dialog,
                                        ' used here as the destination for the copies.
                                        Dim i As IDictionaryEnumerator = locList.GetEnumerator

                                        While i.MoveNext
                                            Dim de As DictionaryEntry = CType(i.Current, DictionaryEntry)
                                            s = CStr(de.Value)
                                            If s.ToLower <> "all" Then
                                                jdl.AddItem(s, CStr(de.Value), False)
                                            End If

                                        End While

                                        sb3.Append(jdl.Build)

                                        sb3.Append(FormTextBox("", "txt_location", "", 40))
                                        sb3.Append(FormEnd())
                                        divToUpdate.Add("dyndialog", sb3.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "DELETE"
                                        sb3.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Delete selected device(s)", "Ok", -1, -1, False, True, False))
                                        sb3.Append("<input  name='action' value='PROCESS_DELETE' type='hidden'>")
                                        sb3.Append("Click Ok to delete all selected devices.")
                                        sb3.Append(FormEnd())
                                        divToUpdate.Add("dyndialog", sb3.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "DVREF"
                                        sb3.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "View event references", "Ok", -1, -1, False, True, False))
                                        sb3.Append("<input  name='action' value='PROCESS_DVREF' type='hidden'>")
                                        sb3.Append("Click Ok to view events that reference the selected devices.")
                                        sb3.Append(FormEnd())
                                        divToUpdate.Add("dyndialog", sb3.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "ENABLEV"
                                        sb3.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Enable selected device(s) for voice control", "Ok", -1, -1, False, True, False))
                                        sb3.Append("<input  name='action' value='PROCESS_ENABLEV' type='hidden'>")
                                        sb3.Append("Click Ok to enable all selected devices as controllable by voice.")
                                        sb3.Append(FormEnd())
                                        divToUpdate.Add("dyndialog", sb3.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                    Case "DISABLEV"
                                        sb3.Append(FormStart("devactionsdialog", "controlform", "post", ""))
                                        sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Disable selected device(s) for voice control", "Ok", -1, -1, False, True, False))
                                        sb3.Append("<input  name='action' value='PROCESS_DISABLEV' type='hidden'>")
                                        sb3.Append("Click Ok to disable all selected devices are being controllable by voice.")
                                        sb3.Append(FormEnd())
                                        divToUpdate.Add("dyndialog", sb3.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")

                                End Select
                                GoTo PostDone

                            Case Else

                                ' A "note_<ref>" control opens the note editor, for example
                                ' "note_42" for device 42. The dialog posts back action "editnote"
                                ' with the ref and the edited text.
                                If parts1.StartsWith("note_") Then
                                    Dim sb3 As New StringBuilder


                                    ref = CInt(parts1.Substring(5))
                                    dv = CType(DeviceListSync("K" & ref), DeviceClass)
                                    If dv IsNot Nothing Then
                                        sb3.Append(FormStart("devicenote", "controlform", "post", ""))
                                        sb3.Append("<input name='ref' value='" & ref.ToString & "' type='hidden'>")
                                        sb3.Append("<input name='action' value='editnote' type='hidden'>")
                                        sb3.Append(FormTextArea("", "notetext", dv.HSUserNote, 8, 40, False))
                                        sb3.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PAGE_NAME, "", "Edit Note", "Submit", -1, -1, False, False, False))

                                        sb3.Append(FormEnd())

                                        divToUpdate.Add("dyndialog", sb3.ToString)
                                        pageCommands.Add("opendialog", "dyndialog")
                                    End If


                                End If

                        End Select


                    End If

                End If

                ' Runs for every post that reaches here. Posts that jump to PostDone, or that
                ' return early, skip it.
                postBackProcStatusGraphics(state, Data)
' Target of every GoTo PostDone. Those posts skip the status graphics handling but still release
' the busy flag.
PostDone:
                PostBusy = False
            Catch ex As Exception
                ' Any unhandled error releases the busy flag so later posts are not blocked, and
                ' the message is written to the log.
                PostBusy = False
                WriteMon("Error", "In device utility postback: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            End Try

            ' The queued updates, commands and property changes are handed back through the base
            ' class result.
            Return MyBase.postBackProc(state, Data)

        End Function


    End Class

End Namespace
