' Handles the POST requests from the devices page and a few related pages by reading the "action"
' query value and running one branch per action. Branches change per-session state in functions
' and SessionsList, saved settings in SettingsManager, or dashboards in gDashboardManager. They
' then queue client instructions in pageCommands, pageCommandsPre and divToUpdate, which ask for
' redirects, refreshes, popups or div replacements. Many branches end with UpdateDevicesFilters
' and/or UpdateDevicesMain so the filter bar and device list are rebuilt from the changed state.
' When bulk edit is on for the caller's session, BulkEditPost runs before any action, and the poll
' actions share the thread held in pollth.
Imports System.Collections.Specialized
Imports System.Web
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.clsJQuery
Imports Scheduler.clsJQuery.jButton
Imports Scheduler.Web_Server

Imports System.Collections.Concurrent
Imports HomeSeerAPI
Imports System.Threading
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Identification
Imports System.IO
Imports System.Text
Imports HomeSeer.Jui.Views
Imports HomeSeer.Jui.Types
Imports Enums = HomeSeerAPI.Enums

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Private Actions"

    'post
    Private Sub DevicesPost(ByRef state As StateObject, querystring As String)
        ' Receives the "ref" query value and stays 0 when that value is absent; only the "control"
        ' action reads it.
        Dim devToShowToolTipsAndComboOpensFor As Integer

        ' Session key taken from the "sessionlocal" header; it stays empty if the header lookup
        ' throws, so later SessionsList lookups with it miss or fail inside their own Catch
        ' blocks.
        Dim sessionLocal As String = ""
        Try
            sessionLocal = gWebServer.GetHeaderByName(state, "sessionlocal")
        Catch ex As Exception
        End Try

        Dim parts As NameValueCollection 'query string values
        ' ParseQueryString URL-decodes the values; a missing key reads back as Nothing, which the
        ' branches below test for before use.
        parts = HttpUtility.ParseQueryString(querystring)

        ' Convert.ToInt32 is not inside a Try here, so non-numeric "ref" text raises out of the
        ' whole post before any action runs.
        If parts("ref") IsNot Nothing Then devToShowToolTipsAndComboOpensFor = Convert.ToInt32(parts("ref"))

        Try
            ' Bulk edit changes are applied on every post while the session has bulk edit enabled,
            ' whatever the action, and before the action itself.
            If functions.SessionsList.ContainsKey(sessionLocal) Then
                If functions.SessionsList(sessionLocal).BulkEditEnabled Then
                    BulkEditPost(state, parts)
                End If
            End If
        Catch ex As Exception
        End Try

        ' An absent or unrecognised action matches no Case, so such a post only gets the bulk-edit
        ' step above.
        Select Case parts("action")
            Case "add_dashboard"
                ' dash_cnt is a flag that becomes 1 only after a dashboard has been created
                ' successfully; it alone decides whether the redirect below is queued.
                Dim dash_cnt As Integer = 0
                Dim newdashboard As String = ""

                If Not StringIsNullOrEmpty(parts("new_dashboard")) Then
                    'New Dashboard
                    Try
                        ' The duplicate-name check comes first; Exit Select leaves the whole
                        ' action, so a rejected name never reaches the redirect.
                        If gDashboardManager.GetUserDashboards(GetUserID(functions.user)).DashboardNameExists(parts("new_dashboard")) Then
                            pageCommands.Add("popwarningmessage", "Unable to create dashboard as a dashboard with the choosen name already exists")
                            Exit Select
                        Else
                            ' NewDashboard returns an empty string on success and a message
                            ' otherwise; that message is shown to the user unchanged.
                            Dim result As String = gDashboardManager.GetUserDashboards(GetUserID(functions.user)).NewDashboard(parts("new_dashboard"))
                            If result <> "" Then
                                pageCommands.Add("popwarningmessage", result)
                                Exit Select
                            Else
                                newdashboard = parts("new_dashboard")
                                dash_cnt = 1
                            End If
                        End If
                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Unable to create new dashboard: " & ex.Message)
                    End Try
                End If

                If dash_cnt = 1 Then
                    ' The name is URL-encoded as UTF-8 so spaces and symbols survive in the query,
                    ' e.g. "My Room" becomes "My+Room".
                    pageCommands.Add("newpage", "/dashboard.html?dashboard=" + System.Web.HttpUtility.UrlEncode(newdashboard, System.Text.Encoding.UTF8))
                End If

            ' Leaves the poll page for a dashboard; the poll thread is aborted first, and any
            ' error from Abort, such as when no thread exists yet, is ignored.
            Case "pollbackdb"
                Try
                    pollth.Abort()
                Catch ex As Exception
                End Try
                Dim dashname = parts("dashboard_name")
                pageCommands.Add("newpage", "/dashboard.html?dashboard=" & System.Web.HttpUtility.UrlEncode(dashname, System.Text.Encoding.UTF8))

            Case "update_notification_bell"
                Try
                    Dim numUnread As Integer = gNotificationManager.NumUnread(NotificationsHidePromo, NotificationsHideNews)
                    Dim html As String = ""
                    ' Both bell fragments are rendered through the web server's template engine
                    ' from files under the program path and replace the client divs of the same
                    ' id; if the second read fails, the first update stays queued.
                    html = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\includes\notification_bell.html")), "", "")
                    divToUpdate.Add("notification_bell", html)

                    html = gWebServer.TemplateFile(state, File.ReadAllText(FixPath(gExePath & "\html\includes\notification_bell_side_nav.html")), "", "")
                    divToUpdate.Add("notification_bell_side_nav", html)

                Catch ex As Exception

                End Try

            ' Same creation rules as add_dashboard, except that an existing dashboard can also be
            ' chosen through select_dashboard; when both are sent, new_dashboard wins.
            Case "add_device_to_dashboard"
                Dim dash_cnt As Integer = 0
                Dim newdashboard As String = ""

                If Not StringIsNullOrEmpty(parts("new_dashboard")) Then
                    'New Dashboard
                    Try
                        If gDashboardManager.GetUserDashboards(GetUserID(functions.user)).DashboardNameExists(parts("new_dashboard")) Then
                            pageCommands.Add("popwarningmessage", "Unable to create dashboard as a dashboard with the choosen name already exists")
                            Exit Select
                        Else
                            Dim result As String = gDashboardManager.GetUserDashboards(GetUserID(functions.user)).NewDashboard(parts("new_dashboard"))
                            If result <> "" Then
                                pageCommands.Add("popwarningmessage", result)
                                Exit Select
                            Else
                                newdashboard = parts("new_dashboard")
                                dash_cnt = 1
                            End If
                        End If
                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Unable to create new dashboard: " & ex.Message)
                    End Try
                ElseIf Not StringIsNullOrEmpty(parts("select_dashboard")) Then
                    newdashboard = parts("select_dashboard")
                End If

                ' The device goes to whichever dashboard name was resolved above, and the success
                ' popup echoes that same name.
                If StringIsNullOrEmpty(parts("add_to_dash_device_ref")) = False Then
                    Dim ref As String = parts("add_to_dash_device_ref")
                    Try
                        AddDeviceToDashboardHelper(ref, newdashboard)
                        pageCommands.Add("popsuccessmessage", "Device added to dashboard " + newdashboard + " successfully.")
                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Unable to add device to dashboard: " & ex.Message)
                    End Try
                End If

                ' The client reloads devices.html only when a dashboard was created here; picking
                ' an existing dashboard leaves the page as it is.
                If dash_cnt = 1 Then
                    pageCommands.Add("newpage", "/devices.html")
                End If

            ' Live filter typing: when "keydown" is sent, code 46 reloads the page and "8"
            ' (backspace) drops the last character; otherwise the character code in "key" is
            ' appended to "input" and stored, e.g. input "lam" with key 112 gives "lamp".
            Case "filter_key"
                Dim divSetVisible As Boolean
                Try
                    Dim keydown As String = parts("keydown")
                    If keydown IsNot Nothing Then
                        If keydown = 46 Then
                            pageCommands.Add("newpage", "/devices.html")
                        End If
                        If keydown = "8" Then
                            ' backspace
                            Dim live_filter As String = functions.get_live_filter()
                            If live_filter <> "" Then
                                ' "lamp" becomes "lam"; an already empty filter is left alone and
                                ' causes no redraw.
                                live_filter = live_filter.Remove(live_filter.Length - 1)
                                functions.set_live_filter(live_filter)
                                divSetVisible = True
                            End If
                        End If
                    Else
                        ' "input"
                        Dim tempstring As String = parts("input")
                        Dim key As Integer = Convert.ToInt32(parts("key"))
                        ' Convert.ToChar throws for codes outside the char range, and the Catch
                        ' below then skips the filter update and redraw.
                        Dim tempchar As String = Convert.ToChar(key)
                        tempstring &= tempchar
                        functions.set_live_filter(tempstring)
                        divSetVisible = True
                    End If
                    If divSetVisible Then
                        ' If this session is still building its device list, cancel_devices is
                        ' called before UpdateDevicesMain starts again; a missing session throws
                        ' here and the redraw is skipped.
                        If functions.SessionsList(sessionLocal).DevicesBuilding Then
                            functions.cancel_devices()
                        End If
                        UpdateDevicesMain(state, querystring)
                    End If
                Catch ex As Exception

                End Try

            Case "devices_main_html"
                Try
                    ' The filter bar is rebuilt before the main device list.
                    UpdateDevicesFilters(state, querystring)
                    UpdateDevicesMain(state, querystring)
                Catch ex As Exception
                End Try

            Case "devices_filters_html"
                Try
                    UpdateDevicesFilters(state, querystring)
                Catch ex As Exception
                End Try

            ' Same as pollbackdb, but the user returns to the devices page instead of a dashboard.
            Case "pollback"
                Try
                    pollth.Abort()
                Catch ex As Exception
                End Try
                pageCommands.Add("newpage", "/devices.html")
            Case "pollupdate"
                Try
                    ' Sends whatever PollHTML holds at this moment into the poll_result div.
                    divToUpdate.Add("poll_result", PollHTML)
                Catch ex As Exception
                End Try

            Case "poll"
                ' Any earlier poll thread is aborted before a new one is created, so pollth refers
                ' to one running poll at a time.
                If Not pollth Is Nothing Then
                    Try
                        pollth.Abort()
                    Catch ex As Exception
                    End Try
                End If
                pollth = New System.Threading.Thread(AddressOf PollThread)
                pollth.Start()
                pageCommands.Add("newpage", "/poll.html")

            Case "select_sort"
                Try
                    If Not StringIsNullOrEmpty(parts("value")) Then
                        ' sort_mode_current stores the sort as an integer; a non-numeric value
                        ' throws and is ignored, with no redraw.
                        functions.sort_mode_current = Convert.ToInt32(parts("value"))
                        UpdateDevicesMain(state, querystring)
                    End If
                Catch ex As Exception
                End Try

            Case "clear_filter"
                Try
                    ClearAllFilters()
                    pageCommands.Add("newpage", "/devices.html")
                Catch ex As Exception
                End Try
            Case "enable_bulk_edit"
                Try
                    ' With no matching session the assignment fails silently, but the refresh is
                    ' still queued.
                    functions.SessionsList(sessionLocal).BulkEditEnabled = True
                Catch ex As Exception
                End Try
                pageCommands.Add("REFRESH", "True") 'manual page refresh because devices.html does not require collapshost during its page reload
            Case "disable_bulk_edit"
                Try
                    functions.SessionsList(sessionLocal).BulkEditEnabled = False
                    ' Leaving bulk edit also discards the session's set of checked devices, so
                    ' re-enabling starts with an empty selection.
                    functions.SessionsList(sessionLocal).checkedDevices.Clear()
                Catch ex As Exception
                End Try
                pageCommands.Add("REFRESH", "True") 'manual page refresh because devices.html does not require collapshost during its page reload
            Case "hide_marked"
                ' Hiding marked devices is a saved global setting, not a per-session one; both
                ' panes are redrawn to apply it.
                SettingsManager.setVar("Settings", "gHideDevices", True, True, "")
                UpdateDevicesFilters(state, querystring)
                UpdateDevicesMain(state, querystring)
            Case "show_marked"
                SettingsManager.setVar("Settings", "gHideDevices", False, True, "")
                UpdateDevicesFilters(state, querystring)
                UpdateDevicesMain(state, querystring)
            ' This action is accepted but does nothing.
            Case "reset_devprop_tabs"
            Case "new_device"
                Dim devicetype As String = parts("device_type")
                Dim plugid As String = parts("pluginid")
                Select Case devicetype
                    Case "virtual"
                        ' A virtual device is built as one device with a single "Control" feature,
                        ' with both locations set to "Unknown".
                        Dim vDevice As DeviceFactory = DeviceFactory.CreateDevice("")
                        vDevice.WithName(parts("virtual_device_name"))
                        vDevice.WithLocation("Unknown")
                        vDevice.WithLocation2("Unknown")

                        Dim vFeature As FeatureFactory = FeatureFactory.CreateFeature("")
                        vFeature.WithName("Control")
                        vFeature.WithLocation("Unknown")
                        vFeature.WithLocation2("Unknown")

                        Dim controlLocationOn As New HomeSeer.PluginSdk.Devices.Controls.ControlLocation
                        controlLocationOn.Row = 1
                        controlLocationOn.Column = 2
                        ' The On button sends value 100 at row 1, column 2, and Off sends 0 at
                        ' column 1, so Off sits left of On; each value gets its matching status
                        ' graphic.
                        vFeature.AddButton(100, "On", controlLocationOn, HomeSeer.PluginSdk.Devices.Controls.EControlUse.On)
                        vFeature.AddGraphicForValue("images/HomeSeer/status/on.gif", 100, "")

                        Dim controlLocationOff As New HomeSeer.PluginSdk.Devices.Controls.ControlLocation
                        controlLocationOff.Row = 1
                        controlLocationOff.Column = 1
                        vFeature.AddButton(0, "Off", controlLocationOff, HomeSeer.PluginSdk.Devices.Controls.EControlUse.Off)
                        vFeature.AddGraphicForValue("images/HomeSeer/status/off.gif", 0, "")

                        vDevice.WithFeature(vFeature)

                        Dim devData As NewDeviceData = vDevice.PrepareForHs()
                        ' CreateDevice returns the new device ref, which the redirect below uses
                        ' to open that device's properties on the settings tab.
                        Dim retRef As Integer = hsiface.CreateDevice(devData)

                        gTimeLastDeviceAdded = Date.Now
                        ' The add time and a device Added config-change event are recorded so
                        ' other parts of the program can react to the new device.
                        SetConfigChangeEvent(HomeSeer.PluginSdk.Systems.EConfigChangeTarget.Device, 0, retRef, HomeSeer.PluginSdk.Systems.EConfigChangeAction.Added, "Device Added")
                        pageCommands.Add("newpage", "/devices.html?ref=" & retRef.ToString & "&subpage=devprop&newdev=true&tab=settings")
                    Case "plugin"
                        ' Plugin devices are added through the plugin's registered inclusion page,
                        ' found by pluginid; if the lookup yields Nothing, no command is queued.
                        Dim regLink As HomeSeerAPI.WebPageDesc = Web_Server.gRegDeviceIncLinks(plugid)
                        If regLink IsNot Nothing Then
                            pageCommands.Add("newpage", regLink.link)
                        End If
                End Select

            Case "update_status"
                'Check the number of devices and compare to number in session.
                'Just do a page refresh if anything has changed
                Try
                    ' The client's count is converted to Integer implicitly; a missing or
                    ' non-numeric value ends in the Catch, and no update is sent.
                    Dim devCountFromClient As Integer = parts("device_count")
                    ' A different count means devices were added or removed, so a full refresh
                    ' replaces the per-device updates below.
                    If devCountFromClient <> functions.device_count_unfiltered Then
                        pageCommands.Add("REFRESH", "True")
                    Else
                        'Pull device changes from the Changequeue
                        If functions.SessionsList.ContainsKey(sessionLocal) Then
                            Dim change_queue As ConcurrentQueue(Of Integer) = functions.SessionsList(sessionLocal).ChangeQueue
                            If change_queue IsNot Nothing Then
                                If change_queue.Count > 0 Then
                                    Dim devref As Integer
                                    ' The queue is drained until empty, including refs added by
                                    ' other threads while this loop runs, and each ref is handled
                                    ' in its own Try so one bad device does not stop the rest.
                                    Do 'Loop the Changequeue until it is empty, which means anything being watched has been updated on this client
                                        If change_queue.TryDequeue(devref) Then
                                            Try
                                                Dim device As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(devref)
                                                If device IsNot Nothing Then
                                                    Dim statusToUpdateRef As Integer
                                                    Dim showTooltipsRef As Integer
                                                    'statusToUpdateRef is the ref to update
                                                    If device.HSRelationship = Enums.eRelationship.Child Then
                                                        showTooltipsRef = devref
                                                        statusToUpdateRef = device.HSAssociatedDevices(0)
                                                    Else
                                                        statusToUpdateRef = devref
                                                        showTooltipsRef = devref
                                                    End If
                                                    ' pageCommandsPre queues the tooltip hide ahead of
                                                    ' the status div replacement, so an open tooltip is
                                                    ' not left attached to a replaced element.
                                                    pageCommandsPre.Add("hidetooltips", "#controldevice_" + statusToUpdateRef.ToString) 'if visible
                                                    UpdateStatusDivs(state, statusToUpdateRef, showTooltipsRef, functions.device_view_format(functions.current_session).ToString, parts("childcontrolref")) 'update targeted divs
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    Loop Until change_queue.IsEmpty
                                    ' Tooltips are initialised again once, after all queued
                                    ' devices are updated, not once per device.
                                    pageCommands.Add("inittooltips", "")
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Case "set_listview"
                ' The view format is set in three places: the global value, the saved setting and
                ' the current session's own format; then both panes are redrawn.
                gDeviceViewFormat = DeviceViewFormatValues.List
                SettingsManager.setVar("Settings", "gDeviceViewFormat", DeviceViewFormatValues.List, True, "") 'a saved setting as the name suggests
                Try
                    functions.SessionsList(functions.current_session).device_view_format = gDeviceViewFormat 'update the session viewformat (which may have been assigned a different default value from settings)
                Catch ex As Exception
                End Try
                UpdateDevicesFilters(state, querystring)
                UpdateDevicesMain(state, querystring)
            Case "set_bulk_edit"
                Try
                    ' Turns on bulk edit and sends the user to the bulk edit page rather than
                    ' refreshing the device list.
                    functions.SessionsList(sessionLocal).BulkEditEnabled = True
                Catch ex As Exception
                End Try
                pageCommands.Add("newpage", "bulk_edit.html")
            Case "set_gridview"
                gDeviceViewFormat = DeviceViewFormatValues.Grid
                SettingsManager.setVar("Settings", "gDeviceViewFormat", DeviceViewFormatValues.Grid, True, "") 'a saved setting as the name suggests
                Try
                    functions.SessionsList(functions.current_session).device_view_format = gDeviceViewFormat 'update the session viewformat (which may have been assigned a different default value from settings)
                Catch ex As Exception
                End Try
                UpdateDevicesFilters(state, querystring)
                UpdateDevicesMain(state, querystring)
            Case "update_filter"
                Dim chipsString As String
                Dim chips As List(Of chip)
                Try
                    chipsString = parts("chips")
                    If Not StringIsNullOrEmpty(chipsString) Then
                        ' Chips arrive as a JSON list; ClearAllFilters runs first so the chip set
                        ' replaces every filter, each chip's id picks the list and its tag is the
                        ' value, and unknown ids are skipped; invalid JSON throws and leaves the
                        ' filters as they were.
                        chips = JsonConvert.DeserializeObject(Of List(Of chip))(chipsString)
                        If chips IsNot Nothing Then
                            ClearAllFilters()
                            For Each c In chips
                                If c.id = "location" Then
                                    'now value is the name of the object
                                    functions.selected_location.Add(c.tag)
                                ElseIf c.id = "location2" Then
                                    functions.selected_location2.Add(c.tag)
                                ElseIf c.id = "category" Then
                                    functions.selected_category.Add(c.tag)
                                ElseIf c.id = "search" Then
                                    functions.selected_filter(False).Add(c.tag)
                                End If
                            Next
                            pageCommands.Add("NEWPAGE", "devices.html")
                        End If
                    End If
                Catch ex As Exception

                End Try
            Case "remove_filter"
                Dim filtertype As String = parts("type")
                If filtertype IsNot Nothing AndAlso filtertype <> "" Then
                    Select Case filtertype
                        Case "search"
                            Dim filter As String = parts("filter")
                            ' select_filter may have stored a plain search as "any=" plus the
                            ' text, so the exact entry is removed if present, otherwise the
                            ' prefixed one, e.g. "lamp" then "any=lamp".
                            If functions.selected_filter(False).Contains(filter) = True Then
                                functions.selected_filter(False).Remove(filter)
                            Else
                                functions.selected_filter(False).Remove("any=" & filter)
                            End If
                        Case "location"
                            Dim currentlocation As String = parts("filter")
                            If Not currentlocation Is Nothing Then
                                If currentlocation <> "" Then
                                    Dim location_list As List(Of String) = functions.selected_location()
                                    If location_list.Contains(currentlocation) = True Then
                                        location_list.Remove(currentlocation)
                                    End If
                                End If
                            End If
                        Case "location2"
                            Dim currentlocation2 As String = parts("filter")
                            If Not currentlocation2 Is Nothing Then
                                If currentlocation2 <> "" Then
                                    Dim location2_list As List(Of String) = functions.selected_location2()
                                    If location2_list.Contains(currentlocation2) = True Then
                                        location2_list.Remove(currentlocation2)
                                    End If
                                End If
                            End If
                        Case "category"
                            Dim currentcategory As String = parts("filter")
                            If Not currentcategory Is Nothing Then
                                If functions.selected_category.Contains(currentcategory) = True Then
                                    functions.selected_category.Remove(currentcategory)
                                End If
                            End If

                    End Select
                    ' Only the device list is redrawn here, not the filter bar.
                    UpdateDevicesMain(state, querystring)
                End If
            Case "select_filter"
                Dim filter As String = parts("filter")
                If filter IsNot Nothing AndAlso filter <> "" Then
                    ' A refnum list is split into one filter per ref, e.g. "refnum=12, 15" becomes
                    ' "refnum=12" and "refnum=15"; empty items from stray commas are skipped.
                    If filter.ToLower.StartsWith("refnum=") Then
                        Dim refnum_str As String = filter.Substring(filter.IndexOf("=") + 1)
                        If refnum_str.Contains(",") Then
                            Dim refnums As String() = refnum_str.Split(","c)
                            For Each refnum_item As String In refnums
                                If refnum_item <> "" Then
                                    functions.selected_filter(False).Add("refnum=" & refnum_item.Trim)
                                End If
                            Next
                        Else
                            functions.selected_filter(False).Add(filter)
                        End If
                    ElseIf filter.ToLower.StartsWith("name=") Or filter.ToLower.StartsWith("category=") Or filter.ToLower.StartsWith("status=") Or filter.ToLower.StartsWith("address=") Or filter.ToLower.StartsWith(gLocLabel.ToLower & "=") Or filter.ToLower.StartsWith(gLocLabel2.ToLower & "=") Then
                        functions.selected_filter(False).Add(filter)
                    Else
                        ' Any other text becomes a catch-all "any=" search, which remove_filter
                        ' takes into account.
                        functions.selected_filter(False).Add("any=" & filter)
                    End If
                End If
                ' The live typing filter is cleared once a filter is committed, and both panes are
                ' rebuilt.
                functions.clear_live_filter()
                UpdateDevicesFilters(state, querystring)
                UpdateDevicesMain(state, querystring)
            Case "select_location2"
                ' The list is rebuilt from scratch: each sent key such as "location2_3" carries an
                ' index into functions.locations2, and keys with empty values are skipped.
                functions.selected_location2.Clear()
                For i = 0 To parts.Count - 1
                    Try
                        Dim key As String = parts.GetKey(i)
                        Dim value As String
                        If key Is Nothing Then Continue For
                        If StringIsNullOrEmpty(parts(key)) = False Then
                            value = parts(key).Trim
                            If key.StartsWith("location2_") Then
                                Dim key1 As String = key.Substring(10)
                                ' Choosing a location clears any refnum filter, so the two kinds
                                ' of filter are not combined.
                                ClearRefnumFilter()
                                ' A non-numeric suffix or an index out of range throws for that
                                ' key only; the Catch moves on to the next key.
                                functions.selected_location2.Add(functions.locations2(Convert.ToInt32(key1)))
                            End If
                        End If
                    Catch
                    End Try
                Next
                pageCommands.Add("NEWPAGE", "devices.html")

            Case "select_location"
                functions.selected_location.Clear()
                For i = 0 To parts.Count - 1
                    Try
                        Dim key As String = parts.GetKey(i)
                        If key Is Nothing Then Continue For
                        ' Unlike location2, this loop does not check for an empty value; any key
                        ' with the "location_" prefix selects the location at its index.
                        If key.StartsWith("location_") Then
                            Dim key1 As String = key.Substring(9)
                            ClearRefnumFilter()
                            functions.selected_location.Add(functions.locations(Convert.ToInt32(key1)))
                        End If
                    Catch
                    End Try
                Next
                pageCommands.Add("NEWPAGE", "devices.html")
            Case "select_category"
                functions.selected_category.Clear()
                For i = 0 To parts.Count - 1
                    Try
                        Dim key As String = parts.GetKey(i)
                        If key Is Nothing Then Continue For
                        Dim value As String = parts(key).Trim
                        If key.StartsWith("category_") Then
                            Dim key1 As String = key.Substring(9)
                            ClearRefnumFilter()
                            ' The suffix after "category_" indexes functions.allcategories; as in
                            ' the location branches, a bad index skips only that key.
                            functions.selected_category.Add(functions.allcategories(Convert.ToInt32(key1)))
                        End If
                    Catch
                    End Try
                Next
                pageCommands.Add("NEWPAGE", "devices.html")
            Case "control"
                ' Device control is handed to ControlDeviceLocal with the ref parsed from "ref", 0
                ' when absent, together with all query values and the session key.
                ControlDeviceLocal(devToShowToolTipsAndComboOpensFor, parts, sessionLocal)
        End Select
    End Sub

#End Region

End Class

End Namespace
