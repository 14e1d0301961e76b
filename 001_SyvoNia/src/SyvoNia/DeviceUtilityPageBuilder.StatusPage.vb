' Builds the HTML for the device utility status page and keeps each user's sort choice across
' HomeSeer restarts. GetStatusPage finds or creates the view state VD from the posted ViewKey and
' applies posted location and type filters to the user's selector. It then merges sortby and
' sortorder requests with the per-user UserSort table and emits the page. The page body is a
' shell: the device rows are fetched afterwards through a script, and a hidden div feeds a
' periodic AJAX post. UserSort is a Hashtable keyed by lowercased user name. SaveUserSort writes
' it as JSON under UserSortFileLockObj, and RestoreUserSort reads it back.
Option Strict Off
Option Explicit On

Imports System.Text
Imports HomeSeerAPI
Imports Scheduler
Imports System.Web
Imports Newtonsoft.Json

Namespace SyvoNia
Partial Public Class DeviceUtilityPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder



#Region "Page Specific Variables"

#End Region

    ''' <summary>
    ''' Adds possibly clickable note icon to indicate if user note is present
    ''' </summary>
    ''' <param name="dv"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BuildUserNoteSpan(ByRef dv As Classes.DeviceClass) As String

        ' The button id is "note_" plus the device reference, so each device row gets its own
        ' clickable note icon.
        Dim stb As New StringBuilder
        Dim btn As New clsJQuery.jqButton("note_" & dv.HSRef.ToString, "", PAGE_NAME, False)

        ' A note holding only whitespace counts as empty and gets the plain icon; any other text
        ' gets the filled icon.
        If dv.HSUserNote.Trim = "" Then
            btn.imagePathNormal = "images/HomeSeer/ui/note.gif"
        Else
            btn.imagePathNormal = "images/HomeSeer/ui/note-filled.gif"
        End If

        ' The tooltip is the raw note text, so hovering shows the note without opening it.
        btn.toolTip = dv.HSUserNote
        stb.Append(btn.Build)

        BuildUserNoteSpan = stb.ToString

    End Function

    ''' <summary>
    ''' Save UserSort to a file on disk so sorting info is preserved between HS restarts
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveUserSort()
        'now save a file with this info so it's remembered after HS restarts this way devices will be sorted/filtered the same way after a restart
        Try
            'serialize to a string
            Dim temp_s As String = JsonConvert.SerializeObject(UserSort)

            'save to a file
            SyncLock UserSortFileLockObj
                ' Passing False overwrites the whole file each time, so it always holds a full
                ' snapshot of UserSort; the lock stops two saves from interleaving their writes.
                My.Computer.FileSystem.WriteAllText(FixPath(gExePath & "\Config\UserSort.bin"), temp_s, False)
            End SyncLock

        Catch ex As Exception
            ' A failed save is only logged; the in-memory UserSort is kept, so sorting still works
            ' until the next restart.
            WriteMon("Error", "Saving user sort info: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' called when HS starts to set sorting to what it was before the restart and then a user reloads device utility 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RestoreUserSort()

        'then try to restore to the last sort settings saved
        Try

            ' When the file is missing, UserSort is left exactly as it was rather than being
            ' reset.
            If IO.File.Exists(FixPath(gExePath & "\Config\UserSort.bin")) Then
                Dim UserSort_s As String = My.Computer.FileSystem.ReadAllText(FixPath(gExePath & "\Config\UserSort.bin"))

                'try to deserialize the sort info, if that fails probably the classes were updated and we need to overwrite the bin file
                Try
                    ' The JSON is read into a typed dictionary and copied into a fresh Hashtable,
                    ' because UserSort is untyped. A file holding JSON null yields Nothing, which
                    ' leaves an empty table.
                    Dim restored As Dictionary(Of String, SortItems) = JsonConvert.DeserializeObject(Of Dictionary(Of String, SortItems))(UserSort_s)
                    UserSort = New Hashtable
                    If restored IsNot Nothing Then
                        For Each entry As KeyValuePair(Of String, SortItems) In restored
                            UserSort.Add(entry.Key, entry.Value)
                        Next
                    End If
                Catch ex As Exception
                    ' If the delete itself throws, the reset on the next line is skipped and
                    ' UserSort keeps its earlier contents.
                    Try
                        'something went wrong, maybe the classes were updated and causing this error after a HS update.
                        'kill the bin file so that if HS is restart the latest classes used will write a new bin file that will deserialize correctly and not error
                        IO.File.Delete(FixPath(gExePath & "\Config\UserSort.bin"))
                        UserSort = New Hashtable
                    Catch
                    End Try

                End Try


            End If

        Catch ex As Exception
            'serious error. Continue with no saved sort info
            UserSort = New Hashtable
        End Try

    End Sub


    ''' <summary>
    ''' Builds the status page for one request. state carries the query pairs (ViewKey, sortby,
    ''' sortorder), and parts carries posted selector values. The saved per-user sort is loaded
    ''' first so that a plain reload reapplies it. Request values then override the saved sort, and
    ''' the result is written into VD and the page markup. Any exception is logged and whatever HTML
    ''' was built so far is returned.
    ''' </summary>
    Friend Function GetStatusPage(ByRef state As StateObject, ByRef parts As Specialized.NameValueCollection) As String

        Dim dev As Classes.DeviceClass = Nothing

        Dim stb As New StringBuilder
        Dim VD As clsSelector.clsViewSortStateData = Nothing
        Dim i As Integer
        Dim vindex As Integer = -1

        Dim datanamestring As String = ""
        Dim datavaluestring As String = ""

        Try

            ' A Hashtable lookup of a missing key returns Nothing, so a user with no saved sort
            ' starts with empty sort strings. The Try absorbs failures such as a missing user
            ' name.
            Dim userSortInfo As SortItems = UserSort(state.UserName.ToLower)

            If userSortInfo IsNot Nothing Then
                datanamestring = userSortInfo.sSortN
                datavaluestring = userSortInfo.sSortV
            End If

        Catch

        End Try

        Try

            '--------------------------------------------------
            'get user supplied data for selectors
            '--------------------------------------------------

            If state.tPair Is Nothing Then
            Else

                ' lPairs is the number of used entries in tPair. Only the first ViewKey is taken.
                ' Val reads the leading number, so a non-numeric value gives 0.
                For i = 0 To state.lPairs - 1
                    If state.tPair(i).Name = "ViewKey" Then
                        vindex = Convert.ToInt32(Val(state.tPair(i).Value.Trim))
                        Exit For
                    End If
                Next

            End If

            Try

                ' A ViewKey that is missing, zero or negative (vindex stays -1) gets a brand-new
                ' view state registered with gSelectors. A lookup that throws also falls back to a
                ' new one.
                If vindex < 1 Then

                    VD = New clsSelector.clsViewSortStateData
                    gSelectors.SDAdd(VD)
                Else
                    VD = gSelectors.SDGet(vindex)
                End If
            Catch ex As Exception
                VD = New clsSelector.clsViewSortStateData
                gSelectors.SDAdd(VD)
            End Try

            Try

                Dim datanamestr As String = ""
                Dim datavaluestr As String = ""

                Dim optionlist As List(Of String) = Nothing

                Dim options() As String = Nothing

                ' Posted selector values are applied only when the request actually carried form
                ' fields.
                If parts IsNot Nothing Then
                    If parts.Count > 0 Then

                        Dim selector As clsSelector.clsSelectorData = Nothing

                        Try
                            ' A failed lookup is treated the same as no selector, so a default
                            ' selector is created and saved for this user.
                            selector = gSelectors.GetSelector(state.UserName, clsSelector.D_or_E.Device)
                        Catch
                            selector = Nothing
                        End Try

                        'is it null?
                        'yes, set it up
                        If selector Is Nothing Then
                            'the selectors do not exist, set it up for this user
                            selector = New clsSelector.clsSelectorData(state.UserName)
                            ' PostBusy is cleared whenever a new selector has to be created.
                            PostBusy = False
                            If selector IsNot Nothing Then
                                gSelectors.Save(selector, clsSelector.D_or_E.Device)
                            End If
                        End If

                        'loop through each of the returned values
                        For index As Integer = 0 To parts.Count - 1
                            If selector Is Nothing Then
                                'shouldn't happen but this will help walk issue if it does
                                Exit For
                            End If
                            datanamestr = parts.GetKey(index)

                            datavaluestr = parts.Item(datanamestr).Trim

                            If datanamestr Is Nothing OrElse String.IsNullOrEmpty(datanamestr.Trim) Then
                                Continue For
                            End If

                            ' Posted keys map loc1 to colSelect1, loc2 to colSelect2 and dtype to
                            ' colSelect4; other keys are ignored. An empty value assigns an empty
                            ' list. A value such as "Kitchen|Garage" becomes two entries. Pieces
                            ' from a split are not trimmed, while a single value is.
                            If datanamestr.Trim.ToLower = "loc1" Then

                                optionlist = New List(Of String)

                                If String.IsNullOrEmpty(datavaluestr.Trim) Then
                                    selector.colSelect1 = optionlist
                                Else

                                    If datavaluestr.Contains("|") Then
                                        options = Split(datavaluestr, "|")
                                        optionlist.AddRange(options)
                                        selector.colSelect1 = optionlist
                                    Else
                                        optionlist.Add(datavaluestr.Trim)
                                        selector.colSelect1 = optionlist
                                    End If

                                End If

                            ElseIf datanamestr.Trim.ToLower = "loc2" Then
                                optionlist = New List(Of String)

                                If String.IsNullOrEmpty(datavaluestr.Trim) Then
                                    selector.colSelect2 = optionlist
                                Else

                                    If datavaluestr.Contains("|") Then
                                        options = Split(datavaluestr, "|")
                                        optionlist.AddRange(options)
                                        selector.colSelect2 = optionlist
                                    Else
                                        optionlist.Add(datavaluestr.Trim)
                                        selector.colSelect2 = optionlist
                                    End If

                                End If

                            ElseIf datanamestr.Trim.ToLower = "dtype" Then
                                optionlist = New List(Of String)

                                If String.IsNullOrEmpty(datavaluestr.Trim) Then
                                    selector.colSelect4 = optionlist
                                Else

                                    If datavaluestr.Contains("|") Then
                                        options = Split(datavaluestr, "|")
                                        optionlist.AddRange(options)
                                        selector.colSelect4 = optionlist
                                    Else
                                        optionlist.Add(datavaluestr.Trim)
                                        selector.colSelect4 = optionlist
                                    End If

                                End If

                            End If

                        Next

                    End If
                End If
            Catch ex As Exception
                fDEBUG_SERVER("Exception processing user provided selector data: " & ex.Message)
            End Try

            ' NumCols counts the device table columns, with one extra when a second location is in
            ' use. GetSelectorsTable spans its right-hand cells over NumCols - 3, for example 6 of
            ' 9.
            If bUseLocation2 Then
                VD.NumCols = 9
            Else
                VD.NumCols = 8
            End If

            '--------------------------------------------------
            'get user supplied data for sorting
            '--------------------------------------------------

            If state.tPair Is Nothing Then
            Else

                ' Both sort keys are lowercased and stored under the lowercased user name. A user
                ' with no entry gets a new SortItems holding only the field just received.
                For i = 0 To state.lPairs - 1
                    If state.tPair(i).Name = "sortby" Then
                        datanamestring = state.tPair(i).Value.ToLower
                        If UserSort.ContainsKey(state.UserName.ToLower) Then


                            Try
                                ' The entry is reached through the untyped Hashtable, so a failed
                                ' assignment is swallowed and the in-memory value stays as it was.
                                UserSort(state.UserName.ToLower).sSortN = datanamestring
                            Catch

                            End Try

                        Else
                            Dim sorting As New SortItems

                            sorting.sSortN = datanamestring

                            UserSort.Add(state.UserName.ToLower, sorting)

                        End If
                    ElseIf state.tPair(i).Name = "sortorder" Then
                        ' Only this branch writes the file, so a request carrying sortby alone
                        ' changes UserSort in memory and is persisted at the next save.
                        datavaluestring = state.tPair(i).Value.ToLower

                        If UserSort.ContainsKey(state.UserName.ToLower) Then
                            Try
                                UserSort(state.UserName.ToLower).sSortV = datavaluestring

                            Catch

                            End Try
                        Else
                            Dim sorting As New SortItems

                            sorting.sSortV = datavaluestring

                            UserSort.Add(state.UserName.ToLower, sorting)

                        End If

                        'save changes
                        SaveUserSort()
                    End If
                Next

            End If
            ' "turnoff" clears this view's sort. It also replaces the whole UserSort table, so
            ' every user's saved sort is dropped and the empty table is written to disk.
            If datanamestring = "turnoff" Then
                VD.DeviceSort.Name = ""
                VD.DeviceSort.Value = ""

                UserSort = New Hashtable
                SaveUserSort() 'save updated sort info
            Else

                ' When the column is unchanged, only a supplied order is applied. For example, if
                ' the view is sorted by "name" and sortorder=desc arrives, Value becomes "desc". A
                ' new column such as sortby=location without an order sets Name to "location" and
                ' Value to "asc". When no column is known at all, Value is still defaulted to
                ' "asc" if it is empty.
                If ((VD.DeviceSort.Name = datanamestring) And (VD.DeviceSort.Name <> "")) Then
                    If datavaluestring = "" Then
                    Else
                        VD.DeviceSort.Value = datavaluestring
                    End If
                Else
                    If datanamestring <> "" Then
                        VD.DeviceSort.Name = datanamestring
                        If datavaluestring = "" Then
                            datavaluestring = "asc"
                        End If
                    End If

                    If datavaluestring = "" Then
                        If VD.DeviceSort.Value = "" Then
                            VD.DeviceSort.Value = "asc"
                        End If
                    Else
                        VD.DeviceSort.Value = datavaluestring
                    End If
                End If
            End If

            '----------------------------------------------
            'set up the web page now
            '----------------------------------------------

            If CheckUserAccess(USER_RIGHTS_GUEST) Then
                ' Guest users get the same page with a marker in the title.
                stb.Append(Me.AddTitleBar(gWebPageTitle & " (Guest Mode)", state.UserName))
            Else
                stb.Append(Me.AddTitleBar(gWebPageTitle, state.UserName))
            End If
            'add div so error messages from posts can be displayed in the header
            stb.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("errormessage", "class='errormessage'"))
            ' The empty errormessage div exists so that errors returned by later posts can be
            ' written into the page header.
            stb.Append(DivEnd)

            ' No sort column means no "Sorted by" text. An empty order counts as ascending.
            If VD.DeviceSort.Name <> "" Then

                If VD.DeviceSort.Value = "" Then
                    VD.bSortASC = True
                Else
                    ' Any value starting with "des", in any case, means descending, so "desc" and
                    ' "descending" both work; everything else sorts ascending.
                    VD.bSortASC = IIf(Left(VD.DeviceSort.Value.ToLower, 3) = "des", False, True)
                End If

                ' Stored column keys are mapped to display labels. An unknown key yields an empty
                ' label, which suppresses the "Sorted by" text. "location2" shows "(unavailable)"
                ' when the second location is turned off.
                Select Case VD.DeviceSort.Name.ToLower

                    Case "status"
                        VD.SortNameDisplay = "Status"
                    Case "location"
                        VD.SortNameDisplay = gLocLabel
                    Case "location2"
                        If bUseLocation2 Then
                            VD.SortNameDisplay = gLocLabel2
                        Else
                            VD.SortNameDisplay = "(unavailable)"
                        End If
                    Case "name"
                        VD.SortNameDisplay = "Name"
                    Case "address"
                        VD.SortNameDisplay = "Address-Code"
                    Case "type"
                        VD.SortNameDisplay = "Device Type"
                    Case "lastchange"
                        VD.SortNameDisplay = "Last Change Date/Time"
                    Case Else
                        VD.SortNameDisplay = ""
                End Select

            Else
                VD.SortNameDisplay = ""
            End If

            ' For example, Name sorted descending gives "Sorted by Name, Descending".
            If Len(VD.SortNameDisplay) > 0 Then

                If VD.bSortASC Then
                    VD.SortNameDisplay = "Sorted by " & VD.SortNameDisplay & ", Ascending"
                Else
                    VD.SortNameDisplay = "Sorted by " & VD.SortNameDisplay & ", Descending"
                End If
            End If

            'store chagnes now
            Try
                ' The view state is stored before the selector tables are built from it. A failure
                ' is ignored so the page still renders.
                gSelectors.SDAdd(VD)
            Catch
                'in case user deleted the selctor in the other browser, ignore here
            End Try

            ' Left Selectors table
            stb.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("div_selectors", "class='selectors1'"))
            ' The left table shows the sort status, the bulk actions and the page buttons; see
            ' GetSelectorsTable.
            stb.Append(GetSelectorsTable(state.UserName, VD))
            stb.Append(DivEnd)

            stb.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("selectors1_spacer", ""))
            stb.Append(DivEnd)

            'Right Selectors table
            stb.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("selectors_post_form_id", "selectors_post_form_name", "post"))

            stb.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("device_selectors", "class='selectors2'"))

            ' This hidden ViewKey makes the selector form post back the same view index, which the
            ' ViewKey loop above then picks up instead of creating a new view.
            stb.Append(AddHidden("ViewKey", VD.DataKey.ToString))
            stb.Append(GetStatusPage_Selectors(state.UserName, VD.DataKey, clsSelector.D_or_E.Device, PAGE_NAME))
            stb.Append(DivEnd)

            stb.Append(FormEnd())

            stb.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("selectors2_spacer", ""))
            stb.Append(DivEnd)

            stb.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("main_content", ""))

            ' VD_temp is a class-level field pointing at this view, so code running outside this
            ' method can use it; every page build overwrites it.
            VD_temp = VD

            stb.Append("<br>")
            stb.Append("<script type='text/javascript'>")
            stb.Append("$(function() {" & vbCrLf)
            ' Once the window has loaded, the device rows are fetched from
            ' deviceutility?getmaincontent=yes into #main_content. The spinner is built inside
            ' that div, so the loaded content replaces it.
            stb.Append("$(window).load(function(){ $('#main_content').load('deviceutility?getmaincontent=yes'); })")
            stb.Append("});" & vbCrLf)
            stb.Append("</script>")

            Dim Spinner As New clsJQuery.jqDynSpinner("spin")
            Spinner.left = 450
            stb.Append(Spinner.Build)
            stb.Append("<br>")

            stb.Append(DivEnd)

            Try
                ' The view state is stored again after VD_temp is set; failures are ignored as
                ' before.
                gSelectors.SDAdd(VD)
            Catch

            End Try

            ' The hidden div's text becomes the body of the periodic AJAX post, for example
            ' "device_count=42&ViewKey=3&action=update_status", so status updates carry the
            ' current view and the device count.
            stb.Append("<div id='devicelist' style='display: none;'>")
            stb.Append("device_count=" & DeviceListSync.Count.ToString & "&ViewKey=" & VD.DataKey.ToString & "&action=update_status")
            stb.Append(DivEnd & vbCrLf)

            ' The value is 2000 ms, or 2 seconds. It is a class-level setting, assigned here
            ' before the post handler is built.
            RefreshIntervalMilliSeconds = 2000
            stb.Append(AddAjaxHandlerPost("$('#devicelist').text()", PAGE_NAME))

        Catch ex As Exception
            ' A failure leaves stb holding only the markup built so far, and that partial page is
            ' returned.
            WriteMon("Error", "In GetStatusPage: " & ex.Message)
        End Try
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Builds a two-row table. The first row holds the table header over 3 columns and the sort
    ''' status over the remaining NumCols - 3. The second row holds the check-all form with the
    ''' bulk-action list on the left and the page buttons on the right. The wide-screen flag picks
    ''' the table's CSS class.
    ''' </summary>
    Private Function GetSelectorsTable(username As String, ByRef VD As clsSelector.clsViewSortStateData) As String

        Dim stb As New StringBuilder
        If gWideScreen = True Then
            stb.Append(HTML_StartTable(0, 0, 100, "", "full_width_table_99_percent"))
        Else
            stb.Append(HTML_StartTable(0, 0, 100, "", "full_width_table"))
        End If

        stb.Append(HTML_StartRow)

        stb.Append(HTML_StartCell("tableheader", 3) & vbCrLf)
        stb.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("devicetableheader", "") & vbCrLf)
        stb.Append(GetStatusPage_TableHeader(username))
        stb.Append(DivEnd & vbCrLf)
        stb.Append("</td>")

        stb.Append(HTML_StartCell("tableheader", VD.NumCols - 3) & vbCrLf)

        ' A freshly created view may never have had SortNameDisplay set, so it is normalized
        ' before Trim is called.
        If VD.SortNameDisplay Is Nothing Then VD.SortNameDisplay = ""

        If String.IsNullOrEmpty(VD.SortNameDisplay.Trim) Then
            stb.Append(AddNBSP(2))
        Else
            stb.Append(VD.SortNameDisplay)
            ' This link sends sortby=turnoff back to the page, which GetStatusPage handles by
            ' clearing all saved sorting.
            stb.Append(AddNBSP(2) & AddLink("deviceutility?sortby=turnoff", "Turn Off Sorting", Nothing, 0, 0, "TurnOffSort"))
        End If

        stb.Append("</td>")

        stb.Append("</tr>" & vbCrLf & vbCrLf)

        'add a row for a select alll and device actions for the devices
        stb.Append(HTML_StartRow)

        stb.Append(HTML_StartCell("tablecell", 3, HTML_Align.al_LEFT) & vbCrLf)
        stb.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("checkallform", "checkallform"))

        ' The check-all box posts back to this page.
        Dim checkall As New clsJQuery.jqCheckBox("checkall", "", PAGE_NAME, True, True)

        ' ViewKey is repeated in this form so that its posts also identify the current view.
        stb.Append(AddHidden("ViewKey", VD.DataKey.ToString))

        stb.Append(checkall.Build)

        Dim devact As New clsJQuery.jqDropList("devactions", PAGE_NAME, False)
        devact.id = "devactions"
        ' The blank first entry keeps any action from being preselected. The second value of each
        ' item is the code posted back, such as MOVE or DELETE.
        devact.AddItem("", "", False)
        devact.AddItem("Change " & gLocLabel, "MOVE", False)
        If bUseLocation2 Then
            ' MOVE2 is offered only when the second location is in use, matching the extra column
            ' counted in NumCols.
            devact.AddItem("Change " & gLocLabel2, "MOVE2", False)
        End If
        devact.AddItem("Hide from Mobile", "HIDE_MOBILE", False)
        devact.AddItem("Show in Mobile", "UNHIDE_MOBILE", False)
        devact.AddItem("Hide", "HIDE", False)
        devact.AddItem("Unhide", "UNHIDE", False)
        devact.AddItem("Copy", "COPY", False)
        devact.AddItem("Delete", "DELETE", False)
        ' The action list is disabled while no devices are checked.
        If checkedDevices.Count = 0 Then devact.enabled = False
        devact.AddItem("User Access", "ACCESS", False)
        devact.AddItem("Enable Voice", "ENABLEV", False)
        devact.AddItem("Disable Voice", "DISABLEV", False)
        stb.Append(devact.Build)

        stb.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd())

        stb.Append("</td>")

        stb.Append(HTML_StartCell("tablecell", VD.NumCols - 3, HTML_Align.al_RIGHT) & vbCrLf)

        ' The add, width and hide buttons appear only when CheckUserAccess(USER_RIGHTS_ADMIN) is true; polling and
        ' grouping are always shown.
        If CheckUserAccess(USER_RIGHTS_ADMIN) Then
            Dim Add_VD_btn As New clsJQuery.jqButton("add_virtual_device", "", PAGE_NAME, False)
            Add_VD_btn.imagePathNormal = "\images\HomeSeer\ui\Add_Below.png"
            Add_VD_btn.imagePathPressed = "\images\HomeSeer\ui\Add_Below.png"
            Add_VD_btn.toolTip = "Add Device"

            stb.Append(Add_VD_btn.Build)


            ' The button id names the action a click would take: wide_screen_off while the page is
            ' wide, and wide_screen_on otherwise.
            If gWideScreen = True Then
                Dim Wide_btn As New clsJQuery.jqButton("wide_screen_off", "", PAGE_NAME, False)
                Wide_btn.imagePathNormal = "\images\HomeSeer\ui\collapse-page2.png"
                Wide_btn.imagePathPressed = "\images\HomeSeer\ui\collapse-page2.png"
                Wide_btn.toolTip = "Fix Page Width"

                stb.Append(Wide_btn.Build)

            Else
                Dim Wide_btn As New clsJQuery.jqButton("wide_screen_on", "", PAGE_NAME, False)
                Wide_btn.imagePathNormal = "\images\HomeSeer\ui\expand-page.png"
                Wide_btn.imagePathPressed = "\images\HomeSeer\ui\expand-page.png"
                Wide_btn.toolTip = "Allow Resizing Page Width"

                stb.Append(Wide_btn.Build)
            End If

            ' Here too the id is the action to take (show_all when marked devices are hidden). The
            ' image and tooltip describe the current state.
            If gHideDevices = True Then
                Dim Hide_btn As New clsJQuery.jqButton("show_all", "", PAGE_NAME, False)
                Hide_btn.imagePathNormal = "\images\HomeSeer\ui\hide_marked.png"
                Hide_btn.imagePathPressed = "\images\HomeSeer\ui\hide_marked.png"
                Hide_btn.toolTip = "Marked Devices Hidden"

                stb.Append(Hide_btn.Build)
            Else
                Dim Hide_btn As New clsJQuery.jqButton("hide_marked", "", PAGE_NAME, False)
                Hide_btn.imagePathNormal = "\images\HomeSeer\ui\show_all.png"
                Hide_btn.imagePathPressed = "\images\HomeSeer\ui\show_all.png"
                Hide_btn.toolTip = "Marked Devices Shown"

                stb.Append(Hide_btn.Build)
            End If

        End If

        ' The poll and group buttons use root-relative image paths with forward slashes, unlike
        ' the admin buttons above.
        Dim Poll_btn As New clsJQuery.jqButton("poll_devices", "", PAGE_NAME, False)
        Poll_btn.imagePathNormal = "/images/HomeSeer/ui/poll-devices.png"
        Poll_btn.imagePathPressed = "/images/HomeSeer/ui/poll-devices.png"
        Poll_btn.toolTip = "Poll devices for status"

        stb.Append(Poll_btn.Build)

        Dim GroupPhysical_btn As New clsJQuery.jqButton("group_physical", "", PAGE_NAME, False)
        ' The id stays group_physical in both states; only the image and tooltip change to show
        ' whether devices are currently grouped.
        If groupPhysical = True Then
            GroupPhysical_btn.imagePathNormal = "/images/HomeSeer/ui/group_physical.png"
            GroupPhysical_btn.toolTip = "Devices displayed in groups"
        Else
            GroupPhysical_btn.imagePathNormal = "/images/HomeSeer/ui/ungroup_physical.png"
            GroupPhysical_btn.toolTip = "Devices displayed ungrouped"
        End If
        stb.Append(GroupPhysical_btn.Build)

        stb.Append("</td>")
        stb.Append("</tr>" & vbCrLf)
        stb.Append("</table>" & vbCrLf & vbCrLf)

        GetSelectorsTable = stb.ToString

    End Function

End Class
End Namespace
