Imports System.IO
Imports System.Text
Imports System.Web
Imports HomeSeerAPI
Imports HomeSeerAPI.VSVGPairs
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.PluginSdk.Systems
Imports Scheduler
Imports SyvoNia.Global_UtilsHS4.functions

Namespace SyvoNia
    Partial Public Class Web_UI_BootstrapDefault
        Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

        ''' <summary>
        ''' DevpropPost handles posts from the device properties page. It parses the query string,
        ''' may turn a plugin tab click into a devprop_tab_html request, and then branches on the
        ''' action value. Most branches answer through pageCommands (newpage, REFRESH, warning or
        ''' success popups) or through divToUpdate entries keyed by div id. Several of them read or
        ''' write per-session and page-level state, such as SessionsList, edit_pair_ref,
        ''' edit_vgpair_ref, edit_pair_index and pair_expanded_ref.
        ''' </summary>
        Private Sub DevpropPost(ByRef state As Scheduler.StateObject, querystring As String)

            ' refid stays 0 when no ref is posted. Some branches replace it later, for example
            ' with a posted childref.
            Dim refid As Integer
            Dim webcontext As String

            Dim parts As Collections.Specialized.NameValueCollection = Nothing
            ' ParseQueryString decodes the values, and a key that was not posted reads back as
            ' Nothing. That is why most branches test a field with IsNot Nothing or
            ' StringIsNullOrEmpty before they use it.
            parts = HttpUtility.ParseQueryString(querystring)

            If Not parts("ref") Is Nothing Then
                ' A non-numeric ref throws here, outside any Try, so the exception leaves
                ' DevpropPost.
                refid = Convert.ToInt32(parts("ref"))
            End If

            Try
                ' The sessionlocal header gives the key of this browser session in SessionsList.
                ' If reading it throws, webcontext is left as Nothing.
                webcontext = gWebServer.GetHeaderByName(state, "sessionlocal")
            Catch ex As Exception
            End Try

            ' A tab click posts data-toggle=tab and the tab id, but no action. Only plugin tabs
            ' get an action assigned here. A click on a built-in tab leaves action as Nothing, so
            ' no Case below matches and nothing happens.
            If parts("action") Is Nothing Then
                If parts("data-toggle") IsNot Nothing AndAlso parts("data-toggle") = "tab" AndAlso Not parts("id") Is Nothing Then
                    ' Switching tabs collapses any expanded value pair.
                    pair_expanded_ref = 0
                    Dim newdev As Boolean
                    Dim feature As String = ""

                    If Not StringIsNullOrEmpty(parts("newdev")) Then newdev = True
                    If Not StringIsNullOrEmpty(parts("feature")) Then feature = parts("feature")

                    ' device_tabs is called with the posted ref, newdev flag and feature. A plugin
                    ' tab with the clicked id turns the request into devprop_tab_html for that
                    ' tab. Unless the id is one of settings, features, status or events, the
                    ' request then reaches the Case Else branch of that action.
                    For Each tab As tabitem In device_tabs(parts("ref"), newdev, feature)
                        If tab.id = parts("id") Then
                            If tab.is_plugin_tab = True Then
                                parts.Add("tab", parts("id"))
                                parts("action") = "devprop_tab_html"
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If

            ' Most Cases wrap their work in their own Try with an empty or logging catch. Several
            ' add REFRESH after End Try, so the page reloads even when the work failed.
            Select Case parts("action")
                Case "create_event_action", "create_event_trigger"
                    Try
                        ' The new event targets the posted feature ref, or the page's device ref
                        ' when no feature is posted.
                        Dim feature As Integer = refid

                        If Not StringIsNullOrEmpty(parts("feature")) Then
                            feature = Convert.ToInt32(parts("feature"))
                        End If

                        Dim evg As Classes.EventGroup = Nothing

                        Try
                            ' The group is looked up by name. Whether the lookup returns Nothing
                            ' or throws, a new group with that name is created and added.
                            evg = EventManager.GetEvGroup("Added From Device")
                        Catch ex As Exception
                            evg = Nothing
                        End Try

                        If evg Is Nothing Then
                            evg = New Classes.EventGroup
                            evg.Group = "Added From Device"
                            EventManager.AddGroup(evg)
                        End If

                        If evg IsNot Nothing Then
                            Dim ev As New Classes.EventClass

                            ' GenEvRef supplies the new event's reference. The same number links
                            ' the device action to the event and appears in the events URL at the
                            ' end.
                            ev.evRef = EventManager.GenEvRef
                            ev.SetEvGroup = evg.Ref
                            ev.sType = ""
                            ev.Name = "New Event"

                            ' A new event always has auto-add media cleared. It starts disabled
                            ' only when gNewEventDisabled is set.
                            ev.Misc_Clear(Classes.evMISC.bAutoAddMedia)

                            If gNewEventDisabled = True Then ev.Misc_Set(Classes.evMISC.bDisabled)

                            ' An action request gets a device action for the feature, paired with
                            ' a manual trigger that is flagged to control the device and to act as
                            ' a group trigger.
                            If parts("action") = "create_event_action" Then
                                Dim evAction As New Classes.EvACT_DEVICE

                                ' dvRef is read back from a CAPIControl constructed with the
                                ' feature ref.
                                Dim ctrl As New CAPI.CAPIControl(feature)

                                Dim action As New Classes.EvACT_DEVICE.clsDevAction

                                action.dvRef = ctrl.Ref

                                evAction.DVAdd(action)

                                evAction.evRef = ev.evRef

                                ' The device action goes into the first conditional action list,
                                ' Item(0), of the new event.
                                ev.ConditionalActions.Item(0).Add(evAction)

                                Dim evTrigBase As New Classes.EvTrig_MANUAL

                                evTrigBase.Misc_Set(Classes.evTrigMISC.bControlsDevice)

                                evTrigBase.Misc_Set(Classes.evTrigMISC.bGroupTrigger)

                                ev.Triggers.Add(evTrigBase, -1)

                                EventManager.AddEvent(ev, True)
                            Else

                                ' A trigger request instead gets a device value trigger with
                                ' TriggerSubType 1. Its device is set by passing the feature ref
                                ' as text to ProcessPostSelectDevice.
                                Dim evTrigBase As New Classes.EvTrig_DEVICE_VALUE

                                evTrigBase.Misc_Set(Classes.evTrigMISC.bControlsDevice)
                                evTrigBase.Misc_Set(Classes.evTrigMISC.bGroupTrigger)

                                Dim trigDev As Classes.EvTrig_DEVICE_VALUE = evTrigBase

                                trigDev.TriggerSubType = 1

                                trigDev.ProcessPostSelectDevice(feature.ToString)

                                ev.Triggers.Add(evTrigBase, -1)

                                EventManager.AddEvent(ev, True)
                            End If

                            ' Both branches end by opening the new event on the events page by its
                            ' evRef. Any exception skips this step and leaves the page as it was.
                            pageCommands.Add("newpage", "events.html?ref=" & ev.evRef.ToString & "&subpage=event.html")
                        End If
                    Catch ex As Exception
                    End Try
                Case "tab_changed"
                    Try
                        ' The device page URL is rebuilt from the refid field, not ref, and from
                        ' the new tab. A posted feature is kept. For example, refid=12 and
                        ' tab=status give devices.html?ref=12&subpage=devprop&tab=status.
                        Dim fromreturn As String = "devices.html?ref=" & parts("refid") & "&subpage=devprop&tab=" & parts("tab")

                        If Not StringIsNullOrEmpty(parts("feature")) Then
                            fromreturn = fromreturn & "&feature=" & parts("feature")
                        End If
                        pageCommands.Add("newpage", fromreturn)
                    Catch ex As Exception
                    End Try
                Case "discard_changes"

                    Try
                        ' Unsaved ordering and visibility edits are dropped by recopying the
                        ' device's DisplayPriority into DisplayPriorityTemp as new card objects.
                        ' Later edits to the temp list therefore never touch the saved cards. The
                        ' posted refid text is compared with tempdev.ref through VB conversion.
                        Dim refstr As String = parts("refid")

                        For Each tempdev In SessionsList(webcontext).Devices
                            If tempdev.ref = refstr Then
                                tempdev.DisplayPriorityTemp = New List(Of Classes.Model.Devices.FeatureDisplayPriorityCard)
                                If Not tempdev.DisplayPriority Is Nothing Then
                                    For Each priority In tempdev.DisplayPriority
                                        Dim pclone As New Classes.Model.Devices.FeatureDisplayPriorityCard
                                        pclone.Ref = priority.Ref
                                        pclone.DisplayType = priority.DisplayType
                                        tempdev.DisplayPriorityTemp.Add(pclone)
                                    Next
                                End If
                                Exit For
                            End If
                        Next

                        ' Discarding also leaves value-pair edit mode.
                        edit_pair_ref = 0

                        Dim tab As String = parts("tab")
                    Catch ex As Exception
                    End Try

                Case "save_display_options"
                    Try
                        ' Only the session's temporary list changes here. Display types are
                        ' written to the devices by save_features_order.
                        Dim anyChanged As Boolean = False
                        ' featureref is converted to Integer implicitly, so a non-numeric value
                        ' throws and the tab is not redrawn. group1 holds the chosen radio option.
                        Dim optionRef As Integer = parts("featureref")
                        Dim option1 As String = parts("group1")
                        For Each tempdev In SessionsList(webcontext).Devices
                            If tempdev.ref = refid Then
                                Dim tempDisplayPriority = tempdev.DisplayPriorityTemp
                                Dim priorityType As Integer
                                ' The radio values map to display type 0 for normal, 1 for
                                ' important and 2 for hidden, as the commented DisplayType names
                                ' show. Any other value gives -1 and leaves the list unchanged.
                                Select Case option1
                                    Case "option-normal"
                                        priorityType = 0 'DisplayType.Visible
                                        anyChanged = True
                                    Case "option-important"
                                        priorityType = 1 'DisplayType.Prioritized
                                        anyChanged = True
                                    Case "option-hidden"
                                        'option sets hidden, but check that at least 1 item remains visible
                                        Dim visibleCount As Integer = 0
                                        ' This counts the cards already at display type 2. When
                                        ' that count equals the list size minus one, the request
                                        ' is refused with a warning. For example, with 4 features
                                        ' of which 3 are at type 2, 3 = 4 - 1, so a fourth cannot
                                        ' be set to 2.
                                        For Each tempPriority As Classes.Model.Devices.FeatureDisplayPriorityCard In tempdev.DisplayPriorityTemp
                                            If tempPriority.DisplayType = 2 Then
                                                visibleCount += 1
                                            End If
                                        Next
                                        If visibleCount = tempdev.DisplayPriorityTemp.Count - 1 Then
                                            pageCommands.Add("popwarningmessage", "You are attempting to hide all features. You must leave at least one feature visible.")
                                            ' Exit For leaves the device loop here. The priority
                                            ' update below is skipped, and anyChanged stays False.
                                            Exit For
                                        Else
                                            priorityType = 2 'DisplayType.Hidden
                                            anyChanged = True
                                        End If
                                    Case Else
                                        priorityType = -1
                                End Select
                                ' Only the first card whose Ref equals featureref is changed.
                                ' anyChanged is set for any recognised option, even when the card
                                ' already had that type.
                                If priorityType >= 0 Then
                                    For Each tempPriority As Classes.Model.Devices.FeatureDisplayPriorityCard In tempDisplayPriority
                                        If tempPriority.Ref = optionRef Then
                                            tempPriority.DisplayType = priorityType
                                            Exit For
                                        End If
                                    Next
                                End If
                                Exit For
                            End If
                        Next
                        ' The features tab is always redrawn into the featurestabhtml div.
                        ' changed=true is added to the template query only when an option was
                        ' recognised.
                        Dim queryStr As String = "ref=" & parts("ref") & "&tab=features"
                        If anyChanged Then queryStr += "&changed=true"
                        Dim featuresTabHtml = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\devprop_tab_features.html")), queryStr, "")
                        divToUpdate.Add("featurestabhtml", featuresTabHtml)
                    Catch ex As Exception
                    End Try
                Case "move_up", "move_down"
                    Try
                        refid = Convert.ToInt32(parts("ref"))
                        ' index is the card's zero-based position in the temp list. The client
                        ' must not send move_up for index 0 or move_down for the last index.
                        ' Either one reads outside the list, the exception is swallowed, and the
                        ' tab is not redrawn.
                        Dim index As Integer = parts("index")
                        For Each tempdev In SessionsList(webcontext).Devices
                            If tempdev.ref = refid Then
                                Dim tempDisplayPriority = tempdev.DisplayPriorityTemp
                                'move the element up or down
                                Dim newDisplayPriority As New List(Of Classes.Model.Devices.FeatureDisplayPriorityCard)
                                ' The new list starts as a copy of the temp list. The swap below
                                ' writes only into the copy and reads only the original, so it
                                ' needs no temporary variable.
                                For i As Integer = 0 To tempDisplayPriority.Count - 1
                                    newDisplayPriority.Add(tempDisplayPriority.Item(i))
                                Next
                                Dim changed As Boolean = False
                                ' The card at index trades places with its neighbour. For example,
                                ' move_up with index 2 puts old item 2 at position 1 and old item
                                ' 1 at position 2. An index that matches no position leaves
                                ' changed False, but the tab is still redrawn.
                                For i As Integer = 0 To tempDisplayPriority.Count - 1
                                    If i = index Then
                                        If parts("action") = "move_up" Then
                                            newDisplayPriority.Item(i - 1) = tempDisplayPriority.Item(i)
                                            newDisplayPriority.Item(i) = tempDisplayPriority.Item(i - 1)
                                            changed = True
                                        Else
                                            newDisplayPriority.Item(i + 1) = tempDisplayPriority.Item(i)
                                            newDisplayPriority.Item(i) = tempDisplayPriority.Item(i + 1)
                                            changed = True
                                        End If
                                        Exit For
                                    End If
                                Next
                                tempdev.DisplayPriorityTemp = newDisplayPriority
                                Dim queryStr As String = "ref=" & parts("ref") & "&tab=features"
                                If changed = True Then
                                    queryStr += "&changed=true"
                                End If
                                Dim featuresTabHtml = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\devprop_tab_features.html")), queryStr, "")
                                divToUpdate.Add("featurestabhtml", featuresTabHtml)
                                Exit For
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                Case "reorder_feature"
                    Try
                        refid = Convert.ToInt32(parts("ref"))
                        For Each tempdev In SessionsList(webcontext).Devices
                            If tempdev.ref = refid Then
                                Dim tempDisplayPriority = tempdev.DisplayPriorityTemp
                                ' order lists 1-based positions in the current temp list, in their
                                ' new order. For example, "3,1,2" moves the third card to the top.
                                ' Positions that are left out drop those cards, and repeated
                                ' positions duplicate a card. An out-of-range or non-numeric
                                ' position throws and leaves the temp list unchanged.
                                Dim order() As String = parts("order").Split(","c)
                                Dim newDisplayPriority As New List(Of Classes.Model.Devices.FeatureDisplayPriorityCard)
                                For Each i In order
                                    Dim item As Integer = Convert.ToInt32(i)
                                    newDisplayPriority.Add(tempDisplayPriority.Item(item - 1))
                                Next
                                tempdev.DisplayPriorityTemp = newDisplayPriority
                                ' A reorder always marks the features tab as changed.
                                Dim queryStr As String = "ref=" & parts("ref") & "&tab=features&changed=true"
                                Dim featuresTabHtml = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\devprop_tab_features.html")), queryStr, "")
                                divToUpdate.Add("featurestabhtml", featuresTabHtml)
                                Exit For
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                Case "save_features_order"
                    Try
                        Dim dv As Classes.DeviceClass
                        ' An unknown device ref skips the whole save without a message.
                        dv = GetDeviceByRef(refid)
                        If dv IsNot Nothing Then
                            For Each tempdev In SessionsList(webcontext).Devices
                                If tempdev.ref = refid Then
                                    Dim index As Integer = 1
                                    ' The limit check runs before anything is written. Only
                                    ' prioritized cards whose feature still exists are counted. A
                                    ' feature with CAPI controls counts 2 and one without counts
                                    ' 1, and a total above 5 shows a warning and returns.
                                    Dim vis_count As Integer = 0
                                    Dim pr_count As Integer = 0
                                    'save the order
                                    For Each p In tempdev.DisplayPriorityTemp
                                        Dim lrdv As Classes.DeviceClass = GetDeviceByRef(p.Ref)
                                        If lrdv IsNot Nothing Then
                                            If p.DisplayType = Classes.Model.Devices.PriorityDisplayType.Prioritized Then
                                                If CAPIGetAllControls(lrdv, True).Count > 0 Then 'has features
                                                    vis_count += 1
                                                Else
                                                    pr_count += 1
                                                End If
                                                ' Two controllable features plus one without
                                                ' controls give 1 + 2*2 = 5, which is allowed. One
                                                ' more feature without controls makes 6, and the
                                                ' save is refused.
                                                If pr_count + (vis_count * 2) > 5 Then
                                                    pageCommands.Add("popwarningmessage", "Too many features are selected!")
                                                    Return
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' Positions start at 1 and advance for every card, so a card
                                    ' whose device is missing still uses up its number. For
                                    ' example, if the second card's device is gone, the third card
                                    ' still gets DisplayIndex 3.
                                    For Each p In tempdev.DisplayPriorityTemp
                                        Dim lrdv As Classes.DeviceClass = GetDeviceByRef(p.Ref)
                                        If lrdv IsNot Nothing Then
                                            lrdv.DisplayIndex = index
                                            lrdv.DisplayType = p.DisplayType
                                        End If
                                        index += 1
                                    Next
                                    ' devices is called with the current sort mode and True. The
                                    ' session's temp list is then rebuilt from DisplayPriority,
                                    ' and the features tab is redrawn without changed=true.
                                    devices(sort_mode_current, True)
                                    ResetDevicePriorityTemp(refid, webcontext)
                                    pageCommands.Add("popsuccessmessage", "Changes saved.")
                                    'refresh
                                    Dim featuresTabHtml = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\devprop_tab_features.html")), "ref=" & parts("ref") & "&tab=features", "")
                                    divToUpdate.Add("featurestabhtml", featuresTabHtml)
                                    Exit For
                                End If
                            Next
                        End If
                    Catch ex As Exception
                    End Try
                Case "returntofeatureslist"
                    ' The browser is sent back to the device's features tab.
                    Dim direction As Integer = 0
                    pageCommands.Add("newpage", "devices.html?ref=" & refid.ToString & "&subpage=devprop&tab=features")
                Case "devprop_tab_html"
                    ' Only the four built-in tab names load a local template. Every other tab
                    ' value is treated as a plugin tab id.
                    Dim tab As String = parts("tab")
                    Select Case tab
                        Case "settings", "features", "status", "events"
                            Dim html As String = ""

                            Try
                                ' When this session has no entry yet, current_session is set to it
                                ' and devices(0, False) is called before the entry is read. If the
                                ' entry is still missing, the lookup throws, and the catch puts
                                ' the error text into the tab.
                                If Not SessionsList.ContainsKey(webcontext) Then
                                    current_session = webcontext
                                    devices(0, False)
                                End If
                                For Each tempdev In SessionsList(webcontext).Devices
                                    If tempdev.ref = refid Then
                                        ' Loading a built-in tab always resets the temp list from
                                        ' the saved DisplayPriority. Unsaved reorder or visibility
                                        ' edits are lost whenever a tab is reloaded.
                                        tempdev.DisplayPriorityTemp = New List(Of Classes.Model.Devices.FeatureDisplayPriorityCard)
                                        If Not tempdev.DisplayPriority Is Nothing Then
                                            For Each priority In tempdev.DisplayPriority
                                                Dim pclone As New Classes.Model.Devices.FeatureDisplayPriorityCard
                                                pclone.Ref = priority.Ref
                                                pclone.DisplayType = priority.DisplayType
                                                tempdev.DisplayPriorityTemp.Add(pclone)
                                            Next
                                        End If
                                        Exit For
                                    End If
                                Next
                                ' Users who fail the level 2 rights check get the text "No Access"
                                ' in the tab. When a feature is posted, the settings tab loads the
                                ' features template instead. The template name comes from the tab
                                ' value, which the Select limits to the four names, and the whole
                                ' query string is passed through.
                                If user_access_by_rights(2, state.UserName) Then
                                    Dim dev_tab As String = parts("tab")
                                    If Not StringIsNullOrEmpty(parts("feature")) And dev_tab = "settings" Then
                                        dev_tab = "features"
                                    End If
                                    html = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\devprop_tab_" & dev_tab & ".html")), querystring, "")
                                Else
                                    html = "No Access"
                                End If
                            Catch ex As Exception
                                html = "Error generating tab: " & ex.Message
                            End Try

                            ' The div id is the tab name followed by tabhtml, for example
                            ' featurestabhtml. This is the same div the ordering and display
                            ' actions above redraw.
                            divToUpdate.Add(parts("tab") & "tabhtml", html)
                        Case Else
                            Try
                                ' The plugin tab list is rebuilt with the posted ref, newdev and
                                ' feature, and ids are compared case-insensitively. Tabs flagged
                                ' as HS3 plugin tabs are skipped. A tab id with no matching V2
                                ' plugin adds nothing.
                                Dim selecteddevice As String = parts("tab")
                                If Not StringIsNullOrEmpty(selecteddevice) Then
                                    Dim newdev As Boolean
                                    Dim feature As String = ""

                                    If Not StringIsNullOrEmpty(parts("newdev")) Then newdev = True
                                    If Not StringIsNullOrEmpty(parts("feature")) Then feature = parts("feature")

                                    For Each devtab As tabitem In device_tabs(parts("ref"), newdev, feature)
                                        If devtab.id.ToLower = selecteddevice.ToLower Then
                                            If devtab.is_plugin_tab = True Then
                                                If devtab.is_hs3_plugin_tab Then
                                                    Continue For
                                                End If
                                                Dim plugin = gHSPI.GetV2PluginByID(devtab.id)
                                                If plugin IsNot Nothing Then
                                                    Dim devref As Integer
                                                    'if feature column contains a string integer of a ref other than 0 use that as the device ref instead.
                                                    If feature <> "" AndAlso plugin.PluginInterface.SupportsConfigFeature Then
                                                        ' A feature value that is not a number throws here.
                                                        ' The bare catch then leaves the plugin div
                                                        ' unchanged.
                                                        devref = Convert.ToInt32(feature)
                                                    Else
                                                        devref = refid

                                                    End If
                                                    ' The plugin returns its page as JSON. The JSON is
                                                    ' parsed, cached in DeviceConfigPageCache under
                                                    ' devref, and rendered to HTML from indent level 0.
                                                    Dim tabjson As String = plugin.PluginInterface.GetJuiDeviceConfigPage(devref)
                                                    Dim html As String = ""
                                                    Try
                                                        Dim tabpage = HomeSeer.Jui.Views.Page.FromJsonString(tabjson)
                                                        plugin.DeviceConfigPageCache(devref) = tabpage

                                                        Dim jui As New Text.StringBuilder(tabpage.ToHtml(0))

                                                        ' A footer with a Save button is appended. Its
                                                        ' plugin and devref attributes carry the plugin id
                                                        ' and the device ref the page was built for.
                                                        jui.Append("<div class='modal-footer mt-3'>")
                                                        jui.AppendLine()
                                                        jui.Append(String.Format("<button type='button' class='btn btn-success jui-button-save' id='save_device_config' plugin='{0}' devref='{1}'>Save</button>", plugin.PluginId, devref))
                                                        jui.AppendLine()
                                                        jui.Append("</div>")

                                                        html = jui.ToString()
                                                    Catch ex2 As Exception
                                                        ' If the JSON cannot be parsed, the parse error is
                                                        ' shown in the tab instead.
                                                        html = "Error with device config page JSON: " & ex2.Message
                                                    End Try

                                                    ' Each plugin tab has its own div, named
                                                    ' plugintabhtml_ followed by the tab id. The loop
                                                    ' does not stop at a match, so every tab with a
                                                    ' matching id is handled.
                                                    divToUpdate.Add("plugintabhtml_" & devtab.id, html)
                                                End If
                                            End If

                                        End If
                                    Next

                                End If
                            Catch
                            End Try
                    End Select

                Case "add_category"
                    Try

                        ' The category is found by the GUID in id but added to the device by its
                        ' name. A posted childref sends the change to that child instead of the
                        ' page device. An unknown GUID does nothing, and this branch sends no
                        ' refresh.
                        Dim catid As String = parts("id")
                        Dim devref As String = parts("childref")
                        If Not (StringIsNullOrEmpty(devref)) Then
                            refid = Convert.ToInt32(parts("childref"))
                        End If
                        Dim cat As clsCategoryManager.category = gCategories.GetCategoryByGUID(catid)
                        If cat IsNot Nothing Then
                            Try
                                gCategories.AddCategoryToDevice(refid, cat.Name)
                            Catch ex As Exception
                            End Try
                        End If
                    Catch
                    End Try
                Case "remove_category"
                    Try

                        ' Removal reads the GUID from the guid field, not from id. A child ref is
                        ' handled as in add_category, and a page refresh is always requested.
                        Dim catid As String = parts("guid")
                        Dim devref As String = parts("childref")
                        If Not (StringIsNullOrEmpty(devref)) Then
                            refid = Convert.ToInt32(parts("childref"))
                        End If
                        Dim cat As clsCategoryManager.category = gCategories.GetCategoryByGUID(catid)
                        If cat IsNot Nothing Then
                            Try
                                gCategories.RemoveCategoryFromDevice(refid, cat.Name)
                            Catch ex As Exception
                            End Try
                        End If
                        pageCommands.Add("REFRESH", "TRUE")
                    Catch
                    End Try
                Case "expand_collapse"
                    ' The posted aria-expanded state drives this branch. Expanding stores childref
                    ' as the expanded pair. Collapsing clears both the expanded pair and any pair
                    ' being edited. Without aria-expanded, nothing changes.
                    If Not parts("aria-expanded") Is Nothing Then
                        If parts("aria-expanded") = "true" Then
                            ' This conversion is outside any Try, so a non-numeric childref throws
                            ' out of DevpropPost.
                            Dim pair_ref As Integer = Convert.ToInt32(parts("childref"))
                            pair_expanded_ref = pair_ref
                        Else
                            pair_expanded_ref = 0
                            edit_pair_ref = 0
                        End If
                    End If
                Case "save_range_graphic_options"
                    Try
                        ' The range text options are written to the legacy graphic pair whose
                        ' range start, range end and value equal those of the status graphic at
                        ' index. A matching single-value pair is left as it is.
                        Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                        Dim dv As Classes.DeviceClass
                        dv = GetDeviceByRef(pair_ref)
                        If dv IsNot Nothing Then
                            Dim index As Integer = Convert.ToInt32(parts("index"))
                            Dim sg As StatusGraphic = get_sgpair(pair_ref, index)
                            Dim vgpairs As VGPair() = dv.VGPairs.GetAllPairs
                            'Want to find which pair this is for
                            For Each p In vgpairs
                                If p.Range Is Nothing Then
                                    If sg.RangeMax = p.RangeEnd And sg.RangeMin = p.RangeStart And sg.Value = p.Value Then
                                    End If
                                Else
                                    If sg.RangeMax = p.Range.RangeEnd And sg.RangeMin = p.Range.RangeStart And sg.Value = p.Value Then
                                        p.Range.RangeStatusPrefix = parts("prefix")
                                        p.Range.RangeStatusSuffix = parts("suffix")
                                        ' A missing decimals field converts to 0. A non-numeric
                                        ' one throws, and the device is then not saved.
                                        p.Range.RangeStatusDecimals = Convert.ToInt32(parts("decimals"))
                                        ' The additional-data checkbox is read as True when the
                                        ' field is posted with any non-empty value and False when
                                        ' it is absent.
                                        If Not StringIsNullOrEmpty(parts("has_addition_data")) Then
                                            p.HasAdditionalData = True
                                        Else
                                            p.HasAdditionalData = False
                                        End If
                                    End If
                                End If
                            Next
                            ' The same flag is also set on the status graphic returned by
                            ' get_sgpair.
                            If Not StringIsNullOrEmpty(parts("has_addition_data")) Then
                                sg.HasAdditionalData = True
                            Else
                                sg.HasAdditionalData = False
                            End If
                            ' This branch saves the device and raises a device change event, but
                            ' sends no refresh.
                            Global_Utils.SaveDevice(dv)
                            Global_Utils.SetConfigChangeEvent(EConfigChangeTarget.Device, 0, pair_ref, EConfigChangeAction.Changed, "Device Range Options Changed")
                        End If
                    Catch ex As Exception

                    End Try
                Case "save_range_options"
                    Try
                        ' The posted fields are written straight onto the value/status pair at
                        ' index, and Render takes the number from vsp_control_use. The refresh
                        ' after the Try is sent even when the save fails.
                        Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                        Dim dv As Classes.DeviceClass
                        dv = GetDeviceByRef(pair_ref)
                        If dv IsNot Nothing Then
                            Dim index As Integer = Convert.ToInt32(parts("index"))
                            Dim vsp As VSPair = get_vspair(pair_ref, index)
                            vsp.RangeStatusPrefix = parts("prefix")
                            vsp.RangeStatusSuffix = parts("suffix")
                            vsp.RangeStatusDecimals = Convert.ToInt32(parts("decimals"))
                            vsp.Render = Convert.ToInt32(parts("vsp_control_use"))
                            If Not StringIsNullOrEmpty(parts("has_addition_data")) Then
                                vsp.HasAdditionalData = True
                            Else
                                vsp.HasAdditionalData = False
                            End If

                            ' include_values follows the same checkbox rule: True when posted with
                            ' a value, False when absent.
                            If Not StringIsNullOrEmpty(parts("include_values")) Then
                                vsp.IncludeValues = True
                            Else
                                vsp.IncludeValues = False
                            End If
                            Global_Utils.SaveDevice(dv)
                            Global_Utils.SetConfigChangeEvent(EConfigChangeTarget.Device, 0, pair_ref, EConfigChangeAction.Changed, "Device Range Options Changed")

                        End If
                    Catch ex As Exception

                    End Try
                    pageCommands.Add("REFRESH", "TRUE")
                Case "new_single_value"
                    Try
                        Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                        Dim dv As Classes.DeviceClass
                        dv = GetDeviceByRef(pair_ref)
                        Dim pair As VSPair = Nothing
                        ' The new pair serves both status and control, is labelled "Change Me" and
                        ' is rendered as a button. Its value is the lowest one from 0 upward that
                        ' no pair with the same control/status already uses. For example, with 0,
                        ' 1 and 2 taken it gets 3.
                        Dim new_pair As New VSPair(ePairStatusControl.Both)
                        new_pair.PairType = VSVGPairType.SingleValue
                        new_pair.Value = 0
                        new_pair.Status = "Change Me"
                        new_pair.Render = HomeSeerAPI.Enums.CAPIControlType.Button

                        Do
                            ' There is no device check before this line, so an unknown pair_ref
                            ' throws here and the catch skips the add.
                            pair = dv.VSPairs.GetPairByValue(new_pair.Value, new_pair.ControlStatus)
                            If pair Is Nothing Then Exit Do
                            ' The search gives up once the value passes 2000000, whether that
                            ' value is taken or not.
                            If new_pair.Value > 2000000 Then Exit Do
                            new_pair.Value += 1
                        Loop
                        Default_VS_Pairs_AddUpdateUtil(dv.VSPairs, new_pair)
                        Global_Utils.SetConfigChangeEvent(EConfigChangeTarget.Device, 0, pair_ref, EConfigChangeAction.Changed, "Device Value Added")
                    Catch

                    End Try
                    pageCommands.Add("REFRESH", "TRUE")
                Case "new_range_value"
                    Try
                        Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                        Dim dv As Classes.DeviceClass
                        dv = GetDeviceByRef(pair_ref)
                        If dv IsNot Nothing Then
                            ' The new range is always 11000 to 11001, whatever ranges the device
                            ' already has. It is converted to a legacy pair before being set.
                            Dim scontrol = New StatusControl(EControlType.Button)
                            scontrol.TargetRange.Min = 11000
                            scontrol.TargetRange.Max = 11001
                            scontrol.IsRange = True
                            dv.VSPairs.SetValue(HomeSeerUtil.Devices.Util.Controls.ToLegacyVsPair(scontrol))

                            Global_Utils.SaveDevice(dv)
                            Global_Utils.SetConfigChangeEvent(EConfigChangeTarget.Device, 0, pair_ref, EConfigChangeAction.Changed, "Device New Range Value Added")

                        End If
                    Catch ex As Exception

                    End Try
                    pageCommands.Add("REFRESH", "TRUE")
                Case "new_single_graphic"
                    Try
                        Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                        Dim dv As Classes.DeviceClass
                        dv = GetDeviceByRef(pair_ref)
                        If dv IsNot Nothing Then
                            Dim value As Double
                            ' Devices at Version 4 or above get a StatusGraphic with nostatus.gif,
                            ' and older devices get a legacy VGPair with custom.gif. In both cases
                            ' the value starts at 0 and rises by 1 until no graphic pair has it.
                            ' For example, with 0 and 1 taken it gets 2. This search has no upper
                            ' limit.
                            If dv.Version >= 4 Then
                                Dim graphic As New StatusGraphic("/images/HomeSeer/status/nostatus.gif", 0.0, "Change Me")

                                Do
                                    If dv.VGPairs.GetPairByValue(graphic.Value) Is Nothing Then Exit Do
                                    graphic.Value += 1
                                Loop

                                value = graphic.Value
                                dv.VGPairs.SetValue(HomeSeerUtil.Devices.Util.Graphics.ToLegacyVgPair(graphic))
                            Else

                                Dim pair As VGPair = Nothing
                                Dim new_pair As New VGPair
                                new_pair.PairType = VSVGPairType.SingleValue
                                new_pair.Set_Value = 0
                                new_pair.Graphic = "/images/HomeSeer/status/custom.gif"

                                Do
                                    pair = dv.VGPairs.GetPairByValue(new_pair.Value)
                                    If pair Is Nothing Then Exit Do
                                    new_pair.Set_Value = new_pair.Value + 1
                                Loop
                                value = new_pair.Value
                                Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, new_pair)
                            End If
                            ' The new value is looked up in the sorted graphic list. Setting
                            ' edit_vgpair_ref and edit_pair_index to the device and its sorted
                            ' position puts that graphic into the edit state that edit_vgpair
                            ' tests.
                            Dim sort_pairs As List(Of clsSort) = sort_vgpairs(pair_ref)
                            Dim pair_index As Integer = 0
                            For Each p As clsSort In sort_pairs
                                If p.compare_value = value Then
                                    edit_vgpair_ref = pair_ref
                                    edit_pair_index = p.index
                                    Exit For
                                End If
                                pair_index += 1
                            Next

                            Global_Utils.SaveDevice(dv)
                            Global_Utils.SetConfigChangeEvent(EConfigChangeTarget.Device, 0, pair_ref, EConfigChangeAction.Changed, "Device Graphic Value Added")

                        End If
                    Catch ex As Exception

                    End Try
                    pageCommands.Add("REFRESH", "TRUE")
                Case "new_range_graphic"
                    Try
                        Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                        Dim dv As Classes.DeviceClass
                        dv = GetDeviceByRef(pair_ref)
                        If dv IsNot Nothing Then
                            Dim new_pair As New VGPair
                            new_pair.PairType = VSVGPairType.Range
                            ' The first range tried is 0 to 1. While GetPairByValue finds a pair
                            ' at new_pair.Value, both ends move up by 1.
                            new_pair.RangeStart = 0
                            new_pair.RangeEnd = 1
                            new_pair.Graphic = "/images/HomeSeer/status/custom.gif"

                            'Check if we can find a free range for the graphic.
                            Dim freeRange As Double = new_pair.RangeStart
                            Dim success As Boolean
                            Do
                                Dim pair As VGPair = Nothing
                                pair = dv.VGPairs.GetPairByValue(new_pair.Value)
                                If pair Is Nothing Then Exit Do
                                ' If the pair found is a range ending above 500000, the search
                                ' stops and the range becomes 0 to 100.
                                If pair.PairType = VSVGPairType.Range And pair.RangeEnd > 500000 Then
                                    'An infinite range already exists. Set the ranges to start at 0.
                                    new_pair.RangeStart = 0
                                    new_pair.RangeEnd = 100
                                    Exit Do
                                End If

                                new_pair.RangeStart += 1
                                new_pair.RangeEnd += 1
                            Loop

                            ' Devices at Version 4 or above get a StatusGraphic over the found
                            ' range with custom.gif, and older devices add the legacy pair
                            ' directly.
                            If dv.Version >= 4 Then
                                Dim range As New HomeSeer.PluginSdk.Devices.ValueRange(new_pair.RangeStart, new_pair.RangeEnd)
                                Dim sg As New StatusGraphic("/images/HomeSeer/status/custom.gif", range)
                                success = dv.VGPairs.SetValue(HomeSeerUtil.Devices.Util.Graphics.ToLegacyVgPair(sg))
                            Else
                                success = Default_VG_Pairs_AddUpdateUtil(dv.VGPairs, new_pair)
                            End If

                            ' A False result only shows a warning. The device is still saved, and
                            ' edit_vgpair_ref is still set to this device.
                            If Not success Then
                                pageCommands.Add("popwarningmessage", "Unable to add range, could not find a free range to add. Adjust current ranges first to create space.")
                            End If
                            edit_vgpair_ref = pair_ref
                            Global_Utils.SaveDevice(dv)
                            Global_Utils.SetConfigChangeEvent(EConfigChangeTarget.Device, 0, pair_ref, EConfigChangeAction.Changed, "Device Range Graphic Added")
                        End If
                    Catch ex As Exception

                    End Try
                    pageCommands.Add("REFRESH", "TRUE")
                Case "delete_vsp_pair"
                    Try
                        Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                        Dim index As Integer = Convert.ToInt32(parts("index"))
                        ' get_vspair finds the pair by its index. A missing device or pair skips
                        ' the delete, but the refresh is still sent.
                        Dim vsp As VSPair = get_vspair(pair_ref, index)
                        Dim dv As Classes.DeviceClass
                        dv = GetDeviceByRef(pair_ref)
                        If dv IsNot Nothing AndAlso vsp IsNot Nothing Then
                            ' Each pair is cleared by its key, which is the range start for ranges
                            ' and the value otherwise, using the Clear method that matches the
                            ' pair's control/status kind.
                            If vsp.PairType = VSVGPairType.Range Then
                                Select Case vsp.ControlStatus
                                    Case ePairStatusControl.Both
                                        dv.VSPairs.ClearBothOnlyValue(vsp.RangeStart)
                                    Case ePairStatusControl.Control
                                        dv.VSPairs.ClearControlOnlyValue(vsp.RangeStart)
                                    Case ePairStatusControl.Status
                                        dv.VSPairs.ClearStatusOnlyValue(vsp.RangeStart)
                                End Select
                            Else
                                Select Case vsp.ControlStatus
                                    Case ePairStatusControl.Both
                                        dv.VSPairs.ClearBothOnlyValue(vsp.Value)
                                    Case ePairStatusControl.Control
                                        ' For single values, a control-only or status-only clear
                                        ' that returns False falls back to clearing the value as
                                        ' Both.
                                        If Not dv.VSPairs.ClearControlOnlyValue(vsp.Value) Then dv.VSPairs.ClearBothOnlyValue(vsp.Value)
                                    Case ePairStatusControl.Status
                                        If Not dv.VSPairs.ClearStatusOnlyValue(vsp.Value) Then dv.VSPairs.ClearBothOnlyValue(vsp.Value)
                                End Select
                            End If
                            Global_Utils.SaveDevice(dv)
                            Global_Utils.SetConfigChangeEvent(EConfigChangeTarget.Device, 0, pair_ref, EConfigChangeAction.Changed, "Device Value Pair Deleted")
                        End If
                    Catch
                    End Try
                    pageCommands.Add("REFRESH", "TRUE")
                Case "set_vsgimage"
                    Try
                        ' The ref and index come from the dialog fields. The image is a file name
                        ' under /images/HomeSeer/status/.
                        Dim pair_ref As Integer = Convert.ToInt32(parts("dlg_pair_ref"))
                        Dim index As Integer = Convert.ToInt32(parts("dlg_pair_index"))
                        Dim dv As Classes.DeviceClass
                        dv = GetDeviceByRef(pair_ref)
                        If dv IsNot Nothing Then
                            If dv.Version >= 4 Then
                                Dim pair As StatusGraphic = get_sgpair(pair_ref, index)
                                Dim legacyvgp As VGPair

                                ' On Version 4 devices the legacy pair is found by the graphic's
                                ' range minimum or its value. If none is found, setting Graphic
                                ' throws, so nothing is saved and no refresh is sent, because the
                                ' refresh sits inside the Try.
                                If pair.IsRange Then
                                    'Set legacy vgpair as range
                                    legacyvgp = dv.VGPairs.GetPairByValue(pair.TargetRange.Min)
                                Else
                                    legacyvgp = dv.VGPairs.GetPairByValue(pair.Value)
                                End If

                                legacyvgp.Graphic = "/images/HomeSeer/status/" & parts("image")
                            Else
                                'legacy
                                Dim new_pair As VGPair = get_vgpair(pair_ref, index)
                                Dim pair As VGPair
                                If new_pair.PairType = VSVGPairType.Range Then
                                    pair = dv.VGPairs.GetPairByValue(new_pair.RangeStart)
                                Else
                                    pair = dv.VGPairs.GetPairByValue(new_pair.Value)
                                End If
                                ' The legacy path skips the change when no pair is found, but it
                                ' still saves the device and refreshes.
                                If pair IsNot Nothing Then
                                    pair.Graphic = "/images/HomeSeer/status/" & parts("image")
                                End If
                            End If
                            Global_Utils.SaveDevice(dv)
                            Global_Utils.SetConfigChangeEvent(EConfigChangeTarget.Device, 0, pair_ref, EConfigChangeAction.Changed, "Device Value Image Set")
                            pageCommands.Add("REFRESH", "TRUE")
                        End If
                    Catch ex As Exception

                    End Try
                Case "delete_vgp_pair"
                    Try

                        Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                        Dim index As Integer = Convert.ToInt32(parts("index"))
                        Dim dv As Classes.DeviceClass
                        dv = GetDeviceByRef(pair_ref)
                        Dim value As Double
                        Dim found_value As Boolean = False
                        ' Exit Try skips the rest of the branch when the device is unknown. The
                        ' refresh after End Try is still sent.
                        If dv Is Nothing Then Exit Try
                        If dv.Version >= 4 Then
                            Dim pair As StatusGraphic = get_sgpair(pair_ref, index)
                            If pair IsNot Nothing Then
                                ' Range graphics are keyed by their minimum, and single graphics
                                ' by their value.
                                If pair.IsRange Then
                                    value = pair.RangeMin 'If not valid, the clear does nothing
                                Else
                                    value = pair.Value
                                End If
                                found_value = True
                            End If

                            If dv IsNot Nothing AndAlso found_value Then
                                ' When ClearValue by that key returns False, the legacy pairs are
                                ' searched for a range that starts at the same value. That pair's
                                ' RangeStart is then used for a second clear.
                                If Not dv.VGPairs.ClearValue(value) Then
                                    'Might be erroring with infinite range, clear range start by the end
                                    Dim vgpairsLegacy As VGPair() = dv.VGPairs.GetAllPairs()
                                    For Each legacyPair In vgpairsLegacy
                                        If legacyPair.Range IsNot Nothing AndAlso legacyPair.Range.RangeStart = value Then
                                            dv.VGPairs.ClearValue(legacyPair.RangeStart)
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        Else
                            'Legacy
                            Dim new_pair As VGPair = get_vgpair(pair_ref, index)
                            If new_pair IsNot Nothing Then
                                If new_pair.PairType = VSVGPairType.Range Then
                                    value = new_pair.RangeStart
                                Else
                                    value = new_pair.Value
                                End If
                                found_value = True
                            End If
                            If dv IsNot Nothing AndAlso found_value Then
                                dv.VGPairs.ClearValue(value)
                            End If
                        End If

                        ' The device is saved and the change event raised even when no pair was
                        ' found for the index.
                        Global_Utils.SaveDevice(dv)
                        Global_Utils.SetConfigChangeEvent(EConfigChangeTarget.Device, 0, pair_ref, EConfigChangeAction.Changed, "Device Status Graphic Deleted")

                    Catch
                    End Try
                    pageCommands.Add("REFRESH", "TRUE")
                Case "edit_vgp_cancel"
                    Try
                        ' Graphic edit mode is left without saving any posted fields.
                        edit_vgpair_ref = 0
                        pageCommands.Add("REFRESH", "TRUE")
                    Catch
                    End Try
                Case "edit_vgpair"
                    'saves the change and closes. Originally would also close when you change another value
                    Try
                        ' This one action covers three cases, keyed on edit_vgpair_ref. If it is
                        ' 0, edit mode starts for the posted pair. A different pair_ref switches
                        ' edit mode to that pair and reloads the device page, and Exit Sub skips
                        ' the refresh. The same pair_ref ends edit mode and saves the posted
                        ' fields.
                        If edit_vgpair_ref = 0 Then
                            'not in edit mode, enter edit mode
                            edit_pair_index = parts("index")
                            edit_vgpair_ref = parts("pair_ref")
                        Else
                            'already in edit mode, done editing.
                            Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                            If pair_ref <> edit_vgpair_ref Then
                                'opens a different one
                                edit_pair_index = parts("index")
                                edit_vgpair_ref = parts("pair_ref")
                                pageCommands.Add("newpage", "devices.html?ref=" & refid.ToString & "&subpage=devprop")
                                Exit Sub
                            Else
                                edit_vgpair_ref = 0
                                Dim index As Integer = Convert.ToInt32(parts("index"))

                                Dim dv As Classes.DeviceClass
                                dv = GetDeviceByRef(pair_ref)
                                If dv IsNot Nothing Then
                                    If dv.Version >= 4 Then
                                        Dim modifiedValue As StatusGraphic = get_sgpair(pair_ref, index)
                                        If modifiedValue IsNot Nothing Then
                                            ' The original range minimum and value are kept before
                                            ' the new fields are applied, because the old legacy
                                            ' pair must be found and cleared under its old key.
                                            Dim rangeMin As Double = modifiedValue.RangeMin
                                            Dim orignialValue = modifiedValue.Value

                                            ' Range max, range min and label are taken from the
                                            ' form only when posted. A missing field leaves that
                                            ' property unchanged.
                                            If Not StringIsNullOrEmpty(parts("vsg_range_max")) Then
                                                modifiedValue.RangeMax = Convert.ToDouble(parts("vsg_range_max"))
                                            End If
                                            If Not StringIsNullOrEmpty(parts("vsg_range_min")) Then
                                                modifiedValue.RangeMin = Convert.ToDouble(parts("vsg_range_min"))
                                            End If
                                            Dim label As String = parts("vsg_label")
                                            If label IsNot Nothing Then
                                                modifiedValue.Label = parts("vsg_label")
                                            End If

                                            ' Need to search for the v3 vgpair to modify
                                            Dim vgpairsLegacy As VGPair() = dv.VGPairs.GetAllPairs()
                                            For Each legacyPair In vgpairsLegacy
                                                ' For a single-value graphic, every legacy single
                                                ' pair with the original value is cleared. For a
                                                ' range graphic, only the first legacy range that
                                                ' starts at the original minimum is cleared.
                                                If legacyPair.PairType = VSVGPairType.SingleValue And Not modifiedValue.IsRange Then
                                                    If legacyPair.Value = orignialValue Then
                                                        dv.VGPairs.ClearValue(orignialValue)
                                                    End If
                                                Else
                                                    If legacyPair.Range IsNot Nothing AndAlso legacyPair.Range.RangeStart = rangeMin And modifiedValue.IsRange Then
                                                        dv.VGPairs.ClearValue(rangeMin)
                                                        Exit For
                                                    End If
                                                End If
                                            Next

                                            ' The value is always replaced here. A missing
                                            ' vsg_value converts to 0, and a non-numeric one
                                            ' throws, with the catch writing the message to the
                                            ' console.
                                            modifiedValue.Value = Convert.ToDouble(parts("vsg_value"))


                                            ' The edited graphic is converted back to a legacy
                                            ' pair and set, which stores it under its new key.
                                            dv.VGPairs.SetValue(HomeSeerUtil.Devices.Util.Graphics.ToLegacyVgPair(modifiedValue))
                                        End If
                                    Else
                                        Dim new_pair As VGPair
                                        Dim legacy_pair As VGPair = get_vgpair(pair_ref, index)
                                        ' On legacy devices, each posted key field is applied by
                                        ' clearing the pair under its current key, changing the
                                        ' key and setting the pair again. The range end is not a
                                        ' key, so it is only assigned.
                                        If legacy_pair.PairType = VSVGPairType.Range Then
                                            new_pair = dv.VGPairs.GetPairByValue(legacy_pair.RangeStart)
                                        Else
                                            new_pair = dv.VGPairs.GetPairByValue(legacy_pair.Value)
                                        End If
                                        If Not StringIsNullOrEmpty(parts("vsg_value")) Then
                                            dv.VGPairs.ClearValue(new_pair.Value)
                                            new_pair.Set_Value = Convert.ToDouble(parts("vsg_value"))
                                            dv.VGPairs.SetValue(new_pair)
                                        End If
                                        If Not StringIsNullOrEmpty(parts("vsg_range_min")) Then
                                            dv.VGPairs.ClearValue(new_pair.RangeStart)
                                            new_pair.RangeStart = Convert.ToDouble(parts("vsg_range_min"))
                                            dv.VGPairs.SetValue(new_pair)
                                        End If
                                        If Not StringIsNullOrEmpty(parts("vsg_range_max")) Then
                                            new_pair.RangeEnd = Convert.ToDouble(parts("vsg_range_max"))
                                        End If
                                    End If
                                    Global_Utils.SaveDevice(dv)
                                    Global_Utils.SetConfigChangeEvent(EConfigChangeTarget.Device, 0, pair_ref, EConfigChangeAction.Changed, "Device Status Graphic Changed")
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        Console.WriteLine("Error saving VG pair: " & ex.Message)
                    End Try
                    pageCommands.Add("REFRESH", "TRUE")
                Case "edit_cancel"
                    Try
                        ' Value-pair edit mode is left without saving any posted fields.
                        edit_pair_ref = 0
                        pageCommands.Add("REFRESH", "TRUE")
                    Catch
                    End Try

                Case "edit_pair"
                    'saves the change and closes. Originally would also close when you change another value
                    Try
                        ' This is the same three-way toggle as edit_vgpair, applied to
                        ' value/status pairs through edit_pair_ref.
                        If edit_pair_ref = 0 Then
                            'not in edit mode, enter edit mode
                            edit_pair_index = parts("index")
                            edit_pair_ref = parts("pair_ref")

                        Else
                            'already in edit mode, done editing.
                            Dim pair_ref As Integer = Convert.ToInt32(parts("pair_ref"))
                            If pair_ref <> edit_pair_ref Then
                                'opens a different one
                                edit_pair_index = parts("index")
                                edit_pair_ref = parts("pair_ref")

                                pageCommands.Add("newpage", "devices.html?ref=" & refid.ToString & "&subpage=devprop")
                                Exit Sub

                            Else
                                edit_pair_ref = 0
                                Dim index As Integer = Convert.ToInt32(parts("index"))
                                Dim dv As Classes.DeviceClass
                                dv = GetDeviceByRef(pair_ref)
                                If dv IsNot Nothing Then
                                    Dim new_pair As VSPair = get_vspair(pair_ref, index)
                                    If Not StringIsNullOrEmpty(parts("vsp_value")) Then
                                        ' A new value is refused when another pair already has it.
                                        ' For example, changing a pair from 5 to 3 while 3 exists
                                        ' shows a warning and loads default?dvref with the device
                                        ' ref. A match on the pair's own current value is ignored,
                                        ' because the list is not in value order.
                                        Dim pairs As VSPair() = dv.VSPairs.GetAllPairs()
                                        Dim vsp_value As Double = Convert.ToDouble(parts("vsp_value"))
                                        For Each p As VSPair In pairs
                                            If p.Value = vsp_value Then
                                                If p.Value = new_pair.Value Then
                                                    'value hasn't changed (they aren't in value order)
                                                Else
                                                    'value already exists
                                                    pageCommands.Add("popwarningmessage", "Value already exists. Please delete the current value first or choose a different value.")
                                                    pageCommands.Add("newpage", "default?dvref=" & dv.HSRef.ToString)
                                                    Exit Sub
                                                End If
                                            End If
                                        Next
                                        ' The pair is cleared under its old value before the value
                                        ' changes, and it is set again under the new value by the
                                        ' final SetValue.
                                        dv.VSPairs.ClearValue(new_pair.Value)
                                        new_pair.Value = vsp_value
                                    End If
                                    ' Status, control use and the render row, column and span are
                                    ' applied only when posted and non-empty. CInt on a
                                    ' non-numeric field throws, and the catch logs it to the
                                    ' console.
                                    If Not StringIsNullOrEmpty(parts("vsp_status")) Then new_pair.Status = parts("vsp_status")
                                    If Not StringIsNullOrEmpty(parts("vsp_control_use")) Then new_pair.ControlUse = CInt(parts("vsp_control_use"))
                                    If Not StringIsNullOrEmpty(parts("vsp_row")) Then new_pair.Render_Location.Row = CInt(parts("vsp_row"))
                                    If Not StringIsNullOrEmpty(parts("vsp_column")) Then new_pair.Render_Location.Column = CInt(parts("vsp_column"))
                                    If Not StringIsNullOrEmpty(parts("vsp_column_span")) Then new_pair.Render_Location.ColumnSpan = CInt(parts("vsp_column_span"))
                                    If Not StringIsNullOrEmpty(parts("vsp_control_status")) Then
                                        If dv.Version >= 4 Then
                                            'Don't set control/status if >=4, as 'template' vsps may be set to control only which shouldn't be saved.
                                        Else
                                            dv.VSPairs.ChangePairStatusControl(new_pair, CInt(parts("vsp_control_status")))
                                        End If
                                    End If
                                    If Not StringIsNullOrEmpty(parts("vsp_range_start")) Then
                                        ' Changing the range start works the same way: the pair is
                                        ' cleared under its old start, given the new start, and
                                        ' set again.
                                        dv.VSPairs.ClearValue(new_pair.RangeStart)
                                        new_pair.RangeStart = Convert.ToDouble(parts("vsp_range_start"))
                                        dv.VSPairs.SetValue(new_pair)
                                    End If
                                    If Not StringIsNullOrEmpty(parts("vsp_range_end")) Then new_pair.RangeEnd = Convert.ToDouble(parts("vsp_range_end"))
                                    'save 'rangestart to remove old key and set new key or change end
                                    dv.VSPairs.SetValue(new_pair)
                                    Global_Utils.SaveDevice(dv)
                                    Global_Utils.SetConfigChangeEvent(EConfigChangeTarget.Device, 0, pair_ref, EConfigChangeAction.Changed, "Device Value Status Changed")
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        Console.WriteLine("Error in DevpropPost edit_pair: " & ex.Message)
                    End Try
                    pageCommands.Add("REFRESH", "TRUE")
                Case "edit_notes"
                    Try

                        ' A posted childrefnote targets that child device instead of the page
                        ' device. A refresh is requested only when the note actually changes.
                        Dim newnote As String = parts("device_note")

                        If newnote IsNot Nothing Then

                            Dim dv As Classes.DeviceClass
                            If Not StringIsNullOrEmpty(parts("childrefnote")) Then
                                dv = GetDeviceByRef(Convert.ToInt32(parts("childrefnote")))
                            Else
                                dv = GetDeviceByRef(refid)
                            End If
                            If dv IsNot Nothing Then

                                If dv.HSUserNote <> newnote Then
                                    dv.HSUserNote = newnote
                                    pageCommands.Add("REFRESH", "TRUE")

                                End If
                            End If
                        End If

                    Catch ex As Exception

                    End Try

                Case "update_note_text"

                    Try
                        ' The device's usernote property is returned in RawData, not through a div
                        ' or page command.
                        Dim notetext As String = device_prop(parts("refid"), "usernote")

                        RawData = notetext

                    Catch ex As Exception

                    End Try

                Case "save_device_properties"
                    'checks all the variables and saves.
                    Try
                        Dim usechildref As Boolean
                        Dim dv As Classes.DeviceClass
                        ' A posted childref makes the child device the target. usechildref then
                        ' also decides where the browser goes after saving.
                        If Not StringIsNullOrEmpty(parts("childref")) Then
                            'changing a child device
                            dv = GetDeviceByRef(Convert.ToInt32(parts("childref")))
                            usechildref = True
                        Else
                            'changing main device, the ref on the page
                            dv = GetDeviceByRef(refid)
                        End If
                        If dv IsNot Nothing Then
                            ' The ?. operator gives Nothing for fields that were not posted. Each
                            ' property below changes only when its field was sent and differs from
                            ' the current value, and posted values are trimmed.
                            Dim name As String = parts("name")?.Trim

                            Dim location As String = parts("location")?.Trim

                            Dim location2 As String = parts("location2")?.Trim

                            Dim voicecommand As String = parts("voice_command")?.Trim

                            Dim note As String = parts("usernote")?.Trim

                            Dim device_type_string As String = parts("device_type_string")?.Trim

                            Dim tab As String = parts("fromtab")

                            If (device_type_string IsNot Nothing) AndAlso device_type_string <> dv.HSDevice_Type_String Then
                                dv.HSDevice_Type_String = device_type_string
                            End If

                            If (name IsNot Nothing) AndAlso name <> dv.HSName Then dv.SetPropertyByType(EProperty.Name, name)

                            ' The old locations are kept so that a root device's features that
                            ' shared them follow the change. For example, when the root moves from
                            ' Kitchen to Den, a feature at Kitchen becomes Den and a feature at
                            ' Garage stays.
                            Dim old_location As String = dv.HSLocation
                            Dim old_location2 As String = dv.HSLocation2

                            If (location IsNot Nothing) AndAlso location <> dv.HSLocation Then dv.SetPropertyByType(EProperty.Location, location)
                            If (location2 IsNot Nothing) AndAlso location2 <> dv.HSLocation2 Then dv.SetPropertyByType(EProperty.Location2, location2)

                            If dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                                If (dv.HSAssociatedDevices IsNot Nothing) AndAlso (dv.HSAssociatedDevices.Count > 0) Then
                                    For Each assocDevice As Integer In dv.HSAssociatedDevices
                                        Dim v2dv As Classes.DeviceClass = GetDeviceByRef(assocDevice)

                                        If v2dv IsNot Nothing Then
                                            If v2dv.HSLocation = old_location Then
                                                If v2dv.HSLocation <> location Then v2dv.HSLocation = location
                                            End If
                                            If v2dv.HSLocation2 = old_location2 Then
                                                If v2dv.HSLocation2 <> location2 Then v2dv.HSLocation2 = location2
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                            If voicecommand IsNot Nothing Then
                                If dv.HSVoiceCommand <> voicecommand Then dv.HSVoiceCommand = voicecommand
                            End If

                            If note IsNot Nothing Then
                                If dv.HSUserNote <> note Then dv.HSUserNote = note
                            End If

                            'misc values as checkboxes
                            Call SetClearDvMisc(dv, 512, parts)
                            Call SetClearDvMisc(dv, 1024, parts)
                            Call SetClearDvMisc(dv, 8388608, parts)
                            Call SetClearDvMisc(dv, 4194304, parts)
                            Call SetClearDvMisc(dv, 8192, parts)
                            Call SetClearDvMisc(dv, 2097152, parts)
                            Call SetClearDvMisc(dv, 32, parts)
                            Call SetClearDvMisc(dv, 128, parts)
                            Call SetClearDvMisc(dv, 1048576, parts)
                            Call SetClearDvMisc(dv, 4096, parts)
                            Call SetClearDvMisc(dv, 8, parts)

                            ' Every posted key that starts with user_ and has a non-empty value
                            ' adds the text after user_ to the access list. For example,
                            ' user_admin=on and user_guest=on give "admin|guest". Once Any is in
                            ' the list, the check on each pass shrinks the list to just Any.
                            Dim userlist As New ArrayList
                            For i As Integer = 0 To parts.Count - 1
                                Dim value As String
                                Dim key = parts.GetKey(i)
                                If key Is Nothing Then
                                    Continue For
                                End If
                                value = parts(key)

                                If StringIsNullOrEmpty(value) Then
                                    Continue For
                                End If

                                value = value.Trim()

                                If key.StartsWith("user_") Then
                                    userlist.Add(key.Substring(5))
                                End If

                                If userlist.Contains("Any") Then
                                    userlist.Clear()
                                    userlist.Add("Any")
                                End If
                            Next

                            Dim userlistjoined As String = String.Join("|", userlist.ToArray())

                            ' An empty list leaves HSUserAccess as it was, so unticking every user
                            ' does not clear it.
                            If (userlistjoined <> "") Then
                                If dv.HSUserAccess <> userlistjoined Then
                                    dv.HSUserAccess = userlistjoined
                                    SetConfigChangeEvent(EConfigChangeTarget.Device, 0, dv.HSRef, EConfigChangeAction.Changed, "User Access List Modified")
                                End If
                            End If

                            If Not StringIsNullOrEmpty(parts("select_linked_device")) Then
                                Try
                                    ' -1 removes the linked device, and any positive ref sets it.
                                    ' A value of 0, any other negative number or non-numeric input
                                    ' changes nothing.
                                    Select Case Convert.ToInt32(parts("select_linked_device"))
                                        Case -1
                                            '-1 is to remove the linked device
                                            If dv.HSLinkedDevice <> 0 Then
                                                dv.HSLinkedDevice = 0
                                                SetConfigChangeEvent(EConfigChangeTarget.Device, 0, dv.HSRef, EConfigChangeAction.Changed, "Linked Device Removed")

                                            End If
                                        Case Is > 0
                                            'greater than 0 means add/change linked device

                                            Dim linkeddevice As Integer = Convert.ToInt32(parts("select_linked_device"))

                                            If dv.HSLinkedDevice <> linkeddevice Then
                                                dv.HSLinkedDevice = linkeddevice
                                                SetConfigChangeEvent(EConfigChangeTarget.Device, 0, dv.HSRef, EConfigChangeAction.Changed, "Linked Device Added")

                                            End If

                                    End Select
                                Catch ex As Exception
                                End Try
                            End If

                            ' All categories are removed first and then re-added from every
                            ' non-empty category_ field, whose value is the category name. A post
                            ' with no category fields therefore leaves the device with no
                            ' categories.
                            gCategories.RemoveAllCategoriesFromDevice(dv.HSRef)

                            For i As Integer = 0 To parts.Count - 1

                                Dim value As String
                                Dim key = parts.GetKey(i)
                                If key Is Nothing Then
                                    Continue For
                                End If
                                value = parts(key)

                                If StringIsNullOrEmpty(value) Then
                                    Continue For
                                End If

                                value = value.Trim()

                                If key.StartsWith("category_") Then
                                    gCategories.AddCategoryToDevice(dv.HSRef, value)
                                End If
                            Next

                            Global_Utils.SaveDevice(dv)
                        End If

                        ' After saving, the main device goes back to the device list. A child goes
                        ' to its root's features tab when fromtab is featureslist: the device's
                        ' own ref if it is a root, otherwise its first associated device.
                        If Not usechildref Then
                            pageCommands.Add("newpage", "devices.html")
                        Else
                            Try
                                If Not parts("fromtab") Is Nothing AndAlso parts("fromtab") = "featureslist" Then
                                    If dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root Then
                                        pageCommands.Add("newpage", "devices.html?ref=" & dv.HSRef.ToString & "&subpage=devprop&tab=features")
                                    Else
                                        pageCommands.Add("newpage", "devices.html?ref=" & dv.HSAssociatedDevices(0).ToString & "&subpage=devprop&tab=features")
                                    End If
                                Else
                                    pageCommands.Add("newpage", "devices.html")
                                End If
                            Catch ex As Exception
                            End Try
                        End If
                    Catch ex As Exception
                        Dim stack As New System.Diagnostics.StackTrace()
                        stack = New System.Diagnostics.StackTrace(ex, True)
                        ' The log line adds the line number from the exception's first stack
                        ' frame. Without symbol files, that number is 0.
                        WriteMon(ELogType.Error, "HomeSeer", "Error saving device settings: " & ex.Message & " Line: " & stack.GetFrame(0).GetFileLineNumber.ToString)
                    End Try
                Case "cancel"
                    pageCommands.Add("newpage", "devices.html")
                Case "delete"
                    Try
                        Dim dv As Classes.DeviceClass
                        ' The device is deleted only if it exists, but devices is still called
                        ' with the current sort mode before the browser returns to the list.
                        dv = GetDeviceByRef(refid)
                        If Not dv Is Nothing Then
                            hsiface.DeleteDevice(Convert.ToInt32(refid))
                        End If
                        devices(sort_mode_current, True)
                        pageCommands.Add("newpage", "devices.html")
                    Catch ex As Exception
                    End Try
                Case "delete_child"
                    Try
                        Dim childdev = GetDeviceByRef(parts("childref"))
                        ' Deleting a child is refused when its root, the first of its associated
                        ' devices, has exactly one associated device left. Otherwise the
                        ' navigation is queued first and the child is deleted after it.
                        If childdev IsNot Nothing AndAlso GetDeviceByRef(childdev.HSAssociatedDevices(0)).HSAssociatedDevices.Count = 1 Then
                            pageCommands.Add("popwarningmessage", "Cannot delete the last feature!")
                        Else
                            If childdev IsNot Nothing Then
                                If Not parts("fromtab") Is Nothing AndAlso parts("fromtab") = "featureslist" Then
                                    pageCommands.Add("newpage", "devices.html?ref=" & childdev.HSAssociatedDevices(0).ToString & "&subpage=devprop&tab=features")
                                Else
                                    pageCommands.Add("newpage", "devices.html")
                                End If

                                hsiface.DeleteDevice(Convert.ToInt32(parts("childref")))
                                devices(sort_mode_current, True)

                            Else
                                pageCommands.Add("newpage", "devices.html")
                            End If
                        End If
                    Catch
                    End Try
            End Select
        End Sub

    End Class
End Namespace
