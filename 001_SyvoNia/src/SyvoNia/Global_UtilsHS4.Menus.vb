' Builds the lists that the web front end turns into menus, page tabs and pickers: plugin menu
' entries grouped by plugin, the tab set for a device or feature page, remote speaker clients,
' discovered and manually added cameras, and two recording helpers. plugin_menu_items reads the
' shared link registries gRegLinks and gRegConfLinks and collects each plugin's links into a
' sorted group. It then turns each group into a top item whose "Settings" entry comes last.
' device_tabs adds fixed tabs, then a tab from the plugin that owns the device, then tabs from
' other plugins that offer pages for all devices. Most failures are caught and logged or ignored,
' so callers get whatever was collected before the error.
Imports SyvoNia.Web_Server
Imports HomeSeer.PluginSdk.Logging

Namespace SyvoNia
Partial Module Global_UtilsHS4

    Partial Public NotInheritable Class functions
        Inherits Object

#Region "JSON functions"
        ''' <summary>
        ''' Returns one top item per plugin group. With list_only True, only the group whose first
        ''' entry's plugin name equals plug_name (ignoring case) is returned, so the result has at
        ''' most one item, and an empty plug_name matches nothing. When neither registry has
        ''' entries, the list created on the next line comes back empty. If an exception escapes,
        ''' the partly filled list comes back.
        ''' </summary>
        Public Shared Function plugin_menu_items(Optional list_only As Boolean = False, Optional plug_name As String = "") As List(Of plug_menu_top_item)
            plugin_menu_items = New List(Of plug_menu_top_item)


            Try

                Dim plug_name_ As String = ""
                Dim linktext As String = ""
                Dim link As String = ""
                Dim id As String = ""

                Dim wpdObj As plug_menu_info = Nothing

                Dim plugLinks As List(Of plug_menu_info) = Nothing


                ' Maps the trimmed, lowercased plugin name to that plugin's List(Of
                ' plug_menu_info). Because it is a SortedList, the GetByIndex loops below walk the
                ' groups in key order, not in registration order.
                Dim htLinks As New SortedList

                Dim RegConfLinkName As String = "" ' name of the reg link name which will act as the config page


                If gRegLinks.Count > 0 Or (gRegConfLinks IsNot Nothing AndAlso gRegConfLinks.Count > 0) Then

                    For i As Integer = 0 To gRegLinks.Count - 1

                        Try

                            If gRegLinks.Item(i) Is Nothing Then Continue For

                            Try
                                ' If the name cannot be read, for example because wpdObj is
                                ' Nothing, the name stays empty and the entry is skipped by the
                                ' checks that follow.
                                plug_name_ = gRegLinks.Item(i).wpdObj.plugInName.Trim

                            Catch ex As Exception
                                plug_name_ = ""

                            End Try

                            If (String.IsNullOrEmpty(plug_name_)) Then
                                Continue For
                            End If

                            If (String.IsNullOrEmpty(plug_name_.Trim)) Then
                                Continue For
                            End If

                            Try
                                ' An empty PluginID falls back to the plugin name, so the front
                                ' end always gets a non-empty id for grouping sub menus when the
                                ' read succeeds.
                                id = gRegLinks.Item(i).wpdObj.PluginID

                                If id = "" Then
                                    id = plug_name_
                                End If

                            Catch ex As Exception

                            End Try


                            Try
                                ' Entries without link text are dropped below. The fallback text
                                ' is used only when reading the property throws.
                                linktext = gRegLinks.Item(i).wpdObj.linktext

                            Catch ex As Exception
                                ' No link text
                                linktext = "(No Link Text for " & gRegLinks.Item(i).wpdObj.plugInName & ")"
                            End Try

                            Try
                                link = gRegLinks.Item(i).wpdObj.link
                            Catch ex As Exception
                                link = ""
                            End Try

                            If (String.IsNullOrEmpty(linktext)) Then
                                Continue For
                            End If

                            If (String.IsNullOrEmpty(linktext.Trim)) Then
                                Continue For
                            End If

                            ' A missing link is logged as a warning and the entry is dropped. A
                            ' link that is only whitespace is dropped without a message.
                            If (String.IsNullOrEmpty(link)) Then
                                WriteMon("WARNING", "Plug-in: " & plug_name_ & " provided no link for registered link name: " & linktext)
                                Continue For
                            End If

                            If (String.IsNullOrEmpty(link.Trim)) Then
                                Continue For
                            End If

                            ' Relative links become root-relative: "page.html" becomes
                            ' "/page.html". Links starting with "/", "\", "http:" or "https:" (in
                            ' any case) are kept. The slash is prefixed to the untrimmed value.
                            If Not ((Left(link.Trim(), 1) = "\") Or (Left(link.Trim(), 1) = "/") Or (Left(link.Trim.ToLower(), 5) = "http:") Or (Left(link.Trim.ToLower(), 6) = "https:")) Then
                                link = "/" & link
                            End If

                            ' Instanced plugins get the instance as a query string: link "/page"
                            ' with instance "2" becomes "/page?instance=2".
                            If gRegLinks.Item(i).wpdObj.plugInInstance.Trim <> "" Then
                                ' this link requires a page with an instance tag
                                link = link & "?instance=" & gRegLinks.Item(i).wpdObj.plugInInstance.Trim
                            End If

                            wpdObj = New plug_menu_info
                            wpdObj.sLink = link
                            wpdObj.sPlug = plug_name_
                            wpdObj.sText = linktext
                            wpdObj.id = id ' need this id to help out on the frontend with making sub menus work if they are groupped by plugin.


                            ' Reuses the plugin's existing group or starts a new one. Keys are
                            ' trimmed and lowercased, so "Foo" and "foo" share one group.
                            Try
                                plugLinks = Nothing
                                If htLinks.ContainsKey(plug_name_.Trim.ToLower) Then
                                    plugLinks = htLinks.Item(plug_name_.Trim.ToLower)
                                End If


                            Catch ex As Exception
                                plugLinks = Nothing

                            End Try
                            If plugLinks Is Nothing Then
                                plugLinks = New List(Of plug_menu_info)
                            End If


                            Try
                                ' Pages with JUIPageType 0 are inserted at the front of the group,
                                ' and other pages keep registration order. Several type-0 pages
                                ' end up in reverse order: registrations A (type 1), B (type 0), C
                                ' (type 0) give C, B, A. If the type cannot be read, the page is
                                ' appended.
                                If gRegLinks.Item(i).wpdObj.JUIPageType = 0 Then
                                    plugLinks.Insert(0, wpdObj)
                                Else
                                    plugLinks.Add(wpdObj)
                                End If
                            Catch ex As Exception
                                plugLinks.Add(wpdObj)
                            End Try

                            Try
                                ' Only a new group needs adding. An existing group was changed in
                                ' place, because the dictionary holds the same list reference.
                                If htLinks.Contains(plug_name_.Trim.ToLower) = False Then
                                    htLinks.Add(plug_name_.Trim.ToLower, plugLinks)
                                End If
                            Catch ex As Exception

                            End Try

                        Catch ex As Exception
                            fDEBUG_SERVER("Exception in PlugIn_Menu: " & ex.Message)
                        End Try
                    Next

                    ' check to see if there are any conf links to add to the list
                    If gRegConfLinks IsNot Nothing AndAlso gRegConfLinks.Count > 0 Then

                        ' There are config links to add to the tab collection
                        Dim LastPlug As String = ""
                        Dim LastLinkName As String = ""

                        ' Each config registration becomes a "Config" item at the head of its
                        ' plugin's group. It is skipped when the group already holds the same
                        ' page, which gRegLinks stored with the leading slash added above.
                        Dim rli As System.Collections.IDictionaryEnumerator = gRegConfLinks.GetEnumerator
                        While rli.MoveNext

                            Dim mDE As DictionaryEntry = rli.Current
                            Dim rl As RegLinks = mDE.Value
                            If rl IsNot Nothing Then
                                ' we got one
                                wpdObj = New plug_menu_info
                                Try
                                    wpdObj.sLink = rl.wpdObj.link
                                    wpdObj.sPlug = rl.wpdObj.plugInName
                                    wpdObj.sText = "Config"
                                Catch ex As Exception
                                    ' A config entry whose wpdObj cannot be read is skipped
                                    ' entirely.
                                    Continue While
                                End Try

                                Try
                                    plugLinks = Nothing
                                    If htLinks.ContainsKey(wpdObj.sPlug.Trim.ToLower) Then
                                        plugLinks = htLinks.Item(wpdObj.sPlug.Trim.ToLower)
                                    End If

                                Catch ex As Exception
                                    plugLinks = Nothing
                                End Try
                                If plugLinks Is Nothing Then
                                    plugLinks = New List(Of plug_menu_info)
                                End If


                                Dim ahead As Boolean = False
                                For Each link_obj As plug_menu_info In plugLinks
                                    If link_obj Is Nothing Then Continue For

                                    ' The match depends on the config link having no leading
                                    ' slash: config link "config.html" matches a stored
                                    ' "/config.html". A config link that already starts with "/"
                                    ' compares against "//..." and never matches, so it is added.
                                    If link_obj.sLink = "/" & wpdObj.sLink Then
                                        ahead = True
                                        Exit For
                                    End If

                                Next


                                If ahead = False Then
                                    ' Index 0 puts the Config entry before every registered page
                                    ' in that plugin's menu.
                                    plugLinks.Insert(0, wpdObj)


                                    Try
                                        If htLinks.Contains(wpdObj.sPlug.Trim.ToLower) = False Then
                                            htLinks.Add(wpdObj.sPlug.Trim.ToLower, plugLinks)
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If

                            End If
                        End While

                        If LastPlug <> "" Then
                            ' got a config

                        End If
                    End If

                    ' Generate menu list
                    If list_only Then

                        ' In this mode the loop stops after the first group whose plugin name
                        ' matches plug_name.
                        For loopcount As Integer = 0 To htLinks.Count - 1

                            plugLinks = htLinks.GetByIndex(loopcount)
                            If plugLinks Is Nothing Then Continue For
                            If plugLinks.Count < 1 Then Continue For

                            ' After config links are merged, the first item can be a "Config"
                            ' entry. Its sPlug comes from the config registration's plugin name,
                            ' which has not been trimmed.
                            wpdObj = plugLinks.Item(0)

                            plug_name_ = wpdObj.sPlug

                            If (String.IsNullOrEmpty(plug_name_.Trim)) Then
                                Continue For
                            End If
                            If wpdObj.sPlug.ToLower <> plug_name.ToLower Then
                                Continue For
                            End If

                            Dim pmi As New plug_menu_top_item

                            ' used to handle settings
                            Dim menu_settings As plug_menu_sub_item = Nothing

                            pmi.sub_menu_text = plug_name_
                            ' Unlike the full list below, the top item's id comes from the group's
                            ' first entry rather than from the plugin name.
                            pmi.sub_menu_id = wpdObj.id

                            ' for the single plugin layout
                            For Each wpdObj In plugLinks
                                If wpdObj Is Nothing Then Continue For

                                Dim sub_item As New plug_menu_sub_item

                                sub_item.link = wpdObj.sLink
                                sub_item.text = wpdObj.sText


                                ' An entry titled "Settings" (in any case) is held back and
                                ' appended after all the others, so it ends the sub menu. If a
                                ' group has several, only the last one seen is kept.
                                If wpdObj.sText.ToLower = "settings" Then

                                    menu_settings = sub_item

                                Else
                                    pmi.sub_menu_items.Add(sub_item)
                                End If


                            Next

                            If menu_settings IsNot Nothing Then
                                pmi.sub_menu_items.Add(menu_settings)
                            End If

                            plugin_menu_items.Add(pmi)

                            ' Stops after the matching plugin, so at most one top item is
                            ' returned.
                            Exit For
                        Next


                    Else

                        ' Full mode emits every non-empty group, in the SortedList key order.
                        For loopcount As Integer = 0 To htLinks.Count - 1

                            plugLinks = htLinks.GetByIndex(loopcount)
                            If plugLinks Is Nothing Then Continue For
                            If plugLinks.Count < 1 Then Continue For

                            wpdObj = plugLinks.Item(0)

                            Try
                                plug_name_ = wpdObj.sPlug
                            Catch ex As Exception

                            End Try

                            ' Groups whose first entry has a blank plugin name are left out of the
                            ' menu.
                            If (String.IsNullOrWhiteSpace(plug_name_)) Then
                                Continue For
                            End If


                            Dim pmi As New plug_menu_top_item
                            pmi.sub_menu_text = plug_name_
                            ' In this mode the id is the plugin name, so menu ids here can differ
                            ' from those in list_only mode.
                            pmi.sub_menu_id = plug_name_

                            ' used to handle settings
                            Dim menu_settings As plug_menu_sub_item = Nothing

                            ' for the single plugin layout
                            For Each wpdObj In plugLinks
                                If wpdObj Is Nothing Then Continue For

                                Dim sub_item As New plug_menu_sub_item

                                sub_item.link = wpdObj.sLink
                                sub_item.text = wpdObj.sText


                                If wpdObj.sText.ToLower = "settings" Then

                                    menu_settings = sub_item

                                Else
                                    pmi.sub_menu_items.Add(sub_item)
                                End If


                            Next

                            If menu_settings IsNot Nothing Then
                                pmi.sub_menu_items.Add(menu_settings)
                            End If


                            plugin_menu_items.Add(pmi)

                        Next
                    End If
                    ' Returned only when at least one registry had entries. Otherwise execution
                    ' falls through to End Function, which returns the empty list.
                    Return plugin_menu_items

                End If


            Catch ex As Exception
                ' Errors are logged and the list built so far is returned.
                WriteMon(ELogType.Error, "HomeSeer", "Building plugin menus: " & ex.Message)
            End Try


        End Function

        ''' <summary>
        ''' Builds the tab strip for a device page, or for a feature page when featureref is set. A
        ''' feature page drops the Settings tab and uses the singular "Feature". The order is
        ''' Settings, Features, Events, Status/Graphics, then plugin tabs. A non-numeric ref or
        ''' featureref makes Convert.ToInt32 throw. The outer catch then returns only the fixed tabs
        ''' already added.
        ''' </summary>
        Public Shared Function device_tabs(ref As String, Optional newdev As Boolean = False, Optional featureref As String = "") As List(Of tabitem)
            device_tabs = New List(Of tabitem)

            Try

                If featureref = "" Then

                    Dim t0 As New tabitem
                    t0.name = "Settings"
                    t0.id = "settings"
                    device_tabs.Add(t0)

                End If

                Dim tf As New tabitem
                tf.id = "features"
                If featureref <> "" Then
                    tf.name = "Feature"
                Else
                    tf.name = "Features"
                End If

                device_tabs.Add(tf)

                Dim t2 As New tabitem
                t2.name = "Events"
                t2.id = "events"
                device_tabs.Add(t2)

                Dim t3 As New tabitem
                t3.name = "Status/Graphics"
                t3.id = "status"
                device_tabs.Add(t3)

                Dim dv As Scheduler.Classes.DeviceClass

                If featureref <> "" Then
                    ' A feature page looks up the feature's device record. The ref argument is
                    ' still the device ref that is passed to HasJuiDeviceConfigPage below.
                    dv = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(featureref))
                Else
                    dv = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(ref))
                End If

                ' A ref with no matching device has no owning interface, so only the plugin
                ' page tabs are added after the fixed tabs.
                Dim isrc As String = If(dv IsNot Nothing, dv.HSInterface, "")


                If dv IsNot Nothing Then
                    Dim plugv2 As Scheduler.ModernPluginHolder = Nothing
                    Try
                        ' Looks for a modern plugin that owns the device through its interface
                        ' name. If the lookup fails, it is treated as not found, and the loop over
                        ' all loaded plugins below runs instead.
                        plugv2 = gHSPI.GetV2PluginByID(isrc)
                    Catch ex As Exception
                        plugv2 = Nothing
                    End Try

                    If plugv2 IsNot Nothing Then

                        ' The owning plugin gets a tab when it supports device config and has a
                        ' page for the device ref. On a feature page, it also gets one when it
                        ' supports feature config and has a page for the feature ref.
                        If (plugv2.SupportsConfigDevice() AndAlso plugv2.HasJuiDeviceConfigPage(ref)) Or (
                                featureref <> "" AndAlso
                                plugv2.PluginInterface.SupportsConfigFeature() AndAlso
                                plugv2.HasJuiDeviceConfigPage(featureref)) Then

                            Dim t As New tabitem

                            t.name = plugv2.Name()
                            t.id = plugv2.PluginId
                            ' Stored as the text "false" rather than a Boolean.
                            t.selected = CStr(False).ToLower
                            t.is_plugin_tab = True

                            device_tabs.Add(t)

                        End If

                    Else
                        ' this feature will demonstrate how to plug into the device page
                        Dim hsp As Scheduler.AbstractPluginHolder
                        Dim result As String = ""
                        Dim index As Integer = 0
                        ' Each loaded plugin is asked for its device config output. Only whether
                        ' the result is non-empty matters, since the text itself is discarded. An
                        ' exception here ends device_tabs through the outer catch, so no
                        ' plugin-page tabs are added.
                        While index < Scheduler.PluginUtil.IOobjs.Count
                            hsp = Scheduler.PluginUtil.IOobjs.Values(index)
                            If hsp IsNot Nothing Then
                                result = gHSPI.GetPlugConfigDevice(hsp.PluginName, hsp.InstanceName, dv, state.UserName, state.UserRights, newdev)
                                If result <> "" Then

                                    Dim t As New tabitem

                                    t.name = hsp.Name()
                                    ' Spaces in the name become underscores for the id: "My
                                    ' Plugin" becomes "My_Plugin".
                                    t.id = hsp.Name().Replace(" ", "_")
                                    t.is_plugin_tab = True
                                    t.is_hs3_plugin_tab = True

                                    device_tabs.Add(t)

                                End If
                            End If
                            index += 1
                        End While

                    End If

                End If


                ' ======= PLUGIN Pages =================
                Dim LoopCount As Integer = 0
                Dim plug As Scheduler.AbstractPluginHolder
                ' Other plugins with a non-empty id that do not own the device get a tab if they
                ' support config pages for all devices and have one for ref. With no device, isrc
                ' is empty, so every plugin with an id is considered.
                While LoopCount < Scheduler.PluginUtil.IOobjs.Count
                    plug = Scheduler.PluginUtil.IOobjs.Values(LoopCount)
                    ' The counter advances before the Try, so a Continue While on a Nothing entry
                    ' cannot repeat the same index forever.
                    LoopCount += 1
                    Try
                        If plug Is Nothing Then Continue While

                        If plug.PluginId <> "" And plug.PluginId <> isrc Then
                            ' And does not short-circuit, so HasJuiDeviceConfigPage is called even
                            ' when SupportsConfigDeviceAll is False. CInt(ref) is always the
                            ' device ref, even on a feature page.
                            If plug.SupportsConfigDeviceAll = True And plug.HasJuiDeviceConfigPage(CInt(ref)) Then

                                Dim t As New tabitem

                                t.name = plug.Name()
                                t.id = plug.PluginId
                                t.selected = CStr(False).ToLower
                                t.is_plugin_tab = True

                                device_tabs.Add(t)

                            End If

                        End If
                    Catch ex As Exception
                        ' The per-plugin Try lets one failing plugin skip its tab without stopping
                        ' the remaining plugins.
                        Console.WriteLine("Error creaating tab for plugin: " & ex.Message)
                    End Try

                End While

            Catch ex As Exception
                Dim s As String = ex.Message
            End Try

        End Function

        ''' <summary>
        ''' Lists each valid remote speaker host as "hostname:instance", so host "kitchen" with
        ''' instance "1" gives "kitchen:1". An empty host array gives no iterations. Any exception
        ''' returns the hosts collected so far.
        ''' </summary>
        Public Shared Function speaker_client_list() As List(Of String)
            speaker_client_list = New List(Of String)

            Try

                For i1 As Integer = 0 To UBound(clsREMSpeech.RemoteHostsList)
                    Dim rh As HomeSeerAPI.RemoteHost
                    rh = clsREMSpeech.RemoteHostsList(i1)
                    If (rh.valid = True) Then
                        speaker_client_list.Add(rh.hostname & ":" & rh.instance)
                    End If
                Next
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Returns discovered Foscam cameras first, then manually configured cameras. The
        ''' subscription check before the Try runs outside the error handling, so a failure there
        ''' propagates to the caller.
        ''' </summary>
        Public Shared Function camera_list() As List(Of cam)
            camera_list = New List(Of cam)

            Dim cams As Integer

            If myhs IsNot Nothing AndAlso myhs.MyHSConnection IsNot Nothing Then
                If myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                    ' With no subscription data yet, a request is made before the data is read
                    ' again on the next line.
                    myhs.MyHSConnection.SubscriptionRequest(True)
                End If
                If myhs.MyHSConnection.SubscriptionReturn IsNot Nothing Then
                    cams = myhs.MyHSConnection.SubscriptionReturn.Cameras
                End If
            End If

            Try
                ' Both camera sources are read only when the Foscam access object exists. Without
                ' it, manual cameras are not listed either.
                If SyvoNia.Global_Vars2.HST_Server.FoscamAccess Is Nothing = False Then
                    If SyvoNia.Global_Vars2.HST_Server.FoscamAccess.CamList.Count() > 0 Then
                        For Each kvp As DictionaryEntry In SyvoNia.Global_Vars2.HST_Server.FoscamAccess.CamList
                            Dim c As Scheduler.VELBEVAN.FoscamFinder.CamDesc = kvp.Value
                            Dim cam As New cam
                            cam.ismanual = False
                            cam.name = c.CamName
                            cam.mac = c.CamMAC
                            cam.model = c.CamModel.ToString
                            cam.model_specific = c.CamModelSpecific
                            cam.ip = c.CamIPAdd

                            Try
                                ' A stored value that cannot be converted leaves myhscam at its
                                ' default.
                                cam.myhscam = Convert.ToBoolean(SyvoNia.Global_Utils.GetSettingWithFile("", "Cameras", "myhscam_" & c.CamMAC, "False", "velbeVan.ini"))
                            Catch ex As Exception
                            End Try

                            ' Credentials are looked up by MAC first and then by camera name when
                            ' the MAC key gives an empty string. The password follows the same
                            ' order.
                            cam.user = SyvoNia.Global_Utils.GetSettingWithFile("", "Cameras", "user_" & c.CamMAC, "", "velbeVan.ini")
                            If cam.user = "" Then
                                cam.user = SyvoNia.Global_Utils.GetSettingWithFile("", "Cameras", "user_" & c.CamName, "", "velbeVan.ini")
                            End If

                            cam.pass = SyvoNia.Global_Utils.GetSettingWithFile("", "Cameras", "pass_" & c.CamMAC, "", "velbeVan.ini")
                            If cam.pass = "" Then
                                cam.pass = SyvoNia.Global_Utils.GetSettingWithFile("", "Cameras", "pass_" & c.CamName, "", "velbeVan.ini")
                            End If

                            camera_list.Add(cam)
                        Next
                    End If

                    ' The manual camera list is reloaded on every call before it is read, so edits
                    ' show up without a restart.
                    SyvoNia.Global_Vars2.HST_Server.ManualCameraAccess.LoadCameras()
                    For loopcount As Integer = 0 To SyvoNia.Global_Vars2.HST_Server.ManualCameraAccess.CamList.Count - 1
                        Dim c As Scheduler.VELBEVAN.ManualCamera.CamDescManual = SyvoNia.Global_Vars2.HST_Server.ManualCameraAccess.CamList.GetByIndex(loopcount)
                        Dim cam As New cam
                        cam.ismanual = True
                        cam.camurl = c.CamURL
                        cam.stream = c.CamURLStream
                        cam.name = c.CamName
                        cam.myhscam = c.MyHSCam

                        ' Pan/tilt support is decided only by whether a pan-down-start URL is
                        ' configured. The other pan URLs are copied without being checked.
                        If c.CamURLPanDownStart = "" Then
                            cam.supports_pantilt = False
                        Else
                            cam.supports_pantilt = True
                        End If

                        cam.pan_down_start = c.CamURLPanDownStart
                        cam.pan_down_stop = c.CamURLPanDownStop
                        cam.pan_left_start = c.CamURLPanLeftStart
                        cam.pan_left_stop = c.CamURLPanLeftStop
                        cam.pan_right_start = c.CamURLPanRightStart
                        cam.pan_right_stop = c.CamURLPanRightStop
                        cam.pan_up_start = c.CamURLPanUpStart
                        cam.pan_up_stop = c.CamURLPanUpStop

                        cam.namehex = EncodeHex(c.CamName)

                        camera_list.Add(cam)

                    Next
                End If
            Catch ex As Exception

            End Try

        End Function

        ''' <summary>
        ''' Caches the first recording's filename in _video_to_play when it is empty. Once set, it
        ''' is returned as is until something else clears it. With no recordings it stays empty.
        ''' </summary>
        Public Shared Function video_to_play() As String
            If _video_to_play = "" Then
                If recordings IsNot Nothing Then
                    If recordings.Count > 0 Then
                        _video_to_play = recordings.Item(0).Filename
                    End If
                End If
            End If
            Return _video_to_play
        End Function

        ''' <summary>
        ''' Returns the StartTime of the first entry from recordings_list. When the list is Nothing
        ''' or empty, or the call throws, it returns the current time, so callers cannot tell "no
        ''' recordings" apart from a recording made just now.
        ''' </summary>
        Public Shared Function latest_recording_date() As Date

            Try
                Dim ar As List(Of Scheduler.VELBEVAN.FoscamFinder.FileDesc) = recordings_list(Nothing)

                If ar IsNot Nothing Then
                    If ar.Count > 0 Then
                        Return ar.Item(0).StartTime
                    End If
                End If

            Catch ex As Exception

            End Try



            Return Date.Now
        End Function

#End Region

    End Class

End Module
End Namespace
