' Builds the results for a global search, and routes page postbacks for the web UI. DoGlobalSearch
' matches a phrase against devices. For each matching device it also adds the events and event
' groups that refer to that device, then adds name matches for event groups, events, counters and
' timers. It writes everything into the shared functions.search_results list, which it clears
' first, so the list holds only the latest search. postBackProc records the user in
' functions.user, then picks a handler from the last segment of the page path: a per-page handler
' for root-level pages, or a plug-in's own PostBackProc for nested paths. When neither returns a
' result, it falls back to the base class.
Imports System.Web
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports Global_UtilsHS4

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder


    ''' <summary>
    ''' Entries are added in a fixed order. Each matched device is followed by its event entries and
    ''' then its group entries, in device-list order. After that come group, event, counter and
    ''' timer name matches. The Try around the whole body means an exception ends the search, and
    ''' the entries added before it stay in the list.
    ''' </summary>
    Private Sub DoGlobalSearch(phrase As String)
        Try
            ' The groups are copied into a new list once, and that list is reused for every
            ' matched device and for the group-name pass at the end.
            Dim event_groups As List(Of Classes.EventGroup) = New List(Of Classes.EventGroup)(Scheduler.Global_Vars2.EventManager.DBGetGroups())

            ' Events are fetched once and reused for every matched device and for the event-name
            ' pass.
            Dim events As List(Of Classes.EventClass) = Scheduler.Global_Vars2.EventManager.GetEvents("All Groups", "All Types")

            ' The phrase is lowered once here, and each name is lowered as it is compared, so
            ' matching ignores case. For example, "Kitchen" becomes "kitchen" and matches a device
            ' named "Kitchen Light".
            phrase = phrase.ToLower()

            ' Clearing first means results from an earlier search never mix with this one.
            functions.search_results.Clear()

            ' Holds the refs of events that already produced a speak entry. It is declared outside
            ' the device loop, so the at-most-one rule for speak entries holds across all devices
            ' in one search, not just per device.
            Dim speak_refs As New HashSet(Of Integer)()

            ' Entries whose value is Nothing are skipped and produce no result.
            For Each kvp As DictionaryEntry In Scheduler.Global_Lists.DeviceListSL
                Dim d As DeviceClass = DirectCast(kvp.Value, DeviceClass)
                If Not d Is Nothing Then

                    ' Zero means no match. The ElseIf chain keeps only the first field that
                    ' matches, in this order: ref, name, location, location2, category. The ref
                    ' must equal the phrase exactly, while the other fields only need to contain
                    ' it. Example: for phrase "12", device ref 12 named "Lamp 12" is a device_ref
                    ' match; device ref 125 named "Lamp" matches only if a location or category
                    ' fits.
                    Dim result_type As Global_UtilsHS4.functions.search_result_type = 0

                    ' 1st priority, refs must match
                    If d.HSRef.ToString() = phrase Then
                        result_type = functions.search_result_type.device_ref
                    ElseIf d.HSName.ToLower().Contains(phrase) Then
                        result_type = functions.search_result_type.device_name
                    ElseIf d.HSLocation.ToLower().Contains(phrase) Then
                        result_type = functions.search_result_type.device_location
                    ElseIf d.HSLocation2.ToLower().Contains(phrase) Then
                        result_type = functions.search_result_type.device_location2
                    ElseIf Global_Vars2.gCategories.CategoryMatch(d.HSRef, phrase, True) Then
                        result_type = functions.search_result_type.device_category
                    End If

                    ' Only matching devices get an entry, and only they get the event and group
                    ' scans below.
                    If result_type <> 0 Then
                        Dim item As New functions.search_result_item()

                        item.result_type = result_type
                        item.location = d.HSLocation
                        item.location2 = d.HSLocation2
                        item.ref = d.HSRef
                        item.phrase = phrase

                        ' Parent roots, standalone devices and devices with no relationship count
                        ' as their own root. Any other device takes its first associated device as
                        ' root, and that root's name becomes a prefix. Example: child "Battery"
                        ' under root "Front Door" displays as "Front Door Battery". If the root
                        ' lookup returns Nothing, root_ref is still set but no prefix is added.
                        If d.HSRelationship = Enums.eRelationship.Parent_Root Or d.HSRelationship = Enums.eRelationship.Standalone Or d.HSRelationship = Enums.eRelationship.Not_Set Then
                            item.is_root = True
                            item.root_ref = d.HSRef
                        Else
                            If d.HSAssociatedDevices IsNot Nothing AndAlso d.HSAssociatedDevices.Count > 0 Then
                                item.root_ref = d.HSAssociatedDevices(0)
                                Dim root = DirectCast(Scheduler.Global_Utils.GetDeviceByRef(item.root_ref), DeviceClass)
                                If root IsNot Nothing Then
                                    item.display_name = root.HSName & " "
                                End If
                            End If
                        End If

                        ' Appended rather than assigned, so the device name follows any root-name
                        ' prefix set above.
                        item.display_name &= d.HSName

                        ' The device entry goes in before its event and group entries, which keeps
                        ' them next to each other in the list.
                        functions.search_results.Add(item)

                        ' The action and action-condition scans sit inside the triggers check, so
                        ' an event whose GetAll returns Nothing is not checked for actions or
                        ' conditions either.
                        For Each ev As EventClass In events

                            Dim triggers As EvTrig_BASE() = ev.Triggers.GetAll()
                            If triggers IsNot Nothing Then
                                For Each t As EvTrig_BASE In triggers
                                    If Scheduler.Global_Vars2.EventManager.CheckTriggerForDevice(t, d.HSRef) Then
                                        item = New functions.search_result_item()

                                        item.result_type = functions.search_result_type.events
                                        item.result_sub_type = functions.search_result_sub_type.event_reference_trigger
                                        item.display_name = ev.Name
                                        item.ref = ev.evRef
                                        ' Trigger matches are the only event entries that carry
                                        ' the event's group id.
                                        item.event_group_id = ev.EvGroup.Ref
                                        item.phrase = phrase

                                        functions.search_results.Add(item)
                                        ' Stops at the first trigger that refers to the device, so
                                        ' each event adds at most one trigger entry per device.
                                        Exit For
                                    End If
                                Next

                                For Each act As Scheduler.Classes.EvAct_BASE In ev.GetEventActions()
                                    If Scheduler.Global_Vars2.EventManager.CheckActionForDevice(act, d.HSRef) Then
                                        item = New functions.search_result_item()

                                        item.result_type = functions.search_result_type.events
                                        item.result_sub_type = functions.search_result_sub_type.event_reference_action
                                        item.display_name = ev.Name
                                        item.ref = ev.evRef
                                        item.phrase = phrase

                                        functions.search_results.Add(item)
                                        ' This stops at the first action that refers to the
                                        ' device. Speak matches below do not stop the loop, but each
                                        ' event gets at most one speak entry. A speak match before
                                        ' a device match also adds a second entry.
                                        Exit For
                                    Else
                                        ' Check for speak action that contain a device name '
                                        If act.Action_Type = ACTION_TYPE.e_Speak Then
                                            ' The action is cast through Object to the speak type,
                                            ' which is safe here because the cast only runs when
                                            ' Action_Type says the action is a speak action.
                                            Dim ad As EvACT_SPEAK = DirectCast(CObj(act), EvACT_SPEAK)
                                            ' Speak text is compared with the search phrase, not
                                            ' with the device, so an event can be added here even
                                            ' though this action does not refer to d. Because
                                            ' AndAlso checks the text first, speak_refs records
                                            ' only events that actually produced an entry.
                                            If ad.speak_string.ToLower().Contains(phrase.ToLower()) AndAlso speak_refs.Add(ev.evRef) Then
                                                item = New functions.search_result_item()

                                                item.result_type = functions.search_result_type.events
                                                item.result_sub_type = functions.search_result_sub_type.event_reference_action
                                                item.display_name = ev.Name
                                                item.ref = ev.evRef
                                                item.phrase = phrase

                                                functions.search_results.Add(item)
                                            End If
                                        End If

                                    End If
                                Next

                                ' Action conditions are checked with the same trigger test, but
                                ' they are reported with the action sub-type. Exit For limits this
                                ' to one entry per event per device.
                                For Each tr As EvTrig_BASE In ev.GetAllActionConditions()
                                    If Scheduler.Global_Vars2.EventManager.CheckTriggerForDevice(tr, d.HSRef) Then
                                        item = New functions.search_result_item()

                                        item.result_type = functions.search_result_type.events
                                        item.result_sub_type = functions.search_result_sub_type.event_reference_action
                                        item.display_name = ev.Name
                                        item.ref = ev.evRef
                                        item.phrase = phrase

                                        functions.search_results.Add(item)
                                        Exit For
                                    End If
                                Next
                            End If
                        Next

                        ' Group global conditions and global actions are checked separately, so
                        ' one group can appear twice for a device: once for conditions and once
                        ' for actions.
                        If event_groups IsNot Nothing Then
                            For Each grp As Classes.EventGroup In event_groups
                                If Scheduler.Global_Vars2.EventManager.CheckGroupGlobalConditionsForDevice(grp, d.HSRef) Then
                                    item = New functions.search_result_item()

                                    item.result_type = functions.search_result_type.event_group_global_conditions
                                    item.display_name = grp.Group
                                    item.ref = grp.Ref
                                    item.phrase = phrase

                                    functions.search_results.Add(item)
                                Else
                                    ' HS3 compatibility: root devices also match through their associated devices
                                    If d.HSRelationship = Enums.eRelationship.Parent_Root Then
                                        If d.HSAssociatedDevices IsNot Nothing AndAlso d.HSAssociatedDevices.Count > 0 Then
                                            For Each assoc_id As Integer In d.HSAssociatedDevices
                                                If Scheduler.Global_Vars2.EventManager.CheckGroupGlobalConditionsForDevice(grp, assoc_id) Then
                                                    item = New functions.search_result_item()

                                                    item.result_type = functions.search_result_type.event_group_global_conditions
                                                    item.display_name = grp.Group
                                                    item.ref = grp.Ref
                                                    item.phrase = phrase

                                                    functions.search_results.Add(item)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If

                                ' This check runs whether or not the conditions check above
                                ' matched.
                                If Scheduler.Global_Vars2.EventManager.CheckGroupGlobalActionsForDevice(grp, d.HSRef) Then
                                    item = New functions.search_result_item()

                                    item.result_type = functions.search_result_type.event_group_global_actions
                                    item.display_name = grp.Group
                                    item.ref = grp.Ref
                                    item.phrase = phrase

                                    functions.search_results.Add(item)
                                Else
                                    ' HS3 compatibility: root devices also match through their associated devices
                                    If d.HSRelationship = Enums.eRelationship.Parent_Root Then
                                        If d.HSAssociatedDevices IsNot Nothing AndAlso d.HSAssociatedDevices.Count > 0 Then
                                            For Each assoc_id As Integer In d.HSAssociatedDevices
                                                If Scheduler.Global_Vars2.EventManager.CheckGroupGlobalActionsForDevice(grp, assoc_id) Then
                                                    item = New functions.search_result_item()

                                                    item.result_type = functions.search_result_type.event_group_global_actions
                                                    item.display_name = grp.Group
                                                    item.ref = grp.Ref
                                                    item.phrase = phrase

                                                    functions.search_results.Add(item)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If

                            Next


                        End If

                    End If
                End If
            Next

            ' The name pass does not depend on device matches, so a group found through a device
            ' can appear again here.
            If event_groups IsNot Nothing Then
                For Each grp As Classes.EventGroup In event_groups
                    If grp.Group.ToLower().Contains(phrase) Then
                        Dim item As New functions.search_result_item()

                        item.result_type = functions.search_result_type.event_group
                        item.display_name = grp.Group
                        item.ref = grp.Ref
                        item.phrase = phrase

                        functions.search_results.Add(item)
                    End If
                Next
            End If

            ' Event-name matches leave result_sub_type at its default, which is how they differ
            ' from device-reference entries.
            If events IsNot Nothing Then
                For Each ev As EventClass In events
                    If ev.Name.ToLower().Contains(phrase) Then
                        Dim item As New functions.search_result_item()

                        item.result_type = functions.search_result_type.events
                        item.display_name = ev.Name
                        item.ref = ev.evRef
                        item.phrase = phrase

                        functions.search_results.Add(item)
                    End If
                Next
            End If

            ' Counters carry no ref, so the result identifies them only by name.
            Dim counter_list As clsCOUNTER() = Scheduler.Global_Vars2.EventManager.GetCounters()

            If counter_list IsNot Nothing Then
                If counter_list IsNot Nothing Then

                    For Each counter As clsCOUNTER In counter_list
                        If counter.CounterName.ToLower().Contains(phrase) Then
                            Dim item As New functions.search_result_item()

                            item.result_type = functions.search_result_type.counter
                            item.display_name = counter.CounterName
                            item.phrase = phrase

                            functions.search_results.Add(item)
                        End If
                    Next
                End If
            End If

            ' Like counters, timers are identified in the results only by name.
            Dim timer_list As clsTIMER() = Scheduler.Global_Vars2.EventManager.GetTimers()
            If timer_list IsNot Nothing Then
                If timer_list IsNot Nothing Then

                    For Each timer As clsTIMER In timer_list
                        If timer.TimerName.ToLower().Contains(phrase) Then
                            Dim item As New functions.search_result_item()

                            item.result_type = functions.search_result_type.timer
                            item.display_name = timer.TimerName
                            item.phrase = phrase

                            functions.search_results.Add(item)
                        End If
                    Next
                End If
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sets the shared functions.user before dispatching, so the handlers below see the current
    ''' user. Root-level pages go to a handler chosen by page name. Nested paths go to a plug-in
    ''' when it has registered the page, and otherwise to GetPage.
    ''' </summary>
    Public Overrides Function postBackProc(ByRef state As StateObject, QueryString As String) As String
        Dim user_name As String = state.UserName

        Global_UtilsHS4.functions.user = user_name
        Dim htmlPage As String = state.htmlpage
        Dim fromDefaultRoot As Boolean = True
        ' htmlPage is reduced to its last path segment. The page counts as root-level when it has
        ' no slash or only a leading one. Example: "/setup.html" has its last slash at index 0, so
        ' it is root-level with page "setup.html". "myplugin/config" has it at index 8, so it is
        ' not root-level and the page becomes "config".
        If htmlPage.Contains("/") Then
            fromDefaultRoot = (htmlPage.LastIndexOf("/") = 0)
            htmlPage = htmlPage.Substring(htmlPage.LastIndexOf("/") + 1)
        End If
        If fromDefaultRoot Then
            Dim parts As System.Collections.Specialized.NameValueCollection = Nothing
            ' The parsed values are used both for the camera tab ids just below and for the setup
            ' actions further down.
            parts = HttpUtility.ParseQueryString(QueryString)
            ' These two tab ids tell the client to open the cameras page on a given tab. They
            ' return the base result at once and skip the page dispatch.
            If Not Scheduler.Global_Utils.StringIsNullOrEmpty(parts("id")) Then
                Select Case parts("id")
                    Case "recordings-tab-md"
                        pageCommands.Add("newpage", "cameras.html?tab=recordings")

                        Return MyBase.postBackProc(state, QueryString)

                    Case "live-tab-md"
                        pageCommands.Add("newpage", "cameras.html?tab=live")

                        Return MyBase.postBackProc(state, QueryString)

                End Select
            End If
            ' The page name is lowered before matching. An unlisted page runs no handler and falls
            ' through to the base class at the end.
            Select Case htmlPage.ToLower()
                Case "linuxtools.html"
                    LinuxToolsPost(state, QueryString)
                Case "newpass.html"
                    NewPassPost(state, QueryString)
                Case "backup.html"
                    BackupPost(state, QueryString)
                Case "system.html"
                    SystemPost(state, QueryString)
                Case "editscript.html"
                    EditScriptPost(state, QueryString)
                Case "register.html"
                    RegisterPost(state, QueryString)
                Case "wizard_settings.html"
                    WizardSettingsPost(state, QueryString)
                Case "events.html"
                    EventsPost(state, QueryString)
                ' Only this case and the plug-in wrapper case catch exceptions, returning the
                ' message as the response text. Exceptions from the other handlers propagate to
                ' the caller.
                Case "event.html", "group_conditions.html"
                    Try
                        EventPost(state, QueryString)
                    Catch ex As Exception
                        Return (ex.Message)
                    End Try
                Case "plugins.html"
                    PluginsPost(state, QueryString)
                Case "shop.html"
                    ShopPost(state, QueryString)
                Case "cameras.html"
                    CamerasPost(state, QueryString)
                Case "recordings.html"
                    RecordingsPost(state, QueryString)
                Case "log.html"
                    LogPost(state, QueryString)
                Case "timerscounters.html"
                    TimersCountersPost(state, QueryString)
                Case "energy.html"
                    EnergyPost(state, QueryString)
                Case "runscript.html"
                    RunscriptPost(state, QueryString)
                Case "plugwrapper.html"
                    'handle post data vs. returned HTML
                    Try
                        PluginPost(state, QueryString)
                    Catch ex As Exception
                        Return (ex.Message)
                    End Try
                Case "devices.html", "search.html"
                    DevicesPost(state, QueryString)
                Case "devprop.html"
                    DevpropPost(state, QueryString)
                Case "setup.html"

                    ''''''''''''''''''''''''''''
                    ' Settings
                    ''''''''''''''''''''''''''''

                    Select Case parts("action")
                        ' The selected tab is stored in shared state, so it persists across
                        ' postbacks. A later post without change_tab still reaches the last
                        ' selected tab's handler.
                        Case "change_tab"
                            If parts("id") IsNot Nothing Then
                                functions.setup_tab_selected_id = parts("id")
                            End If
                            Exit Select
                        ' Asks the client to reload the page.
                        Case "refresh"
                            pageCommands.Add("REFRESH", "TRUE")
                            Exit Select
                    End Select

                    ' VB Select cases never fall through, so the "cameras" case ends without Exit
                    ' Select just as the others do.
                    Select Case functions.setup_tab_selected_id
                        Case "categories"
                            SetupCategories(state, QueryString)
                            Exit Select
                        Case "cameras"
                            SetupCameras(state, QueryString)

                        Case "users"
                            SetupUsers(state, QueryString)
                        Case "general"
                            SetupGeneral(state, QueryString)
                        ' These tabs have no handler of their own and share the generic settings
                        ' handler.
                        Case "network", "email", "voice", "labs", "custom", "labsform"
                            SetupJustSettings(state, QueryString)
                            Exit Select
                    End Select

                    ''''''''''''''''''''''''''''

                Case "dashboard.html"
                    DashboardPost(state, QueryString)
                Case "notifications.html"
                    NotificationPost(state, QueryString)
            End Select
        Else

            Dim navigation_string As String = state.htmlpage
            ' root_name is the first path segment, while htmlPage is the last. Example: for
            ' "myplugin/sub/page.html", root_name is "myplugin" and htmlPage is "page.html".
            Dim root_name As String = state.htmlpage.Split(New [Char]() {"/"c})(0)

            Dim plug As HomeSeer.PluginSdk.IPlugin = Nothing
            Try
                ' Any exception during the plug-in lookup or its postback is swallowed, and
                ' processing continues to the page rendering below.
                plug = CType(Global_Vars2.gHSPI.GetV2PluginByID(root_name).GetInterface(), HomeSeer.PluginSdk.IPlugin)
                If plug IsNot Nothing Then
                    ' A registered page returns the plug-in's own result directly. An unregistered
                    ' page sets a 404 error code but still falls through to the rendering below.
                    If Global_Vars.gWebServer.CheckPluginPageRegistered(plug.Id, htmlPage) Then
                        'this isn't a great idea, except that it solves the problem of displaying page after returning from submenu
                        Dim test As Integer = QueryString.Length
                        Return plug.PostBackProc(htmlPage, QueryString, state.UserName, state.UserRights)
                    Else
                        state.returnErrorCode = "404"
                    End If
                End If
            Catch ex As Exception
            End Try

            ' An empty htmlPage, from a path ending in "/", skips rendering and goes to the base
            ' class. Otherwise the post data is placed in shared fields for GetPage to read, and
            ' postback_data is reset after rendering.
            If htmlPage <> "" Then
                functions.postback_data = state.post_data.ToString()
                functions._postback_name_values = state.tPair
                Dim result As String = GetPage(state, QueryString)
                functions.postback_data = ""
                Return result
            End If

        End If
        ' Reached by root-level pages after their handler runs, and by nested paths with an empty
        ' page name.
        Return MyBase.postBackProc(state, QueryString)
    End Function

End Class
End Namespace
