' Builds the HTML for a device's edit form: name, image, categories, voice command, locations,
' code, address, option flags, user access, notes, linked device and the closing buttons.
' DeviceConfig writes everything into one StringBuilder as a single table inside a form that posts
' a hidden ref and action "edit_device", so every control posted back is tied to the device's
' reference. Most controls come from the Scheduler jQuery wrapper classes tied to PAGE_NAME. Each
' option flag row goes through AddCheckBoxRow. Location rows are built in their own builders so
' they can be added in either order.
Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.clsJQuery

Namespace SyvoNia
Partial Public Class DeviceUtilityPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder


    ''' <summary>
    ''' Returns the finished form markup as a string. When newdev is True the form ends with a
    ''' Cancel Add button, otherwise with Delete. The user argument is only passed on to the
    ''' location drop list builders.
    ''' </summary>
    Private Function DeviceConfig(ByVal dv As DeviceClass, ByVal newdev As Boolean, ByVal user As String) As String

        Dim configcode As New StringBuilder

        Dim itxt As String = ""

        configcode.Append(FormStart("mod_device", "ModDevice", "Post"))
        ' The device reference travels as a hidden field, so the post handler can tell which
        ' device the edited values belong to.
        configcode.Append("<input name='ref' value='" & dv.HSRef.ToString & "' type='hidden'>")
        configcode.Append("<input name='action' value='edit_device' type='hidden'>")
        configcode.Append(HTML_StartTable(0, 0))
        configcode.Append(HTML_StartRow())

        configcode.Append(HTML_StartCell("tablecell"))
        configcode.Append("Device Name:")
        configcode.Append("</td>")

        configcode.Append(HTML_StartCell("tablecell"))
        Dim dname As New jqTextBox("devname", "text", dv.HSName, PAGE_NAME, 32, True)
        dname.dialogCaption = "Enter device Name"
        dname.editable = False
        configcode.Append(dname.Build)
        configcode.Append("</td>")

        ' The image cell has a row span of 19, so it runs down beside the rows that follow it.
        configcode.Append(HTML_StartCell("tablecelldevice", 1, HTML_Align.left, False, 0, "width:600px; text-align:center;", HTML_VertAlign.top, 19))

        Dim path As String            'Full path for large image
        Dim rel_path As String        'Relative path for large image
        Dim rel_path_small As String  'Relative path for small image
        path = ""
        rel_path = ""
        rel_path_small = ""

        'Get the device image path
        GetDeviceImagePaths(dv, path, rel_path, False, False)

        'If the image file exists, display it
        If IO.File.Exists(path) Then
            ' The img src is the full file path with the html folder prefix removed, so the
            ' browser gets a path relative to the web root. It is HTML encoded before it goes into
            ' the attribute.
            configcode.Append("<img src='" & System.Net.WebUtility.HtmlEncode(path.Replace(FixPath(gExePath & "\html"), "")) & "' alt='' style='max-width:300px;max-height:300px'></img>" & vbNewLine)
            ' The extra link is shown only when either the large or the small image name refers to
            ' the image store.
            If (dv.HSImageLarge.ToLower.Contains("store.homeseer.com") = True) Or (dv.HSImage.ToLower.Contains("store.homeseer.com") = True) Then
                configcode.Append("<br><a href='http://store.homeseer.com' target='_blank'>Get more of these...</a>")
            End If
        End If

        configcode.Append("</td>")

        'Category Edit Row'

        configcode.Append("</tr>" & vbNewLine)

        configcode.Append(HTML_StartRow())

        configcode.Append(HTML_StartCell("tablecell", 1, HTML_Align.right))
        configcode.Append("Category:")
        configcode.Append("</td>")

        configcode.Append(HTML_StartCell("tablecell", 1, HTML_Align.right))

        Dim mselect As New jqMultiSelect("categoryselect", PAGE_NAME, True)
        mselect.label = "Manage Categories"
        mselect.width = 150

        ' All categories fill the multi-select, and the device's own categories are both
        ' preselected and listed as text under it.
        Dim allcats() As String = gCategories.GetAllCategories
        Dim catsfordevice() As String = gCategories.GetCategoriesForDevice(dv.HSRef)
        ' A null result becomes a one-element array holding Nothing. Contains never matches a
        ' non-null category against it, so no category is preselected.
        If catsfordevice Is Nothing Then ReDim catsfordevice(0)
        Dim currentcat As String = ""

        Dim isselected As Boolean

        If allcats IsNot Nothing And catsfordevice IsNot Nothing Then
            For Each c As String In allcats
                If c IsNot Nothing Then

                    'Check if this cat is assigned to the device
                    isselected = False
                    ' currentcat grows as an HTML-encoded list joined with "<br>". For categories
                    ' "Lights" and "Kitchen" it becomes "Lights<br>Kitchen".
                    If catsfordevice.Contains(c) Then
                        isselected = True
                        If currentcat <> "" Then
                            currentcat = currentcat & "<br>" & System.Net.WebUtility.HtmlEncode(c)
                        Else
                            currentcat = System.Net.WebUtility.HtmlEncode(c)
                        End If

                    End If

                    ' Every non-null category is added, whether assigned or not, with the selected
                    ' state worked out above.
                    mselect.AddItem(c, c, isselected)

                End If
            Next
        End If
        configcode.Append(mselect.Build)

        Dim new_category_button As New jqButton("but_new_category", "New", PAGE_NAME, True)
        configcode.Append(new_category_button.Build)

        configcode.Append("<br>" & vbNewLine)

        configcode.Append(currentcat)

        configcode.Append("</td>")


        ' This row is opened without closing the category row first. The category row never gets
        ' its own closing tag.
        configcode.Append(HTML_StartRow())

        configcode.Append(HTML_StartCell("tablecell", 1, HTML_Align.left))
        configcode.Append("Voice Command:")
        configcode.Append("</td>")

        configcode.Append(HTML_StartCell("tablecell", 1, HTML_Align.left))

        Dim voice_command_text As New jqTextBox("voice_command_text", "text", dv.HSVoiceCommand, PAGE_NAME, 32, True)
        voice_command_text.dialogCaption = "Voice command overrides device name for Alexa, Google Home, and other voice recognition input"
        voice_command_text.editable = False
        configcode.Append(voice_command_text.Build)
        configcode.Append("</td>")

        configcode.Append("</tr>" & vbNewLine)

        'Location stuff.  This changed a bit with multiple locations
        'Ugly code so we can re-order

        Dim location2_builder, location_builder As New StringBuilder

        'Do we display 2 locations?
        If bUseLocation2 = True Then

            'Location2
            location2_builder.Append(HTML_StartRow)

            ' The label cell uses the gLocLabel2 caption, so the row heading follows the
            ' configured name for the second location level.
            location2_builder.Append(HTML_StartCell("tablecell", 1, HTML_Align.left, True))
            location2_builder.Append(gLocLabel2 & ":")
            location2_builder.Append("</td>")

            location2_builder.Append(HTML_StartCell("tablecell", 1, HTML_Align.left))

            'Add location2 drop list/New Location2 button to a div
            location2_builder.Append("<span id='location2droplist'>" & vbNewLine)
            ' The drop list sits inside a span with a fixed id, so the page can swap in a new list
            ' after a location is added without rebuilding the form.
            location2_builder.Append(Me.location2DropListDiv(dv, user))
            location2_builder.Append("</span>" & vbNewLine)

            Dim new_location_button2 As New jqButton("but_new_location2", "New " & gLocLabel2, PAGE_NAME, True)
            location2_builder.Append(new_location_button2.Build)

            location2_builder.Append("</td>")

            location2_builder.Append("</tr>" & vbNewLine)

        End If

        'Location
        location_builder.Append(HTML_StartRow)

        location_builder.Append(HTML_StartCell("tablecell", 1, HTML_Align.left, True))
        location_builder.Append(gLocLabel & ":")
        location_builder.Append("</td>")

        location_builder.Append(HTML_StartCell("tablecell", 1, HTML_Align.left))

        'Add location drop list/New Location button to a div
        location_builder.Append("<span id='locationdroplist'>" & vbNewLine)
        ' Same span pattern as the second location, with id locationdroplist.
        location_builder.Append(Me.locationDropListDiv(dv, user))
        location_builder.Append("</span>" & vbNewLine)

        Dim new_location_button As New jqButton("but_new_location", "New " & gLocLabel, PAGE_NAME, True)
        location_builder.Append(new_location_button.Build)

        location_builder.Append("</td>")

        location_builder.Append("</tr>" & vbNewLine)

        'Put the HTML for our location and location2 together
        If bLocationFirst = True Then
            ' bLocationFirst decides which location row comes first. When bUseLocation2 is False,
            ' location2_builder stays empty, so only the main location row appears.
            configcode.Append(location_builder.ToString)
            configcode.Append(location2_builder.ToString)
        Else
            configcode.Append(location2_builder.ToString)
            configcode.Append(location_builder.ToString)
        End If

        Dim codesoverlay As New jqOverlay("codeoverlay", PAGE_NAME, , "events_overlay")

        codesoverlay.toolTip = "This will display the codes available in the system."
        codesoverlay.label = "Display Available Codes"
        codesoverlay.overlayHTML = "<div><br>" & vbNewLine & "<br>" & vbNewLine & AddNBSP(10) & "This is Overlay HTML" & DivEnd()

        Dim codes_available(,) As Boolean

        ' CodesAvailable returns a two-dimensional Boolean grid, and CodesAvailableFormat turns it
        ' into the overlay body. This replaces the placeholder overlay HTML set just above.
        codes_available = CodesAvailable()

        codesoverlay.overlayHTML = CodesAvailableFormat(codes_available)

        'Code entry

        Dim findnext As Integer
        Dim found As Boolean
        Dim hc As String = ""
        Dim uc As Integer = 0

        Dim no_code As Boolean = False

        'Deal with bad codes
        Try
            ' A null code is replaced with an empty string on the device itself, so later reads of
            ' HSCode, including the address suffix below, need no null check.
            If dv.HSCode Is Nothing Then dv.HSCode = ""
            ' A code made only of whitespace counts as no code.
            If (String.IsNullOrEmpty(dv.HSCode.Trim)) Then no_code = True
            If no_code = True Then
                hc = ""
                uc = 0 ' Starts at 1
            Else
                ' The first character is taken as the letter part and the rest as the number.
                ' "A12" gives hc "A" and uc 12.
                hc = dv.HSCode.Substring(0, 1).ToUpper
                Try
                    ' If strict conversion fails, Val reads any leading digits, so "B7x" gives 7.
                    ' For "B" alone, Convert throws on the empty remainder and Val returns 0.
                    uc = Convert.ToInt32(dv.HSCode.Substring(1))
                Catch ex As Exception
                    Try
                        uc = Convert.ToInt32(Val(dv.HSCode.Substring(1)))
                    Catch ex1 As Exception
                        uc = 0
                    End Try
                End Try
            End If
        Catch ex As Exception

        End Try

        configcode.Append(HTML_StartRow)

        configcode.Append(HTML_StartCell("tablecell", 1, HTML_Align.right, True))
        configcode.Append("Code:")
        configcode.Append("</td>")

        configcode.Append(HTML_StartCell("tablecell", 1, HTML_Align.right, True))

        'HC code
        Dim hcode_ As New jqDropList("hc_drop", PAGE_NAME, True)
        ' A blank entry leads the letter list, so a device with no code still has something to
        ' show.
        hcode_.AddItem(" ", " ", True)
        found = False
        For findnext = Asc("A") To Asc("Z")
            isselected = False
            If hc = Chr(findnext) Then isselected = True
            ' found records whether the device's letter matched an entry. The number list below
            ' preselects a value only in that case.
            If isselected = True Then found = True
            If findnext < Asc("Q") Then
                hcode_.AddItem(Chr(findnext), Chr(findnext), isselected)
            Else
                hcode_.AddItem(Chr(findnext + 32), Chr(findnext + 32), isselected)
            End If
        Next
        configcode.Append(hcode_.Build)

        'UC Code
        Dim ucode_ As New jqDropList("uc_drop", PAGE_NAME, True)
        ucode_.AddItem(" ", " ", True)

        isselected = False
        ' Indexes 0 to 998 give the items "1" to "999". A uc of 0 or above 999 therefore selects
        ' nothing, and only the blank entry is flagged.
        For findnext = 0 To 998

            If found = True Then
                If (findnext + 1) = uc Then
                    isselected = True
                End If
            End If
            ucode_.AddItem((findnext + 1).ToString, (findnext + 1).ToString, isselected)
            isselected = False
        Next
        configcode.Append(ucode_.Build)

        configcode.Append(codesoverlay.Build)

        configcode.Append("</td>")

        configcode.Append("</tr>" & vbNewLine)

        configcode.Append(HTML_StartRow)

        configcode.Append(HTML_StartCell("tablecell", 1, HTML_Align.right, True))
        configcode.Append("Address:")
        configcode.Append("</td>")

        configcode.Append(HTML_StartCell("tablecell", 1, HTML_Align.right, True))

        Dim dvaddress_ As New jqTextBox("dvaddress", "text", dv.HSmvarAddress, PAGE_NAME, 10, True)
        dvaddress_.dialogCaption = "Enter address"

        ' Devices that DeviceIsIO reports as I/O get a disabled address box.
        If DeviceIsIO(dv) Then
            dvaddress_.enabled = False
        End If

        configcode.Append(dvaddress_.Build)

        'Add hc uc to end of address
        If (dv.HSCode Is Nothing) Then dv.HSCode = ""
        If (Not String.IsNullOrEmpty(dv.HSCode.Trim)) Then
            ' The stored code is shown encoded after the address as a suffix, for example "-A12".
            configcode.Append("-" & System.Net.WebUtility.HtmlEncode(dv.HSCode))
        End If
        configcode.Append("</td>")

        configcode.Append("</tr>" & vbNewLine)

        ' Status only and dimmable are disabled for I/O devices. The flag rows after them are
        ' always enabled.
        configcode.Append(AddCheckBoxRow(RM.GS("Status_only"), "dvmisc_statusonly", CBool(IIf((dv.Misc And Enums.DeviceMisc.StatusOnly) <> 0, True, False)), CBool(IIf(DeviceIsIO(dv), False, True))))
        configcode.Append(AddCheckBoxRow(RM.GS("Is_Dimmable"), "dvmisc_dimmable", dv.HSCan_Dim, CBool(IIf(DeviceIsIO(dv), False, True))))
        ' Each flag row tests one bit of dv.Misc with a bitwise And, so any combination of options
        ' can be set at once.
        configcode.Append(AddCheckBoxRow("Is Light:", "is_light", CBool(IIf((dv.Misc And Enums.DeviceMisc.IsLight) <> 0, True, False)), True, "Check if device is a lighting device for Alexa groups"))
        configcode.Append(AddCheckBoxRow("Hide device from mobile views:", "hide_device_mobile", CBool(IIf((dv.Misc And Enums.DeviceMisc.HideFromMobile) <> 0, True, False)), True))
        configcode.Append(AddCheckBoxRow("Hide device from views:", "hide_device", CBool(IIf((dv.Misc And Enums.DeviceMisc.HideFromView) <> 0, True, False)), True))
        configcode.Append(AddCheckBoxRow("Do not log commands from this device:", "no_logging", CBool(IIf((dv.Misc And Enums.DeviceMisc.NoLog) <> 0, True, False)), True))
        configcode.Append(AddCheckBoxRow("Voice command:", "voice_command", CBool(IIf((dv.Misc And Enums.DeviceMisc.Used_By_Voice_Command) <> 0, True, False)), True))
        configcode.Append(AddCheckBoxRow("Confirm voice command:", "voice_confirm", CBool(IIf((dv.Misc And Enums.DeviceMisc.Voice_Cmd_Silent) <> 0, True, False)), True))
        configcode.Append(AddCheckBoxRow("Include in power fail recovery:", "include_pf", CBool(IIf((dv.Misc And Enums.DeviceMisc.Powerfail) <> 0, True, False)), True))
        configcode.Append(AddCheckBoxRow("Use pop-up dialog for control:", "use_popup", CBool(IIf((dv.Misc And Enums.DeviceMisc.UsePopUpForControl) <> 0, True, False)), True))


        ' The label has a "<br>" in it and goes out unencoded, so the text wraps onto two lines.
        configcode.Append(AddCheckBoxRow("Do not update device last change time<br>if device value does not change:", "no_lastchange_update", CBool(IIf((dv.Misc And Enums.DeviceMisc.NO_LASTCHANGE_UPDATE) <> 0, True, False)), True, "If not checked, any SET to a device will reset the last change, even if the value does not change. If checked, the last change time on a device will only change if the device actually changes."))

        configcode.Append(HTML_StartRow)
        configcode.Append(HTML_StartCell("tablecell", 1, HTML_Align.right, True))
        configcode.Append("User Access:")
        configcode.Append("</td>")
        configcode.Append(HTML_StartCell("tablecell", 1, HTML_Align.right))
        Dim user_access As New jqMultiSelect("userselect", PAGE_NAME, True)
        user_access.label = "Select Users"

        ' HSUserAccess holds user names separated by "|", or the single value "Any". The "Any"
        ' item is selected only when the whole string is exactly "Any".
        Dim anyisselected As Boolean = False
        Dim useraccess As String = dv.HSUserAccess
        If useraccess = "Any" Then anyisselected = True
        user_access.AddItem("Any", "Any", anyisselected)

        Dim usr As Users
        For Each de As DictionaryEntry In UserList
            usr = CType(de.Value, Users)

            ' A user is preselected when its name is one of the "|"-separated entries.
            ' anyisselected is reused here as the per-user flag.
            If Array.IndexOf(useraccess.Split("|"c), usr.username) >= 0 Then
                anyisselected = True
            Else
                anyisselected = False
            End If
            ' Users with monitor-only rights are left out of the list.
            If (usr.Rights And Enums_HSSharedFunctions.EUserRights.Rights_Monitor_Only) = Enums_HSSharedFunctions.EUserRights.Rights_Monitor_Only Then
            Else
                user_access.AddItem(usr.username, usr.username, anyisselected)

            End If

        Next

        Dim userlist_ As String = ""
        ' The summary text is built from the raw access string, separate from the multi-select.
        Dim ulist_parts() As String = dv.HSUserAccess.Split("|"c)
        If ulist_parts IsNot Nothing Then
            For Each y As String In ulist_parts
                ' "Any" is shown as "Any User", and each name is encoded and ends with "<br>".
                If y = "Any" Then y = "Any User"
                userlist_ = userlist_ & System.Net.WebUtility.HtmlEncode(y) & "<br>"
            Next
        End If

        ' The "Any User" summary is used only when "Any" comes first. "Any|user1" gives the Any
        ' User text, while a list without Any is shown under the heading "Admin Users".
        If userlist_.StartsWith("Any User") Then
            userlist_ = "Users that have access:<br><br>Any User<br><br>"
        Else
            If userlist_ = "" Then
                userlist_ = "Users that have access:<br><br>Admin Users Only<br><br>"
            Else
                userlist_ = "Users that have access:<br><br>Admin Users<br>" & userlist_ & "<br>"
            End If
        End If

        configcode.Append(userlist_)

        configcode.Append(user_access.Build)


        configcode.Append("</td>")
        configcode.Append("</tr>" & vbNewLine)

        configcode.Append(HTML_StartRow)
        configcode.Append(HTML_StartCell("tablecell", 1, HTML_Align.right, True))
        configcode.Append("Notes:")
        configcode.Append("</td>")
        configcode.Append(HTML_StartCell("tablecell", 1, HTML_Align.right))
        ' The notes span gets an id with the device ref in it, so its content can be targeted by
        ' that ref.
        configcode.Append(SpanStart("noteimage_" & dv.HSRef.ToString))

        configcode.Append(Me.BuildUserNoteSpan(dv))
        configcode.Append(SpanEnd)
        configcode.Append("</td>")
        configcode.Append("</tr>" & vbNewLine)

        configcode.Append(HTML_StartRow)
        configcode.Append(HTML_StartCell("tablecell", 1, HTML_Align.right, True))
        configcode.Append("Linked Device:")
        configcode.Append("</td>")
        configcode.Append(HTML_StartCell("tablecell", 1, HTML_Align.right))

        ' Item values have the form "deviceRef|linkedRef". "Not Linked" uses 0 as the linked part.
        Dim link_drop As New jqDropList("linked_device", PageName, False)
        link_drop.AddItem("Not Linked", dv.HSRef & "|0", False)

        Try
            Dim _dv As DeviceClass
            ' The array has one more slot than the device count. The loop fills only devices that
            ' pass the filters, and findnext counts them.
            Dim dvarray(DeviceListSync.Count) As HomeSeerAPI.Pair
            Dim p As HomeSeerAPI.Pair

            Dim dvenum As clsDeviceEnumeration
            dvenum = DV_Request(DeviceList_Request.Devices_All)
            findnext = 0
            Do While dvenum.Finished = False
                _dv = dvenum.GetNext
                If _dv Is Nothing Then Continue Do


                ' Only devices with at least one control value pair can be chosen as links.
                If _dv.VSPairs.CountControl <= 0 Then Continue Do

                p = Nothing

                If bUseLocation2 = True Then
                    ' The name is a colon-joined location path that serves as the sort text. When
                    ' location2 is used it has three parts, otherwise two.
                    p.Name = _dv.HSLocation2 & ":" & _dv.HSLocation & ":" & _dv.HSName
                Else
                    p.Name = _dv.HSLocation & ":" & _dv.HSName
                End If
                p.Value = _dv.HSRef.ToString
                dvarray(findnext) = p   'What is this here for
                findnext += 1           'It seems to be a list of all likely dv for the list

            Loop

            ' The array is cut to findnext plus one slot. The spare slot keeps an empty Pair, and
            ' the Value test below skips it, because Nothing compares equal to "" in VB.
            ReDim Preserve dvarray(findnext)


            SortAscending(dvarray)

            For findnext = 0 To dvarray.Length - 1
                isselected = False
                Dim ref As HomeSeerAPI.Pair = dvarray(findnext)
                If ref.Value <> "" Then
                    ' Each entry is looked up again by reference. The shown text uses spaces
                    ' instead of colons, and the control pair check is repeated on the fresh
                    ' device.
                    Dim dve As DeviceClass = GetDeviceByRef(CInt(ref.Value))
                    If ref.Name <> "" Then
                        If dve IsNot Nothing Then
                            ' The entry whose reference equals dv.HSLinkedDevice is preselected.
                            If dve.HSRef = dv.HSLinkedDevice Then
                                isselected = True
                            End If
                            If dve.VSPairs IsNot Nothing AndAlso dve.VSPairs.CountControl > 0 Then
                                link_drop.AddItem(dve.HSLocation2 & " " & dve.HSLocation & " " & dve.HSName, dv.HSRef & "|" & dve.HSRef, isselected)
                            End If
                        End If
                    End If

                End If
            Next
        Catch ex As Exception

        End Try
        configcode.Append(link_drop.Build)

        configcode.Append("</td>")
        configcode.Append("</tr>" & vbNewLine)

        configcode.Append("</table>" & vbNewLine)
        configcode.Append("<br>")

        ' A new device gets a Cancel Add button instead of Delete.
        If newdev Then
            Dim new_button As New jqButton("devcancel", "Cancel Add", PAGE_NAME, True)
            configcode.Append(new_button.Build)
        Else
            Dim delete_button As New jqButton("devdelete", "Delete", PAGE_NAME, True)
            configcode.Append(delete_button.Build)
        End If
        ' The image and Done buttons appear for both new and existing devices.
        Dim edit_button As New jqButton("deveditdeviceimagelarge", "Select Device Image", PAGE_NAME, True)
        configcode.Append(edit_button.Build)
        Dim done_button As New jqButton("devdone", "Done", PAGE_NAME, True)
        configcode.Append(done_button.Build)

        configcode.Append("</form>" & vbNewLine)


        Return configcode.ToString

    End Function

    ''' <summary>
    ''' Builds one table row with a label and a jQuery checkbox. The checkbox name is what the form
    ''' posts, and the tooltip is set only when a non-empty one is given.
    ''' </summary>
    Private Function AddCheckBoxRow(ByVal label As String, ByVal name As String, ByVal value As Boolean, ByVal enabled As Boolean, Optional ByVal tooltip As String = "") As String

        Dim sb As New StringBuilder

        sb.Append(HTML_StartRow)
        sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.right, True))
        ' The label is added without encoding, so callers can pass markup such as "<br>".
        sb.Append(label)
        sb.Append("</td>")
        sb.Append(HTML_StartCell("tablecell", 1, HTML_Align.right, True))

        Dim cb As New clsJQuery.jqCheckBox(name, "", PAGE_NAME, True, True)
        cb.checked = value
        cb.enabled = enabled
        If tooltip <> "" Then cb.toolTip = tooltip
        sb.Append(cb.Build)
        sb.Append("</td>")
        sb.Append("</tr>" & vbNewLine)
        Return sb.ToString

    End Function

End Class
End Namespace
