Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
Imports HomeSeer.Jui.Types
Imports HomeSeer.Jui.Views
Imports Scriban
Imports Scriban.Runtime

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits clsPageBuilder

    ''' <summary>
    ''' Parses the posted query string and dispatches on its "action" value. A missing action is
    ''' Nothing and matches no Case, so nothing happens. Branches that change camera settings end by
    ''' queuing a REFRESH page command. Any exception escaping a branch becomes a warning popup
    ''' instead of propagating.
    ''' </summary>
    Private Sub SetupCameras(ByRef state As StateObject, querystring As String)
        Dim cam_count As Integer
        Dim parts As Collections.Specialized.NameValueCollection = Nothing

        parts = System.Web.HttpUtility.ParseQueryString(querystring)
        Try
            Select Case parts("action")
                Case "cancel"
                    Me.pageCommands.Add("REFRESH", "True")
                Case "add_manual_camera"
                    Dim cam_name As String = parts("camera_name")
                    Dim result As String
                    ' An empty or missing camera_name skips the add silently, with no message and
                    ' no refresh.
                    If cam_name <> "" Then
                        ' A non-empty stored URL for this name means the camera already exists.
                        ' The lookup key is "url_" plus the raw name in the Manual Cameras
                        ' section.
                        result = GetSettingWithFile("", "Manual Cameras", "url_" & cam_name, "", "velbeVan.ini")
                        If result <> "" Then
                            Me.pageCommands.Add("popwarningmessage", "Cannot add a New camera, a camera named" & cam_name & " already exists")
                            ' Exit Select leaves before any setting is written, so no REFRESH is
                            ' queued and the warning stays on screen.
                            Exit Select
                        End If
                        ' The placeholder URL makes the name count as taken for the duplicate
                        ' check above. The real URL is written later by the save_settings branch.
                        SaveSettingWithFile("Manual Cameras", "url_" & cam_name, "http//", "velbeVan.ini")
                        ' A new GUID is stored per camera, so its identity does not depend on the
                        ' name typed here.
                        Dim cam_guid As Guid = Guid.NewGuid
                        SaveSettingWithFile("Manual Cameras", "guid_" & cam_name, cam_guid.ToString, "velbeVan.ini")
                        ' Reloads the manual camera list so it picks up the new ini entries before
                        ' the page refreshes.
                        HST_Server.ManualCameraAccess.LoadCameras()
                        Me.pageCommands.Add("REFRESH", "True")
                    End If
                Case "delete_auto_camera"
                    ' namemac identifies an auto-discovered camera. Errors from the removal are
                    ' ignored, so the page still refreshes.
                    If Not parts("namemac") Is Nothing Then
                        Dim cam As String = parts("namemac")
                        Try
                            HST_Server.FoscamAccess.RemoveCamera(cam)
                        Catch ex As Exception
                        End Try
                        Me.pageCommands.Add("REFRESH", "True")
                    End If
                Case "delete_manual_camera"
                    Dim cam As String
                    If Not parts("namehex") Is Nothing Then
                        ' Manual camera names arrive hex-encoded in the form, and decoding gives
                        ' back the plain name used inside the ini keys.
                        cam = Global_Utils.DecodeHex(parts("namehex"), Nothing)
                        ' Each per-camera key is overwritten with an empty string rather than
                        ' removed. The add branch treats an empty url_ value as absent, so the
                        ' name can be reused afterwards. This key list must match the prefixes
                        ' handled in save_settings.
                        SaveSettingWithFile("Manual Cameras", "url_" & cam, "", "velbeVan.ini")
                        SaveSettingWithFile("Manual Cameras", "urlstream_" & cam, "", "velbeVan.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanrightstart_" & cam, "", "velbeVan.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanrightstop_" & cam, "", "velbeVan.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanleftstart_" & cam, "", "velbeVan.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanleftstop_" & cam, "", "velbeVan.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanupstart_" & cam, "", "velbeVan.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpanupstop_" & cam, "", "velbeVan.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpandownstart_" & cam, "", "velbeVan.ini")
                        SaveSettingWithFile("Manual Cameras", "urlpandownstop_" & cam, "", "velbeVan.ini")
                        SaveSettingWithFile("Manual Cameras", "guid_" & cam, "", "velbeVan.ini")
                        SaveSettingWithFile("Manual Cameras", "manualmyhscam_" & cam, "", "velbeVan.ini")
                        HST_Server.ManualCameraAccess.LoadCameras()
                        Me.pageCommands.Add("REFRESH", "True")
                    End If
                ' cam_max is the number of cloud cameras the subscription allows. With no
                ' connection or no subscription reply it stays 0, so every camera checked for
                ' cloud is saved as False.
                Case "save_settings"
                    Dim cam_max As Integer
                    If myhs.MyHSConnection Is Nothing OrElse myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                        cam_max = 0
                    Else
                        cam_max = myhs.MyHSConnection.SubscriptionReturn.Cameras
                    End If
                    Dim cv As String
                    ' Each posted field is routed by its key prefix. Keys that match none of the
                    ' camera prefixes fall through to the general settings handling at the end.
                    For i = 0 To parts.Count - 1
                        Dim k As String = parts.GetKey(i)
                        ' Trim strips surrounding whitespace before the value is stored. If the
                        ' key was posted more than once, NameValueCollection returns its values
                        ' joined with commas.
                        Dim v As String = parts(k).Trim
                        ' Any key beginning with "user" or "pass" is stored as-is in the Cameras
                        ' section.
                        If k.StartsWith("user") Or k.StartsWith("pass") Then
                            SaveSettingWithFile("Cameras", k, v, "velbeVan.ini")
                        ElseIf k.StartsWith("myhscam") Then
                            ' Checkbox fields post "on", which is normalised to "True" before the
                            ' test below.
                            If v.ToLower = "on" Then
                                v = "True"
                            End If
                            ' Each checked cloud box increments cam_count, and once the count
                            ' exceeds cam_max that box is stored as False. For example, with
                            ' cam_max = 2 and three boxes checked, the first two save True and the
                            ' third saves False. cam_count then ends at 3, which triggers the
                            ' warning after the loop.
                            If v.ToLower = "true" Then
                                'get all cameras
                                cam_count += 1
                                'it's one too many
                                If cam_count > cam_max Then
                                    SaveSettingWithFile("Cameras", k, "False", "velbeVan.ini")
                                Else
                                    SaveSettingWithFile("Cameras", k, v, "velbeVan.ini")
                                End If
                            Else
                                SaveSettingWithFile("Cameras", k, "False", "velbeVan.ini")
                            End If
                        ElseIf k.StartsWith("url_") Then
                            ' Manual camera field names carry the hex-encoded camera name after a
                            ' "-". Split("-")(1) takes the segment after the first dash. A key
                            ' with no dash throws, the outer handler catches it, and the remaining
                            ' fields are not saved.
                            cv = Global_Utils.DecodeHex(k.Split("-")(1), Nothing)
                            SaveSettingWithFile("Manual Cameras", "url_" & cv, v, "velbeVan.ini")
                        ElseIf k.StartsWith("urlstream_") Then
                            cv = Global_Utils.DecodeHex(k.Split("-")(1), Nothing)
                            SaveSettingWithFile("Manual Cameras", "urlstream_" & cv, v, "velbeVan.ini")
                        ElseIf k.StartsWith("urlpanrightstart_") Then
                            cv = Global_Utils.DecodeHex(k.Split("-")(1), Nothing)
                            SaveSettingWithFile("Manual Cameras", "urlpanrightstart_" & cv, v, "velbeVan.ini")
                        ElseIf k.StartsWith("urlpanrightstop_") Then
                            cv = Global_Utils.DecodeHex(k.Split("-")(1), Nothing)
                            SaveSettingWithFile("Manual Cameras", "urlpanrightstop_" & cv, v, "velbeVan.ini")
                        ElseIf k.StartsWith("urlpanleftstart_") Then
                            cv = Global_Utils.DecodeHex(k.Split("-")(1), Nothing)
                            SaveSettingWithFile("Manual Cameras", "urlpanleftstart_" & cv, v, "velbeVan.ini")
                        ElseIf k.StartsWith("urlpanleftstop_") Then
                            cv = Global_Utils.DecodeHex(k.Split("-")(1), Nothing)
                            SaveSettingWithFile("Manual Cameras", "urlpanleftstop_" & cv, v, "velbeVan.ini")
                        ElseIf k.StartsWith("urlpanupstart_") Then
                            cv = Global_Utils.DecodeHex(k.Split("-")(1), Nothing)
                            SaveSettingWithFile("Manual Cameras", "urlpanupstart_" & cv, v, "velbeVan.ini")
                        ElseIf k.StartsWith("urlpanupstop_") Then
                            cv = Global_Utils.DecodeHex(k.Split("-")(1), Nothing)
                            SaveSettingWithFile("Manual Cameras", "urlpanupstop_" & cv, v, "velbeVan.ini")
                        ElseIf k.StartsWith("urlpandownstart_") Then
                            cv = Global_Utils.DecodeHex(k.Split("-")(1), Nothing)
                            SaveSettingWithFile("Manual Cameras", "urlpandownstart_" & cv, v, "velbeVan.ini")
                        ElseIf k.StartsWith("urlpandownstop_") Then
                            cv = Global_Utils.DecodeHex(k.Split("-")(1), Nothing)
                            SaveSettingWithFile("Manual Cameras", "urlpandownstop_" & cv, v, "velbeVan.ini")
                        ElseIf k.StartsWith("manualmyhscam_") Then
                            If v.ToLower = "on" Then
                                ' The value is normalised to lowercase "true" here, but the
                                ' following test ignores case either way.
                                v = "true"
                            End If
                            If v.ToLower = "true" Then
                                'get all cameras
                                cam_count += 1
                                'it's one too many
                                If cam_count > cam_max Then
                                    cv = Global_Utils.DecodeHex(k.Split("-")(1), Nothing)
                                    SaveSettingWithFile("Manual Cameras", "manualmyhscam_" & cv, "False", "velbeVan.ini")
                                Else
                                    cv = Global_Utils.DecodeHex(k.Split("-")(1), Nothing)
                                    SaveSettingWithFile("Manual Cameras", "manualmyhscam_" & cv, v, "velbeVan.ini")
                                End If
                            Else
                                cv = Global_Utils.DecodeHex(k.Split("-")(1), Nothing)
                                SaveSettingWithFile("Manual Cameras", "manualmyhscam_" & cv, "False", "velbeVan.ini")
                            End If
                        Else
                            ' Any key without a camera prefix is treated as a general setting,
                            ' with "on" from checkboxes turned into "True".
                            If v.ToLower = "on" Then
                                v = "True"
                            End If
                            Select Case k
                                ' These keys go to the Settings section of velbeVan.ini, while
                                ' keys handled by Case Else are passed an empty file name.
                                Case "hres", "vres", "gFrameRate", "gKeepRecordings", "gUploadRecordings"
                                    setVar("Settings", k, v, True, "velbeVan.ini")
                                Case "gFoscamDiscover"
                                    setVar("Settings", k, v, True, "velbeVan.ini")
                                    ' Both checks read the global gFoscamDiscover after it is
                                    ' saved. Discovery is started or shut down only when its
                                    ' Running state differs from the flag, so saving the same
                                    ' value again changes nothing.
                                    If gFoscamDiscover And Not HST_Server.FoscamAccess.Running Then
                                        HST_Server.FoscamAccess.init()
                                    End If
                                    If Not gFoscamDiscover And HST_Server.FoscamAccess.Running Then
                                        HST_Server.FoscamAccess.Shutdown()
                                    End If
                                Case Else
                                    setVar("Settings", k, v, True, "")
                            End Select
                        End If
                    Next
                    ' The warning is added once, after the loop, if any cloud selection was turned
                    ' off because of the limit.
                    If cam_count > cam_max Then
                        Me.pageCommands.Add("popwarningmessage", "You have selected too many cameras For cloud access, your subscription supports up To " & cam_max.ToString & " cameras. Cameras Not marked For cloud may be viewed locally")
                    End If
                    ' Reloads after all fields are saved, so URL and cloud changes for manual
                    ' cameras take effect.
                    HST_Server.ManualCameraAccess.LoadCameras()
                    Me.pageCommands.Add("REFRESH", "True")
            End Select

        Catch ex As Exception
            ' An exception ends the branch where it happens, and any settings already written
            ' before it remain saved.
            Me.pageCommands.Add("popwarningmessage", "Error updating camera settings: " & ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Replaces the session's checked device list with the integer refs posted in the
    ''' comma-separated "checked" field. Entries that do not convert to an integer are skipped one
    ''' by one. If there is no "checked" key, the list is left as it was. Any failure looking up the
    ''' session is swallowed.
    ''' </summary>
    Private Sub SaveCheckedDevices(parts As Collections.Specialized.NameValueCollection, session_storage As String)
        Try
            For Each key_name As String In parts.Keys
                If key_name = "checked" Then
                    Global_UtilsHS4.functions.SessionsList(session_storage).checkedDevices.Clear()
                    For Each k In parts("checked").Split(",")
                        Try
                            Global_UtilsHS4.functions.SessionsList(session_storage).checkedDevices.Add(Convert.ToInt32(k))
                        Catch exi As Exception
                        End Try
                    Next
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Renders fresh HTML for one device card and queues it in divToUpdate under the element id to
    ''' replace. When the root is the child-control root, the list template is rendered with the
    ''' root hidden into "childcontrol_update". Otherwise, List view uses the same list template,
    ''' and grid view picks a template by device type. Templates are read from disk on every call,
    ''' and any error leaves the card unchanged.
    ''' </summary>
    Private Sub UpdateStatusDivs(ByVal state As StateObject, rootref As Integer, childref As Integer, viewmode As String, childcontrolref As Integer)

        Try
            Dim htm As String = ""
            If rootref = childcontrolref Then
                htm = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\devices_list.html")), String.Format("ref={0}&hideroot=true", rootref), "")
                divToUpdate.Add("childcontrol_update", htm)
            Else
                If viewmode = "List" Then
                    htm = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\devices_list.html")), "ref=" & rootref.ToString, "")
                    divToUpdate.Add("card_update_" & rootref.ToString, htm)
                Else
                    Dim dv As DeviceClass
                    dv = GetDeviceByRef(rootref)
                    ' Converts the legacy device type to the modern one, so thermostats and AV
                    ' devices get their own grid templates and everything else gets the default.
                    ' If the ref is unknown, dv is Nothing and this line throws into the silent
                    ' catch.
                    Select Case (HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType)).Type
                        Case HomeSeer.PluginSdk.Devices.Identification.EDeviceType.Thermostat
                            htm = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\devices_grid_thermostat.html")), "ref=" & rootref.ToString, "")
                            divToUpdate.Add("card_update_" & rootref.ToString, htm)
                        Case HomeSeer.PluginSdk.Devices.Identification.EDeviceType.AVControl 'media
                            htm = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\devices_grid_media.html")), "ref=" & rootref.ToString, "")
                            divToUpdate.Add("card_update_" & rootref.ToString, htm)
                        Case Else
                            htm = gWebServer.TemplateFile(state, IO.File.ReadAllText(FixPath(gExePath & "\html\includes\devices_grid_default.html")), "ref=" & rootref.ToString, "")
                            divToUpdate.Add("card_update_" & rootref.ToString, htm)
                    End Select
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Reassigns PollHTML with a header row, then appends one row per polled device, then a Done
    ''' marker. Only roots that match the current filter are visited. Each root gets a bold name
    ''' line, is polled itself only when it is a legacy device, and then each child is polled. The
    ''' children are polled whatever the root's version is.
    ''' </summary>
    Private Sub PollThread()
        Try
            PollHTML = "<div class='row grey lighten-3'><div class='col poll-text'><b>Device/Feature</b></div><div class='col poll-text'><b>Response</b></div><div class='col poll-text'><b>Time MS</b></div></div>"
            Dim filtered_devices As List(Of Global_UtilsHS4.device) = Global_UtilsHS4.functions.devices(Global_UtilsHS4.functions.sort_mode_current, True)
            Dim sw As New Stopwatch
            For Each d In filtered_devices
                If d.filter_match_root Then
                    PollHTML &= "<div class=poll-text><b>" & DeviceName(d.ref) & "</b></div>"
                    'root, legacy
                    If d.version < 4 Then 'new devices polls the plug-in as part of its processing in device.Value
                        Dim dv = GetDeviceByRef(d.ref)
                        If dv IsNot Nothing Then
                            ' The stopwatch restarts for each device. The concatenation is
                            ' evaluated left to right, so ElapsedMilliseconds is read after
                            ' PollPluginDevice returns and the Time MS column covers just that one
                            ' poll.
                            sw.Reset()
                            sw.Start()
                            PollHTML &= "<div class='row'><div class='col poll-text'>" & DeviceName(d.ref) & "</div><div class='col poll-text'>" & gHSPI.PollPluginDevice(dv) & "</div><div class='col poll-text'>" & sw.ElapsedMilliseconds.ToString & "</div></div>"
                        End If
                    End If
                    'root, association
                    For Each c In d.children
                        Dim dv = GetDeviceByRef(c.ref)
                        If dv IsNot Nothing Then
                            sw.Reset()
                            sw.Start()
                            PollHTML &= "<div class='row'><div class='col poll-text'>" & DeviceName(c.ref) & "</div><div class='col poll-text'>" & gHSPI.PollPluginDevice(dv) & "</div><div class='col poll-text'>" & sw.ElapsedMilliseconds.ToString & "</div></div>"
                        End If

                    Next
                End If
            Next
            PollHTML &= "<div class='poll-text'><b>Done</b></div>"

        Catch ex As System.Threading.ThreadAbortException
        Catch ex As Exception
            ' The exception text is HTML-encoded before going into the markup, and Done is still
            ' appended so the output has an end marker. A ThreadAbortException is caught above
            ' without this, so an aborted poll gets no Done line.
            PollHTML &= "<div class='poll-text'><b>Error: " & System.Web.HttpUtility.HtmlEncode(ex.Message) & "</b></div><div class='poll-text'><b>Done</b></div>"
        End Try

    End Sub

    ''' <summary>
    ''' Does the same polling as PollThread, but takes its devices from the current user's named
    ''' dashboard. The header adds a Back button whose action attribute carries the encoded
    ''' dashboard name. Failures inside one widget are swallowed so the rest are still polled. An
    ''' exception outside the per-widget block, such as while loading the dashboard, leaves PollHTML
    ''' without the Done marker.
    ''' </summary>
    Private Sub PollThreadDB(dashboard_name As String)
        Try
            PollHTML = "<button type='button' class='btn btn-default' id='pollbackdb'  action='pollbackdb&dashboard_name=" & System.Web.HttpUtility.HtmlAttributeEncode(dashboard_name) & "'>Back</button> Polling Dashboard: " & System.Web.HttpUtility.HtmlEncode(dashboard_name)
            PollHTML &= "<div class='row grey lighten-3'><div class='col poll-text'><b>Device/Feature</b></div><div class='col poll-text'><b>Response</b></div><div class='col poll-text'><b>Time MS</b></div></div>"
            Dim ud As HomeSeerUtil.DashboardManager.UserDashboards
            Dim d As HomeSeerMobile.Model.Dashboards.Dashboard
            Dim widgets As List(Of HomeSeerMobile.Model.Dashboards.Widgets.Widget)
            Dim sw As New Stopwatch
            ud = gDashboardManager.GetUserDashboards(GetUserID(Global_UtilsHS4.functions.user))
            d = ud.GetDashboardByName(dashboard_name)
            widgets = ud.WidgetsForDashboard(d.Id)
            For Each w In widgets
                Try
                    Dim dv As DeviceClass = Nothing
                    ' Only Control, Thermostat and Media widgets supply a device ref. Other widget
                    ' types leave dv as Nothing and are skipped. The thermostat widget is cast to
                    ' DeviceWidget to read its DeviceRef.
                    Select Case w.Type
                        Case HomeSeerMobile.Model.Dashboards.Widgets.EWidgetType.Control
                            Dim deviceWidget = CType(w, HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget)
                            dv = GetDeviceByRef(Convert.ToInt32(deviceWidget.DeviceRef))

                        Case HomeSeerMobile.Model.Dashboards.Widgets.EWidgetType.Thermostat
                            Dim tstWidget = CType(w, HomeSeerMobile.Model.Dashboards.Widgets.ThermostatWidget)
                            dv = GetDeviceByRef(Convert.ToInt32(CType(tstWidget, HomeSeerMobile.Model.Dashboards.Widgets.DeviceWidget).DeviceRef))

                        Case HomeSeerMobile.Model.Dashboards.Widgets.EWidgetType.Media
                            Dim mediaWidget = CType(w, HomeSeerMobile.Model.Dashboards.Widgets.MediaWidget)
                            dv = GetDeviceByRef(Convert.ToInt32(mediaWidget.DeviceRef))
                    End Select

                    If dv IsNot Nothing Then
                        'root, legacy
                        If dv.Version < 4 Then
                            sw.Reset()
                            sw.Start()
                            PollHTML &= "<div class='row'><div class='col poll-text'>" & DeviceName(dv.HSRef) & "</div><div class='col poll-text'>" & gHSPI.PollPluginDevice(dv) & "</div><div class='col poll-text'>" & sw.ElapsedMilliseconds.ToString & "</div></div>"
                        End If
                        'root, association
                        For Each c In dv.HSAssociatedDevices
                            Dim cdv = GetDeviceByRef(c)
                            If cdv IsNot Nothing Then
                                sw.Reset()
                                sw.Start()
                                PollHTML &= "<div class='row'><div class='col poll-text'>" & DeviceName(c) & "</div><div class='col poll-text'>" & gHSPI.PollPluginDevice(cdv) & "</div><div class='col poll-text'>" & sw.ElapsedMilliseconds.ToString & "</div></div>"
                            End If

                        Next
                    End If
                Catch exb As Exception

                End Try

            Next
            PollHTML &= "<div class='poll-text'><b>Done</b></div>"

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Removes every entry containing "refnum" from the selected filter, ignoring case. Removing
    ''' during a For Each would break the enumerator, so each pass removes one match, exits, and
    ''' rescans. The loop stops when a full pass finds none. For example, ["refnum=5", "room",
    ''' "RefNum=7"] takes three passes.
    ''' </summary>
    Private Sub ClearRefnumFilter()
        Try
            Dim found_one As Boolean
            Do
                found_one = False
                For Each f In Global_UtilsHS4.functions.selected_filter(False)
                    If f.ToLower.Contains("refnum") Then
                        found_one = True
                        Global_UtilsHS4.functions.selected_filter(False).Remove(f)
                        Exit For
                    End If
                Next
            Loop While found_one = True
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Empties the filter, both location selections and the category selection. Unlike the other
    ''' helpers there is no exception handling here, so a failure reaches the caller.
    ''' </summary>
    Private Sub ClearAllFilters()
        Global_UtilsHS4.functions.selected_filter(False).Clear()
        Global_UtilsHS4.functions.selected_location().Clear()
        Global_UtilsHS4.functions.selected_location2().Clear()
        Global_UtilsHS4.functions.selected_category().Clear()
    End Sub

End Class
End Namespace
