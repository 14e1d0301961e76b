Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Threading
Imports HomeSeerAPI
Imports HomeSeerMobile
Imports HPS = Scheduler.HsEvent.Condition.DevConditionEx
Imports v5GlobalVars = Scheduler.Global_Vars2
Imports HomeSeerMobile.Model.Dashboards.Widgets
Imports Newtonsoft.Json
Imports Scheduler
Imports System.Linq
Imports System.Web
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeerUtil
Imports HomeSeerMobile.Model
Imports HomeSeerMobile.Model.Dashboards
Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Handles every post from the dashboard page: it parses the query string, stores the
    ''' sessionlocal header as the shared current session, and branches on the action field into
    ''' card editing, dashboard settings, device control, file uploads and status polling. Results
    ''' reach the browser through shared collections: pageCommands carries messages, data replies,
    ''' navigation and refresh requests, divToUpdate carries re-rendered HTML keyed by element id,
    ''' pageCommandsPre carries tooltip hiding, and RawData carries a raw HTML reply. Cards are
    ''' found through the current user's dashboard set, changed in place and persisted with
    ''' SaveWidget or SaveDashboards. Most branches swallow their exceptions, so a failed request
    ''' usually leaves the page as it was. Device and thermostat card dialogs depend on call order:
    ''' an edit action snapshots the device ref and feature list, select-feature actions replace
    ''' them, and a save or cancel action then keeps or restores them.
    ''' </summary>
    Private Sub DashboardPost(ByRef state As Scheduler.StateObject, ByVal querystring As String)
        Dim pageRestriction As String = ""
        Try
            ' The sessionlocal header identifies the browser session; it is kept in
            ' pageRestriction for device control and the status queue lookup below, and also
            ' copied into the shared current_session. A missing header leaves pageRestriction as
            ' an empty string.
            pageRestriction = Global_Vars.gWebServer.GetHeaderByName(state, "sessionlocal")
            Global_UtilsHS4.functions.current_session = pageRestriction
        Catch exa As Exception
            'no current_session
        End Try
        Dim request_args = HttpUtility.ParseQueryString(querystring)
        ' refid stays 0 when the ref field is absent or is not an integer, and several branches
        ' below treat 0 as "no device" and send an empty reply.
        Dim refid = 0
        If request_args("ref") IsNot Nothing Then
            Try
                refid = Convert.ToInt32(request_args("ref"))
            Catch exa As Exception
            End Try
        End If
        ' Each branch reads its own fields from request_args. An action that matches no Case does
        ' nothing and adds no page command.
        Select Case request_args("action")
            Case "build_html_from_file"
                Try
                    ' The template receives its arguments as a query-string fragment, so a widget
                    ' id of "w12" is passed as "widget_id=w12".
                    Dim widget_id As String = "widget_id=" & request_args("widget_id")
                    Dim fileName = request_args("file")
                    Dim htmlPath = Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & fileName)
                    ' The requested file name is joined to the program folder, and the result must
                    ' lie inside the html folder; anything outside throws, and the catch only
                    ' writes the message to the console, so the page gets no data.
                    If Not IsPathInsideFolder(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\"), htmlPath) Then
                        Throw New ArgumentException("Invalid file name")
                    End If
                    ' The file is read as text and run through the web server's template engine
                    ' with the widget id before being returned as the data reply.
                    Dim final_html = Global_Vars.gWebServer.TemplateFile(state, IO.File.ReadAllText(htmlPath), widget_id, "")
                    pageCommands.Add("data", final_html)
                Catch ex As Exception
                    Console.WriteLine("Error in DahboardPost action build_html_from_file: " & ex.Message)
                End Try
            Case "delete_card_file"
                Try
                    Dim card_file = request_args("card_file")
                    Dim dbid = request_args("dbid")
                    ' The card name arrives without its extension; ".html" is appended, so a
                    ' card_file of "clock" targets clock.html in the Custom cards folder.
                    Dim tFile = Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\Dashboards\Cards\Custom\" & card_file & ".html")
                    ' Deletion needs both the folder check and an existing file; otherwise a
                    ' warning is shown and nothing is deleted.
                    If IsPathInsideFolder(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\Dashboards\Cards\Custom\"), tFile) AndAlso File.Exists(tFile) Then
                        File.Delete(tFile)
                        pageCommands.Add("popsuccessmessage", "Card has been deleted successfully")
                    Else
                        pageCommands.Add("popwarningmessage", "Card was not found in the Custom folder")
                    End If
                    'update card list to remove deleted card
                    Dim tHtml = Global_Vars.gWebServer.TemplateFile(state, IO.File.ReadAllText(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\includes\cards_list.html")), "dashboardid=" & dbid, "")
                    ' The cards list is re-rendered for the dashboard given by dbid and replaced
                    ' in the "cards-list" element, whether or not the delete happened.
                    divToUpdate.Add("cards-list", tHtml)
                Catch ex As Exception
                    pageCommands.Add("popwarningmessage", "There was an error deleting the card: " & ex.Message)
                End Try
            Case "run_event"
                Try
                    ' The ref field is converted again here instead of using refid, so a missing
                    ' or non-numeric ref throws and the event is not run, with no message shown.
                    RunEvent(Convert.ToInt32(request_args("ref")), "dashboard")
                Catch ex As Exception

                End Try
            ' These four notification actions act on the shared notification manager and, unlike
            ' the other notification handler, do not request a page refresh.
            Case "mark_all_read"
                Global_Vars.gNotificationManager.MarkAllRead()
            Case "mark_read"
                Global_Vars.gNotificationManager.MarkRead(request_args("guid"))
            Case "show_read"
                Global_Vars.gNotificationManager.ShowingRead = True
            Case "show_unread"
                Global_Vars.gNotificationManager.ShowingRead = False
            Case "copy_card"
                Try
                    Dim widget_id = request_args("widget_id")
                    Dim user = Global_Utils.GetUserID(Global_UtilsHS4.functions.user)
                    Dim userDash = Global_Vars.gDashboardManager.GetUserDashboards(user)
                    Dim dashWidget = userDash.WidgetById(widget_id)
                    ' Only custom and device cards can be copied; any other card type falls
                    ' through with no message and no change.
                    If dashWidget.Type = EWidgetType.Custom Then

                        Dim widgetOld = CType(userDash.WidgetById(widget_id), CustomWidget)
                        ' The new custom card is built from the existing one, saved into the
                        ' user's dashboards, and only then given an order equal to the card count
                        ' of its dashboard as read after the save.
                        Dim widgetNew = New CustomWidget(widgetOld)
                        userDash.SaveWidget(widgetNew)

                        widgetNew.Order = userDash.WidgetsForDashboard(widgetNew.DashboardId).Count
                        pageCommands.Add("popsuccessmessage", "A copy of the card has been created")
                        pageCommands.Add("REFRESH", "TRUE")

                    ElseIf dashWidget.Type = EWidgetType.Device Then
                        Dim devWidget = CType(userDash.WidgetById(widget_id), DeviceWidget)
                        ' A device card copy is placed on the same dashboard as the source card,
                        ' then saved and ordered the same way as a custom card copy.
                        Dim widgetNew = New DeviceWidget(devWidget, devWidget.DashboardId)
                        userDash.SaveWidget(widgetNew)

                        widgetNew.Order = userDash.WidgetsForDashboard(widgetNew.DashboardId).Count
                        pageCommands.Add("popsuccessmessage", "A copy of the card has been created")
                        pageCommands.Add("REFRESH", "TRUE")

                    End If
                Catch ex As Exception
                    'problem copying the card
                End Try
            Case "controlsbyref"

                Try
                    ' The controls for refid are serialized to JSON with default settings; any
                    ' failure sends the literal text "error" as the data reply.
                    Dim controls = Global_UtilsHS4.functions.controlsbyref(refid)
                    Dim SerializerSettings = New JsonSerializerSettings()
                    SerializerSettings.TypeNameHandling = TypeNameHandling.Auto
                    Dim json = JsonConvert.SerializeObject(controls)
                    pageCommands.Add("data", json)
                Catch ex As Exception
                    pageCommands.Add("data", "error")
                End Try

            Case "add_dashboard"
                Dim bNewDashboard = False
                Dim newname As String = ""
                'Add a new dashboard
                If Not Scheduler.Global_Utils.StringIsNullOrEmpty(request_args("new_dashboard")) Then
                    Try
                        ' A duplicate name stops the whole request with a warning and no
                        ' navigation.
                        If Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user)).DashboardNameExists(request_args("new_dashboard")) Then
                            pageCommands.Add("popwarningmessage", "Unable to create dashboard as a dashboard with the choosen name already exists")
                            Exit Sub
                        End If
                        ' NewDashboard returns an empty string on success and message text on
                        ' failure, so any non-empty result is shown as a warning and the request
                        ' ends.
                        Dim dashid = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user)).NewDashboard(request_args("new_dashboard"))
                        If dashid <> "" Then
                            pageCommands.Add("popwarningmessage", dashid)
                            Exit Sub
                        End If
                        newname = request_args("new_dashboard")
                        bNewDashboard = True
                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Unable to create new dashboard: " & ex.Message)
                    End Try
                End If
                If bNewDashboard Then
                    ' The new name is URL encoded with UTF-8, so "My Home" becomes
                    ' "dashboard=My+Home" in the address the browser opens.
                    pageCommands.Add("newpage", "/dashboard.html?dashboard=" & System.Web.HttpUtility.UrlEncode(newname, System.Text.Encoding.UTF8))
                End If
            Case "ms_since_change"
                Try
                    ' refs is a comma-separated list such as "12,,x,34"; empty entries are skipped
                    ' and entries that fail to convert or find no device are ignored.
                    Dim sRefs() As String = request_args("refs").Split(",")
                    Dim s As String = ""
                    For Each sr In sRefs
                        Dim dv As Scheduler.Classes.DeviceClass = Nothing
                        Try
                            If Not Scheduler.Global_Utils.StringIsNullOrEmpty(sr) Then
                                dv = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(sr))
                            End If
                        Catch ex As Exception

                        End Try
                        If dv IsNot Nothing Then
                            ' Devices whose time since change is exactly 0 milliseconds are left
                            ' out, so the reply can hold fewer values than the refs sent and
                            ' positions do not line up with the request.
                            Dim ms As Long = dv.HSTimeSinceChange.TotalMilliseconds
                            If ms <> 0 Then
                                s &= ms.ToString & ","
                            End If
                        End If
                    Next
                    ' The reply starts with its own tag and each value is followed by a comma, for
                    ' example "ms_since_change,1500,2300," for two devices.
                    pageCommands.Add("data", "ms_since_change," & s)
                Catch
                End Try
            Case "device_status_value"
                Try
                    ' With a refs list the reply is JSON built from refsList, such as
                    ' {"refs":[{"ref":"12","value":"100"}]}; without one, refid picks a single
                    ' device and the reply is just its value.
                    Dim refs = request_args("refs")
                    If Not Scheduler.Global_Utils.StringIsNullOrEmpty(refs) Then
                        Dim rfs As New refsList()
                        Dim sb As New StringBuilder

                        Dim sRefs() As String = refs.Split(",")

                        For Each sr In sRefs
                            Try
                                ' The ref text is kept exactly as posted in the reply. A ref that
                                ' does not convert, or whose device cannot be read, is dropped
                                ' from the list by the empty catch.
                                Dim dv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(sr))
                                Dim rf As New refItem
                                rf.ref = sr
                                rf.value = dv.HSdevValue.ToString()
                                rfs.refs.Add(rf)
                            Catch ex As Exception

                            End Try

                        Next

                        Dim SerializerSettings = New JsonSerializerSettings()
                        SerializerSettings.TypeNameHandling = TypeNameHandling.Auto
                        Dim json = JsonConvert.SerializeObject(rfs, SerializerSettings)

                        pageCommands.Add("data", json)
                    Else
                        ' Single-device mode: when refid is 0 or the device is not found,
                        ' execution reaches the empty data reply below.
                        Dim dv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(refid)

                        If dv IsNot Nothing Then
                            pageCommands.Add("data", dv.HSdevValue.ToString())
                            Exit Sub
                        End If
                    End If
                    pageCommands.Add("data", "")


                Catch ex As Exception

                End Try
            Case "device_status_text"
                Try
                    ' A refid of 0 skips the lookup and sends an empty data reply; a failing
                    ' lookup also ends in the empty reply.
                    If refid <> 0 Then
                        pageCommands.Add("data", Global_UtilsHS4.functions.status_text(refid.ToString))
                        Exit Sub
                    End If
                Catch ex As Exception

                End Try
                pageCommands.Add("data", "")
            Case "device_status_image_file"
                Try
                    If refid <> 0 Then
                        pageCommands.Add("data", Global_UtilsHS4.functions.status_image_file(refid.ToString()))
                        Exit Sub
                    End If
                Catch ex As Exception

                End Try
                pageCommands.Add("data", "")
            Case "control_device_by_controluse"
                'Control by control-use on dev page
                Dim control_err = ""
                Dim bDivUse As Boolean

                Dim controluse = request_args("controluse")
                ' value is converted outside the Try, so a non-numeric value throws out of this
                ' method; a missing value converts to 0.
                Dim value = Convert.ToDouble(request_args("value"))
                Dim control_string = request_args("control_string")

                Try
                    'refid is the dv.Ref of the device
                    Dim dv As Scheduler.Classes.DeviceClass = CType(Scheduler.Global_Lists.DeviceListSync.Item("K" & refid.ToString), Scheduler.Classes.DeviceClass)
                    ' The current user must have access rights for the device; without them the
                    ' request stops with a warning.
                    If dv IsNot Nothing AndAlso Not SyvoNia.Global_Utils.CheckUserHasAccess(Global_UtilsHS4.functions.user, dv.HSUserAccess) Then
                        pageCommands.Add("popwarningmessage", "Error, controlling device, user does not have access to device")
                        Exit Sub
                    End If
                    Dim ctls = CAPICode.CAPIGetAllControls(dv, True)

                    For Each cCtrlStatus In ctls
                        ' The first control whose control use name matches the posted name is
                        ' used, and the Not_Specified use never matches even if posted.
                        If cCtrlStatus.ControlUse.ToString() = controluse And Not (controluse = ePairControlUse.Not_Specified.ToString()) Then
                            bDivUse = True
                            Dim devValue As Double = dv.HSdevValue
                            Select Case cCtrlStatus.ControlUse
                                Case ePairControlUse._Dim, ePairControlUse._Volume, ePairControlUse._DimFan 'a drop list, slider or general midrange slider
                                    ' Dim, volume and fan sliders send a percentage that is scaled
                                    ' into the control's range. For example 50 with a range of 0
                                    ' to 99 gives 49.5. A control whose range starts below 0 keeps
                                    ' its own value.
                                    If Not cCtrlStatus.Range.RangeStart < 0 Then
                                        Try
                                            cCtrlStatus.ControlValue = (value / 100 * (cCtrlStatus.Range.RangeEnd - cCtrlStatus.Range.RangeStart)) + cCtrlStatus.Range.RangeStart
                                        Catch ex As Exception
                                            'not the control we wanted then ??
                                        End Try
                                    End If
                                Case ePairControlUse._CoolSetPoint, ePairControlUse._HeatSetPoint
                                    ' When the global scale is Fahrenheit the posted setpoint goes
                                    ' through Convert_C_to_F and is rounded to a whole number
                                    ' before being sent.
                                    If Global_Vars.gGlobalTempScaleF Then
                                        cCtrlStatus.ControlValue = Math.Round(Global_Utils.Convert_C_to_F(value, ""))
                                    Else
                                        cCtrlStatus.ControlValue = value
                                    End If
                                Case ePairControlUse._ColorControl
                                    ' Colour controls take the posted control_string instead of a
                                    ' numeric value.
                                    cCtrlStatus.ControlString = control_string
                            End Select

                            ' Any response other than All_Success is reported to the page as a
                            ' warning holding a small JSON text.
                            Dim r = CAPICode.CAPIControlHandler(cCtrlStatus)
                            If Not r = CAPI.CAPIControlResponse.All_Success Then
                                control_err = "{ ""Response"":""Error, controlling device"" }"
                            End If
                            ' Only one control is operated per request, even if several share the
                            ' same control use.
                            Exit For
                        End If
                    Next
                    If Not control_err = "" Then
                        pageCommands.Add("popwarningmessage", control_err)
                    End If
                Catch exc As Exception
                    Global_Utils.WriteMon(ELogType.Warning, "HomeSeer", "Error in control_device_by_controluse: " & exc.Message)
                End Try
            Case "control_device_by_value"
                'control the device by value (used on dashboard)
                Try
                    ' As above, a refid of 0 does nothing at all, and no warning is shown.
                    Dim value = Convert.ToDouble(request_args("value"))
                    Dim action = ""
                    If refid <> 0 Then
                        Dim dv As Scheduler.Classes.DeviceClass = CType(Scheduler.Global_Lists.DeviceListSync.Item("K" & refid.ToString), Scheduler.Classes.DeviceClass)
                        If dv IsNot Nothing Then
                            If Not SyvoNia.Global_Utils.CheckUserHasAccess(Global_UtilsHS4.functions.user, dv.HSUserAccess) Then
                                action = "Error, controlling device, user does not have access to device"
                            Else
                                ' The control is chosen by the posted value through
                                ' GetDeviceCAPIControlMatch; when none matches, the miss is only
                                ' logged and the page sees no message.
                                Dim ctrlmatch = Global_Utils.GetDeviceCAPIControlMatch(dv, value)

                                If ctrlmatch IsNot Nothing Then
                                    ctrlmatch.ControlValue = value
                                    Dim r = CAPICode.CAPIControlHandler(ctrlmatch)
                                    If Not r = CAPI.CAPIControlResponse.All_Success Then
                                        action = "Error, unable to control device"
                                    Else
                                        'we did it
                                    End If
                                Else
                                    Global_Utils.WriteMon("Warning", "Dashboard controldevicebyvalue ref " & refid.ToString & " value " & value.ToString & " not found", "", 0, "HomeSeer", 0, True, 0, 0)
                                End If
                            End If
                        Else
                            Global_Utils.WriteMon("Warning", "Dashboard controldevicebyvalue ref " & refid.ToString & " not found", "", 0, "HomeSeer", 0, True, 0, 0)
                            action = "Error, controlling device, not found"
                        End If
                    End If
                    If action <> "" Then
                        pageCommands.Add("popwarningmessage", action)
                    End If
                Catch ex As Exception

                End Try
            Case "dashboard_main_html"
                Try
                    Dim screenwidth As String = request_args("screenwidth")

                    ' The whole query string is passed on so that the dashboard renderer can read
                    ' its own fields.
                    UpdateDashboardMain(state, querystring)

                Catch

                End Try
            Case "update_custom_card"
                Dim force_layout = False
                ' forcelayout must be present, because ToLower runs on it directly; only "true",
                ' in any letter case, forces a layout.
                If request_args("forcelayout").ToLower() = "true" Then force_layout = True

                ' This call is outside any Try, so an error in rendering the card propagates to
                ' the caller.
                UpdateCustomCardHTML(request_args("widget_id"), force_layout, querystring)
            Case "add_custom_card"
                'copy card to dashboard
                Try

                    Dim dashboard_id = request_args("dashboard_id")
                    Dim card_file = request_args("file")

                    ' The dashboard object is needed for its layout and for the card format
                    ' defaults copied onto the new card below.
                    Dim dash = Global_UtilsHS4.functions.dashboard_by_id(dashboard_id)

                    ' The card file is added to the dashboard by the user's dashboard set, which
                    ' returns the new widget's id for the lookups that follow.
                    Dim widId = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user)).AddCustomCardToDashboard(dashboard_id, card_file)

                    Dim dashWidget As CustomWidget
                    Dim widgetmngr = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                    'adjust card for layout
                    If dash.Layout = DASHBOARD_LAYOUT.CUSTOM Then
                        dashWidget = CType(widgetmngr.WidgetById(widId), CustomWidget)

                        ' On a custom (fixed position) layout the new card starts at 300,300; on a
                        ' row/column layout at 0,0; on any other layout its position is left as it
                        ' was created.
                        dashWidget.Top = 300
                        dashWidget.Left = 300

                    ElseIf dash.Layout = DASHBOARD_LAYOUT.RowCol Then

                        dashWidget = CType(widgetmngr.WidgetById(widId), CustomWidget)

                        dashWidget.Top = 0
                        dashWidget.Left = 0
                    Else
                        dashWidget = CType(widgetmngr.WidgetById(widId), CustomWidget)
                    End If

                    ' The dashboard-wide card format settings become the new card's border,
                    ' background and stretch values, so an added card matches the dashboard's
                    ' defaults.
                    dashWidget.BorderSize = dash.FormatBorderSize
                    dashWidget.BorderSize = dash.FormatBorderSize
                    dashWidget.BorderRadius = dash.FormatBorderRadius
                    dashWidget.BorderColor = dash.FormatBorderColor
                    dashWidget.BackgroundColor = dash.FormatBackgroundColor
                    dashWidget.BackgroundImage = dash.FormatBackgroundImage
                    dashWidget.BackgroundOpacity = dash.FormatBackgroundOpacity
                    dashWidget.BackgroundImage = dash.FormatBackgroundImage
                    dashWidget.StretchBackground = dash.FormatStretchBackground

                    Dim widgetHtml As String = ""
                    ' The grid item template is filled with the new widget id and the dashboard
                    ' name, producing the HTML the browser inserts.
                    widgetHtml = Global_Vars.gWebServer.TemplateFile(state, IO.File.ReadAllText(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\includes\dashboard_grid_item.html")), "widget_id=" & widId & "&dashboard=" & dash.Name, "")

                    ' The command name tells the browser which grid to insert into, so it must
                    ' match the dashboard layout.
                    If dash.Layout = DASHBOARD_LAYOUT.CUSTOM Then
                        pageCommands.Add("ADD_GRID_ITEM_FIXED", widgetHtml)
                    ElseIf dash.Layout = DASHBOARD_LAYOUT.RowCol Then
                        pageCommands.Add("ADD_GRID_ITEM_ROWCOL", widgetHtml)
                    Else
                        pageCommands.Add("ADD_GRID_ITEM", widgetHtml)
                    End If

                    pageCommands.Add("popsuccessmessage", "Card added")

                Catch ex As Exception
                    'not copied
                End Try
            Case "save_custom_card_edits"
                'save custom card setup
                Try
                    Dim wId = request_args("wid")
                    Dim mgr = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))
                    Dim dashWidget As CustomWidget = CType(mgr.WidgetById(wId), CustomWidget)
                    If dashWidget IsNot Nothing Then
                        ' All existing saved values are removed first, so a save_ field not posted
                        ' this time, such as an unchecked box, does not keep its old value.
                        Global_UtilsHS4.functions.remove_all_saved_values(wId)
                        Dim bRedraw As Boolean
                        ' Common size, border, background and dashboard move settings are applied
                        ' here, and bRedraw comes back True when any of them changed.
                        HandleCardCommonSettings(dashWidget, bRedraw, request_args)

                        ' Every posted field whose name starts with "save_" is stored under its
                        ' full name, so "save_title=Kitchen" is stored as key "save_title".
                        For Each key As String In request_args.Keys
                            If key.StartsWith("save_") Then
                                dashWidget.SaveSavedValue(key, request_args(key))
                            End If
                        Next

                        ' The card is saved before the copy below, so that copy reads the values
                        ' just stored.
                        mgr.SaveWidget(dashWidget)

                        ' Copying display settings alters other cards on the dashboard, so a full
                        ' page refresh is forced.
                        If request_args("copy_display") = "on" Then
                            CopyDisplaySettingsToAllCards(dashWidget)
                            bRedraw = True
                        End If

                        ' Without any layout change only this card's HTML is re-rendered in place
                        ' instead of refreshing the whole page.
                        If bRedraw Then
                            pageCommands.Add("REFRESH", "TRUE")
                        Else
                            UpdateCustomCardHTML(wId, False, "")
                        End If

                    End If
                Catch ex As Exception

                End Try
            Case "upload_card_file_action"
                Try

                    Dim card = request_args("qqfile")
                    Dim dbid = request_args("dbid")
                    Dim tfile = request_args("_Temp_File")
                    Try
                        ' The uploaded name is joined to the Custom cards folder, and the
                        ' temporary file named in _Temp_File must lie in the temp folder; either
                        ' check failing throws and shows an upload error.
                        Dim newfile = Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\Dashboards\Cards\Custom\" & card)
                        If Not IsPathInsideFolder(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\Dashboards\Cards\Custom\"), newfile) OrElse Not IsPathInsideFolder(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\temp"), tfile) Then
                            Throw New ArgumentException("Invalid file name")
                        End If
                        ' An existing card with the same name is never overwritten; the user has
                        ' to delete it first.
                        If File.Exists(newfile) Then
                            divToUpdate.Add("card_upload_message", "Unable to upload card, a card with the same name already exists. Please delete the existing card first.")
                            Exit Sub
                        Else
                            File.Copy(tfile, newfile, True)

                            Dim newFileList = Global_UtilsHS4.functions.read_single_card_file(newfile)
                            ' The copied file is parsed as a card, and a card is accepted only
                            ' when name, file, version and author are all non-empty.
                            If newFileList.name <> "" And newFileList.file <> "" And newFileList.version <> "" And newFileList.author <> "" Then
                                divToUpdate.Add("card_upload_message", "Card uploaded successfully")
                                'update cards list here
                                Dim tHtml = Global_Vars.gWebServer.TemplateFile(state, IO.File.ReadAllText(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\includes\cards_list.html")), "dashboardid=" & dbid, "")
                                divToUpdate.Add("cards-list", tHtml)
                            Else
                                divToUpdate.Add("card_upload_message", "Unable to upload card, card is not formatted correctly")
                            End If
                        End If
                    Catch ex As Exception
                        divToUpdate.Add("card_upload_message", "Error uploading card: " & ex.Message)
                    End Try
                Catch

                End Try
            Case "upload_image_file_action"
                Try
                    Dim card = request_args("qqfile")
                    Dim widget_id = request_args("widget_id")
                    ' The temporary file field name includes the widget id, so widget "w7" reads
                    ' "ImageFileUploadw7_Temp_File".
                    Dim tfile = request_args("ImageFileUpload" & widget_id & "_Temp_File")

                    Try
                        Dim imagePath = Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\images\Dashboards\Uploaded\" & card)
                        If Not IsPathInsideFolder(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\images\Dashboards\Uploaded\"), imagePath) OrElse Not IsPathInsideFolder(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\temp"), tfile) Then
                            Throw New ArgumentException("Invalid file name")
                        End If
                        ' The third argument True lets an upload replace an existing image of the
                        ' same name.
                        File.Copy(tfile, imagePath, True)
                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Error uploading image file:  " & ex.Message)
                    End Try

                Catch

                End Try
            Case "upload_dashboard_image_set_file"
                Try
                    Dim card = request_args("qqfile")
                    Dim tfile = request_args("ImageFileUpload_Temp_File")

                    ' The dashboard image dialog posts its temp file under one of two field names,
                    ' and the second is tried only when the first is absent.
                    If tfile Is Nothing Then tfile = request_args("FormatImageFileUpload_Temp_File")
                    Try
                        Dim imagePath = Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath + "\html\images\Dashboards\Uploaded\" + card)
                        If Not IsPathInsideFolder(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath + "\html\images\Dashboards\Uploaded\"), imagePath) OrElse Not IsPathInsideFolder(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\temp"), tfile) Then
                            Throw New ArgumentException("Invalid file name")
                        End If
                        ' No overwrite flag is given here, so an existing image of the same name
                        ' throws and the error is only logged.
                        File.Copy(tfile, imagePath)
                    Catch ex As Exception
                        Global_Utils.WriteMon(ELogType.Error, "HomeSeer", "Error uploading image file: " & ex.Message)
                    End Try

                Catch

                End Try
            Case "filelisting"
                ' Get the requested directory in an ajax call from jqueryFileTree
                Try
                    Dim sDir As String = request_args("dir")

                    ' Show all the files minus some patterns
                    Dim aFiles = GetAllFilesInDirectory(sDir, Nothing)
                    ' Each entry returned for the directory is already an HTML fragment, and they
                    ' are joined inside one list element for the file tree widget.
                    Dim html = "<ul class='jqueryFileTree list-group'>"
                    For Each cFile In aFiles
                        html += cFile
                    Next
                    html += "</ul>"
                    ' The listing is sent as raw HTML through RawData rather than as a page
                    ' command.
                    RawData = html
                Catch

                End Try

            Case "reset_locations"
                'send widget_id , get dashboard, set all positions to -1
                Try
                    ' The dashboard is found by name. Setting top and left to -1 resets every
                    ' card's position, and a name that finds no cards produces a warning.
                    Dim wids = Global_UtilsHS4.functions.widgets_for_dashboard(request_args("dashboard_name"))
                    If wids IsNot Nothing Then
                        For Each wid In wids
                            wid.Top = -1
                            wid.Left = -1
                        Next
                        pageCommands.Add("REFRESH", "TRUE")
                    Else
                        pageCommands.Add("popwarningmessage", "Unable to reset dashboard, is a valid dashboard displayed?")
                    End If

                Catch

                End Try
            Case "cardsetlocation"
                Try
                    ' Both coordinates must be integers; a bad value throws before the card is
                    ' touched.
                    Dim left = Convert.ToInt32(request_args("left"))
                    Dim top = Convert.ToInt32(request_args("top"))

                    Dim widgetmngr = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                    Dim dashWidget = widgetmngr.WidgetById(request_args("cardid"))

                    dashWidget.Left = left
                    dashWidget.Top = top

                    ' All of the user's dashboards are saved after the single card is moved.
                    Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user)).SaveDashboards()
                Catch

                End Try
            Case "new_card_size"

                Try
                    Dim widgetmngr = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))
                    Dim dashWidget = widgetmngr.WidgetById(request_args("cardid"))
                    Dim width = request_args("width")
                    Dim height = request_args("height")
                    ' Width and height are each optional, and only the ones posted are changed.
                    If height IsNot Nothing Then
                        dashWidget.Height = Convert.ToInt32(height)
                    End If
                    If width IsNot Nothing Then
                        dashWidget.Width = Convert.ToInt32(width)
                    End If
                    Try
                        Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user)).SaveDashboards()
                    Catch
                        'problem saving card
                    End Try
                    ' With refresh "true" the page reloads; otherwise the card is re-rendered from
                    ' its card file under the Cards folder and replaced in the "card_update_"
                    ' element for its id.
                    If request_args("refresh") = "true" Then
                        pageCommands.Add("REFRESH", "TRUE")
                    Else
                        Dim newDiv = ""

                        newDiv = Global_Vars.gWebServer.TemplateFile(state, IO.File.ReadAllText(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\Dashboards\Cards\" & dashWidget.CardFile)), "widget_id=" & dashWidget.Id, "")
                        divToUpdate.Add("card_update_" & dashWidget.Id, newDiv)
                    End If

                Catch

                End Try
            Case "cardreorder"

                Try
                    Dim widgetmngr = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                    ' order lists widget ids in their new display order, and numbering starts at
                    ' 1.
                    Dim ordered As String() = request_args("order").Split(",")
                    Dim order = 1

                    For Each item In ordered
                        Dim dashWidget = widgetmngr.WidgetById(item)

                        ' Ids that match no card are skipped without using up a number, so "a,x,b"
                        ' with x unknown gives a=1 and b=2.
                        If dashWidget IsNot Nothing Then
                            dashWidget.Order = order
                            order = order + 1

                            'send blank status div here
                            UpdateStatusDivsDashboard(state, 0, dashWidget)
                        End If

                    Next

                    Try
                        ' The new order is persisted once after every card in the list has been
                        ' renumbered.
                        Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user)).SaveDashboards()
                    Catch

                    End Try

                Catch

                End Try

            Case "pollbackdb"
                'go back to dashboard, stop polling
                Try
                    ' pollth is a field shared across requests, so returning to the dashboard
                    ' stops any polling thread still running before navigating.
                    If pollth IsNot Nothing Then
                        pollth.Abort()
                    End If
                Catch

                End Try
                Dim dbname = request_args("dashboard_name")
                pageCommands.Add("newpage", "/dashboard.html?dashboard=" & HttpUtility.UrlEncode(dbname, System.Text.Encoding.UTF8))


            Case "polldb"

                Dim dbname = request_args("dashboard_name")
                If pollth IsNot Nothing Then
                    Try
                        pollth.Abort()
                    Catch

                    End Try
                End If

                ' A previous polling thread is stopped first so only one runs at a time, and the
                ' dashboard name is handed to PollThreadDB as the thread's start argument.
                pollth = New Thread(AddressOf PollThreadDB)
                pollth.Start(dbname)

                'open polling dialog
                pageCommands.Add("newpage", "/poll.html")

            Case "record"
                'send record action
                Try
                    ' Recording is refused unless recordings are kept locally or uploaded.
                    If Global_Vars.gKeepRecordings = False And Global_Vars.gUploadRecordings = False Then
                        pageCommands.Add("popwarningmessage", "Cannot record, enable 'Save Recordings Locally' in Setup")
                    Else
                        Dim camid = request_args("camid")
                        ' The camera id from the request starts a 10 second capture, matching the
                        ' success message.
                        Global_Vars2.HST_Server.FoscamAccess.StartVideoCapture(request_args("camid"), 10, "From Dashboard View")
                        pageCommands.Add("popsuccessmessage", "10 Second recording started...")
                    End If
                Catch
                    'problem starting recording
                End Try
            Case "delete_dashboard"

                'delete a dashboard
                Try
                    Dim did = request_args("dashboard_id")
                    Dim user = Global_Utils.GetUserID(Global_UtilsHS4.functions.user)

                    Dim userDash = Global_Vars.gDashboardManager.GetUserDashboards(user)
                    ' Deletion failures are swallowed, and the browser is sent to the devices page
                    ' in every case.
                    userDash.DeleteDashboard(did)

                Catch

                End Try
                pageCommands.Add("newpage", "devices.html")
            Case "save_dashboard_settings"
                Dim dbname = request_args("dashboard_name")
                'save dashboard settings
                Try
                    Dim did = request_args("dashboard_id")
                    ' dbname starts as the posted dashboard name; it is changed if the dashboard
                    ' is renamed and used afterwards for card lookups and the final redirect.
                    Dim dash As Dashboard = Global_UtilsHS4.functions.dashboard_by_id(did)
                    Dim user = Global_Utils.GetUserID(Global_UtilsHS4.functions.user)
                    Dim userDash = Global_Vars.gDashboardManager.GetUserDashboards(user)

                    ' Background

                    If dash IsNot Nothing Then

                        'handle edit dashboard form

                        'save background color
                        Dim color = request_args("background_color")
                        dash.BackgroundColor = color

                        'save background image
                        Dim img = request_args("background_image")

                        ' For example "\images\bg.png" becomes "images/bg.png".
                        img = img.Replace("\", "/") ' forward slashes so the code that builds the img src link works
                        If img.StartsWith("/") Then
                            img = img.Substring(1) ' trim off the leading slash in the path
                        End If
                        dash.BackgroundImage = img

                        dash.StretchBackground = False
                        If request_args("stretch_background") = "on" Then
                            dash.StretchBackground = True
                        End If

                        ' set background opacity
                        Dim backgroundopacity As String = request_args("background_opacity")
                        ' A missing opacity is stored as an empty string rather than Nothing.
                        If Scheduler.Global_Utils.StringIsNullOrEmpty(backgroundopacity) Then
                            backgroundopacity = ""
                        End If
                        dash.BackgroundOpacity = backgroundopacity


                        'rename dashboard
                        Dim renameDashName = request_args("rename_dashboard")
                        ' The comparison ignores letter case, so changing only the case, such as
                        ' "Kitchen" to "kitchen", is not treated as a rename.
                        If Not Scheduler.Global_Utils.StringIsNullOrEmpty(renameDashName) AndAlso Not dbname.ToLower() = renameDashName.ToLower() Then
                            If userDash.DashboardNameExists(renameDashName) Then
                                pageCommands.Add("popwarningmessage", "Dashboard name already exists, please choose another")
                                Exit Sub
                            Else
                                dash.Name = renameDashName
                                dbname = renameDashName
                            End If
                        End If

                        'save layout
                        Dim newLayout = Convert.ToInt32(request_args("dashboard_layout"))
                        ' The layout number must convert to an integer; a negative number stops
                        ' the request with a warning before anything is saved, though the changes
                        ' above stay on the in-memory dashboard.
                        If newLayout < 0 Then
                            pageCommands.Add("popwarningmessage", "Invalid dashboard layout selected")
                            Exit Sub
                        Else
                            If newLayout <> dash.Layout Then
                                ' When the layout changes to 0 or 1, every card's position is
                                ' reset to -1 and its size to 0 so that the new layout places and
                                ' sizes them afresh.
                                If newLayout = 0 Or newLayout = 1 Then

                                    ' The lookup uses dbname, which already carries any new name
                                    ' set by the rename above.
                                    Dim widgetsForDashboard = Global_UtilsHS4.functions.widgets_for_dashboard(dbname)
                                    For Each dashWidget In widgetsForDashboard
                                        dashWidget.Left = -1
                                        dashWidget.Top = -1
                                        dashWidget.Width = 0
                                        dashWidget.Height = 0
                                    Next
                                End If
                            End If
                            ' The new layout is stored even when it equals the old one.
                            dash.Layout = CType(newLayout, DASHBOARD_LAYOUT)
                        End If

                        'save default dashboard

                        dash.Default = False
                        ' Other dashboards lose their default flag before this one gains it, so
                        ' that at most one dashboard is the default.
                        If request_args("default_dashboard") = "on" Then
                            userDash.ClearDefaultDashboard()
                            dash.Default = True
                        End If

                        ' save hide_header,verify/save element position
                        Dim oldHHeader As Boolean = dash.HideHeader
                        Dim oldHNav As Boolean = dash.HideNavbar

                        ' Both flags are cleared and then set only from "on" values, because
                        ' unchecked boxes are not posted.
                        dash.HideHeader = False
                        dash.HideNavbar = False

                        If request_args("hide_header") = "on" Then
                            dash.HideHeader = True
                        End If
                        If request_args("hide_navbar") = "on" Then
                            dash.HideNavbar = True
                        End If

                        ' Cards are shifted to make up for the header (40) and navbar (60)
                        ' appearing or disappearing. Hiding both moves cards by -100; showing the
                        ' header while hiding the navbar moves them by 40 - 60 = -20.
                        Dim nMove As Integer = 0
                        If Not oldHHeader = dash.HideHeader Then
                            If dash.HideHeader = True Then
                                nMove = -40
                            Else
                                nMove = 40
                            End If
                        End If
                        If Not oldHNav = dash.HideNavbar Then
                            If dash.HideNavbar = True Then
                                nMove = nMove - 60
                            Else
                                nMove = nMove + 60
                            End If
                        End If

                        ' The offset is applied to every card on the dashboard, found by its
                        ' possibly new name.
                        If nMove <> 0 Then
                            Dim dashWidgets = Global_UtilsHS4.functions.widgets_for_dashboard(dbname)
                            For Each dashWidget In dashWidgets
                                dashWidget.Top += nMove
                            Next
                        End If
                        '
                        ' CARD GLOBAL FORMATTING
                        '

                        ' set border
                        dash.FormatBorderSize = Convert.ToInt32(request_args("format_border_size"))

                        ' set border radius
                        dash.FormatBorderRadius = request_args("format_border_radius")

                        ' set border color
                        dash.FormatBorderColor = request_args("format_border_color")

                        ' Set background color
                        dash.FormatBackgroundColor = request_args("format_background_color")

                        ' set background image
                        dash.FormatBackgroundImage = request_args("format_background_image")

                        ' Set opacity
                        dash.FormatBackgroundOpacity = request_args("format_background_opacity")

                        ' Card format fields are copied straight from the form; the border size
                        ' must be numeric, and backslashes in the format image path become forward
                        ' slashes.
                        If dash.FormatBackgroundImage <> "" Then
                            dash.FormatBackgroundImage = dash.FormatBackgroundImage.Replace("\", "/")
                        End If

                        ' As with the other checkboxes, false is the default unless "on" arrives.
                        dash.FormatStretchBackground = False
                        If request_args("format_stretch_background") = "on" Then
                            dash.FormatStretchBackground = True
                        End If

                        Try
                            ' All settings changes are persisted in one save; a failure here is
                            ' swallowed.
                            Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user)).SaveDashboards()
                        Catch
                            'problem saving settings
                        End Try

                    End If

                Catch

                End Try
                ' The redirect runs even after errors, using dbname, so a renamed dashboard opens
                ' under its new name.
                pageCommands.Add("newpage", "dashboard.html?dashboard=" & HttpUtility.UrlEncode(dbname, System.Text.Encoding.UTF8))
            Case "control"
                'control device
                ControlDeviceLocal(refid, request_args, pageRestriction)

            Case "card_up", "card_down"
                ' Moving a card up or down shares one branch, and the action name chooses the
                ' direction.
                Console.WriteLine("card up/down")
                Try
                    Dim widgetId = request_args("widget_id")
                    Dim widgetmngr As DashboardManager.UserDashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))
                    Dim dashWidget = widgetmngr.WidgetById(widgetId)
                    Dim updatedWidget As Widget = Nothing

                    ' Get the widget order and change it to a lower value to move it closer to the front of the dashboard
                    If request_args("action") = "card_up" Then 'Card order up
                        ' The result of the order change is not checked; the dashboard is
                        ' re-rendered either way.
                        If widgetmngr.WidgetOrderUp(widgetId, updatedWidget) Then
                        End If
                    Else 'Card order down
                        If widgetmngr.WidgetOrderDown(widgetId, updatedWidget) Then
                        End If
                    End If
                    ' The dashboard is re-rendered by name, found from the moved card's dashboard
                    ' id, and a forced layout follows.
                    UpdateDashboardMain(state, "dashboard=" & widgetmngr.DashboardNameById(dashWidget.DashboardId))
                    pageCommands.Add("FORCELAYOUT", "TRUE")
                Catch ex As Exception

                End Try

            Case "card_device_select_feature"
                'select a new ref for a device card
                Try
                    Dim widgetId = request_args("widget_id")

                    ' Picking a new device replaces the card's device ref and feature list in
                    ' memory without saving, so a later cancel can restore the snapshot taken when
                    ' the dialog opened.
                    Dim newRef = request_args("newref")
                    Dim userWidgets As DashboardManager.UserDashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                    Dim dashWidget As DeviceWidget = CType(userWidgets.WidgetById(widgetId), DeviceWidget)
                    dashWidget.DeviceRef = newRef

                    Dim device = Scheduler.Global_Utils.GetDeviceByRef(newRef)
                    Dim order As Integer = 0
                    ' The feature list is rebuilt from the device's associated devices, keyed by
                    ' ref text and ordered as found; children 101 and 102 become keys "101" and
                    ' "102" with orders 0 and 1.
                    dashWidget.AllFeatures.Clear()
                    For Each feature In device.HSAssociatedDevices
                        Dim featureProps = New DeviceWidget.FeatureProperties()
                        featureProps.Order = order
                        order = order + 1
                        featureProps.Ref = feature
                        dashWidget.AllFeatures.Add(feature.ToString, featureProps)
                    Next

                    Dim widget_id = "widget_id=" + request_args("widget_id")

                    ' The features part of the edit dialog is re-rendered for this widget so the
                    ' newly picked device's features appear.
                    Dim dialogFeatures = Global_Vars.gWebServer.TemplateFile(state, IO.File.ReadAllText(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\Dashboards\Cards\Internal\card_device_dialogs_features.html")), widget_id, "")

                    divToUpdate.Add("edit_device_dialog_features_" & widgetId, dialogFeatures)
                Catch

                End Try
            Case "card_thermostat_select_feature"
                'select a new ref for a thermostat card

                Try
                    Dim widgetId = request_args("widget_id")

                    Dim newRef = request_args("newref")
                    Dim userWidgets As DashboardManager.UserDashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                    ' Same steps as the device card branch above, on a thermostat card,
                    ' re-rendering the same features dialog template.
                    Dim dashWidget As ThermostatWidget = CType(userWidgets.WidgetById(widgetId), ThermostatWidget)
                    dashWidget.DeviceRef = newRef

                    Dim device = Scheduler.Global_Utils.GetDeviceByRef(newRef)
                    Dim order As Integer = 0
                    dashWidget.AllFeatures.Clear()

                    For Each feature In device.HSAssociatedDevices
                        Dim featureProps = New DeviceWidget.FeatureProperties()
                        featureProps.Order = order
                        order = order + 1
                        featureProps.Ref = feature
                        dashWidget.AllFeatures.Add(feature.ToString, featureProps)
                    Next

                    Dim widget_id = "widget_id=" + request_args("widget_id")

                    Dim dialogFeatures = Global_Vars.gWebServer.TemplateFile(state, IO.File.ReadAllText(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\Dashboards\Cards\Internal\card_device_dialogs_features.html")), widget_id, "")

                    divToUpdate.Add("edit_device_dialog_features_" & widgetId, dialogFeatures)
                Catch

                End Try
            Case "edit_device_card", "edit_thermostat_card"
                Try
                    ' Opening either edit dialog snapshots the current device ref and feature list
                    ' into the Temp properties, which the cancel actions use to restore the card.
                    Dim widgetId = request_args("widget_id")
                    Dim userwidgets As DashboardManager.UserDashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                    Dim widget_id = "widget_id=" + request_args("widget_id")
                    '
                    ' DEVICE WIDGET
                    '

                    Dim devWidget As DeviceWidget = CType(userwidgets.WidgetById(widgetId), DeviceWidget)

                    'Make a copy of the device ref for the dialog
                    devWidget.DeviceRefTemp = devWidget.DeviceRef

                    'make a copy of the features list for the dialog
                    devWidget.AllFeaturesTemp = devWidget.AllFeatures.Values.ToList()
                    ' The snapshot is sorted by each feature's Order, so the dialog lists features
                    ' in display order.
                    devWidget.AllFeaturesTemp = devWidget.AllFeaturesTemp. _
                    Select(Function(x) x). _
                    OrderBy(Function(p) p.Order).ToList()


                    Dim newDialogFeatures = Global_Vars.gWebServer.TemplateFile(state, IO.File.ReadAllText(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\Dashboards\Cards\Internal\card_device_dialogs_features.html")), widget_id, "")

                    divToUpdate.Add("edit_device_dialog_features_" & widgetId, newDialogFeatures)
                Catch ex As Exception

                End Try

            Case "delete_card"
                'delete a dashboard card
                Dim widgetId = ""
                Try
                    ' DELETEDIV is sent even if deleting the card failed, using whatever widget id
                    ' was read.
                    widgetId = request_args("widget_id")

                    Dim userwidgets As DashboardManager.UserDashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                    userwidgets.DeleteWidget(widgetId)

                Catch

                End Try
                pageCommands.Add("DELETEDIV", "id_" & widgetId)
                'prevent scrolling to top when deleting a card
                pageCommands.Add("FORCELAYOUT", "TRUE")
            Case "clear_all"
                'clear all status divs
                Dim card_ref As String
                ' The open dialog's widget id comes from the first field whose name starts with
                ' "device_card_widget_id_".
                For Each kvp1 As String In request_args.Keys
                    If kvp1.StartsWith("device_card_widget_id_") Then
                        'find widget_id of opened dialog
                        card_ref = request_args(kvp1)
                        Exit For
                    End If
                Next

                Dim curruserwidgets As DashboardManager.UserDashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                Dim currwidget As DeviceWidget = CType(curruserwidgets.WidgetById(card_ref), DeviceWidget)
                If currwidget IsNot Nothing Then

                    ' Every card-level and per-feature display flag is switched off in memory
                    ' before the page refreshes.
                    currwidget.ShowName = False
                    currwidget.ShowLocation2 = False
                    currwidget.ShowLocation1 = False
                    currwidget.ShowFeatureBar = False

                    For Each flist In currwidget.AllFeatures.Values
                        flist.ShowName = False
                        flist.ShowStatusText = False
                        flist.ShowControls = False
                    Next
                End If
                pageCommands.Add("REFRESH", "TRUE")
            Case "toggle_dashboard_edit"

                Try
                    Dim currwidgets As DashboardManager.UserDashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))
                    ' Edit mode belongs to the user's dashboard set, so toggling it affects all of
                    ' that user's dashboards.
                    currwidgets.EditMode = Not currwidgets.EditMode
                Catch
                End Try

                pageCommands.Add("REFRESH", "TRUE")
            Case "save_device_card_edits"
                Try
                    Dim card_ref As String
                    ' As in clear_all, the widget id comes from the first "device_card_widget_id_"
                    ' field.
                    For Each kvp1 As String In request_args.Keys
                        If kvp1.StartsWith("device_card_widget_id_") Then
                            'find widget_id of opened dialog
                            card_ref = request_args(kvp1)
                            Exit For
                        End If
                    Next

                    'save values from edit card dialog
                    Dim curruserwidgets As DashboardManager.UserDashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                    Dim currwidget As DeviceWidget = CType(curruserwidgets.WidgetById(card_ref), DeviceWidget)
                    If currwidget IsNot Nothing Then

                        'When saving the card edits, we maybe set a new device ref first
                        currwidget.DeviceRefTemp = currwidget.DeviceRef

                        Dim bCardRedraw As Boolean
                        ' The common settings are applied first; their result flag starts the
                        ' decision between a full refresh and a single-card re-render.
                        HandleCardCommonSettings(currwidget, bCardRedraw, request_args)

                        '
                        ' DEVICE CARD SETTINGS
                        '
                        currwidget.ShowName = False
                        ' All display flags are cleared and then set again only for checkboxes
                        ' posted as "on".
                        currwidget.ShowLocation2 = False
                        currwidget.ShowLocation1 = False
                        currwidget.ShowFeatureBar = False
                        currwidget.ShowLastChange = False
                        ' save device card settings
                        If request_args("show_feature_bar") = "on" Then
                            currwidget.ShowFeatureBar = True
                        End If
                        If request_args("show_name") = "on" Then
                            currwidget.ShowName = True
                        End If
                        If request_args("show_location2") = "on" Then
                            currwidget.ShowLocation2 = True
                        End If
                        If request_args("show_location1") = "on" Then
                            currwidget.ShowLocation1 = True
                        End If
                        If request_args("show_last_change") = "on" Then
                            currwidget.ShowLastChange = True
                        End If

                        ' card styles
                        currwidget.LocationColor = request_args("location_color")
                        currwidget.LocationSize = request_args("location_size")

                        currwidget.NameColor = request_args("name_color")
                        currwidget.NameSize = request_args("name_size")

                        currwidget.FeatureNameColor = request_args("feature_name_color")
                        currwidget.FeatureNameSize = request_args("feature_name_size")
                        currwidget.FeatureStatusColor = request_args("feature_status_color")
                        currwidget.FeatureStatusSize = request_args("feature_status_size")
                        currwidget.LastChangeColor = request_args("last_change_color")
                        currwidget.LastChangeSize = request_args("last_change_size")

                        ' save changed device ref
                        If Not currwidget.DeviceRefTemp = currwidget.DeviceRef Then
                            bCardRedraw = True 'a new device will need redraw
                        End If

                        ' Feature visibility uses fields named "show_feature!" followed by the
                        ' feature ref. Each feature starts hidden, and the inner loop searches for
                        ' a posted field whose part after "!" equals that feature's ref.
                        For Each feat In currwidget.AllFeatures.Values
                            feat.ShowFeature = False
                            Dim rKey = ""
                            For Each kvp1 In request_args.Keys
                                Dim skey = CType(kvp1, String)
                                If skey.Contains("!") Then
                                    Try
                                        rKey = skey.Split("!"c)(1)
                                        If rKey = feat.Ref.ToString Then
                                            Exit For
                                        Else
                                            rKey = 0
                                        End If
                                    Catch ex As Exception
                                    End Try
                                End If
                            Next
                            If Not rKey = "" Then
                                If request_args("show_feature!" & rKey) = "on" Then
                                    feat.ShowFeature = True
                                End If
                            End If
                        Next
                        'handle features in site map order
                        Dim sm As Integer = 0
                        ' Fields starting with "save_feature_item" carry feature refs in display
                        ' order, and they are read in posted order. Each known ref gets the next
                        ' number from 0, and an unknown ref throws inside the Try and is skipped
                        ' without using a number.
                        For Each kvp1 As String In request_args.Keys
                            If kvp1.StartsWith("save_feature_item") Then
                                Dim r = request_args(kvp1)
                                Try
                                    currwidget.AllFeatures(r).Order = sm
                                    sm += 1
                                Catch
                                    'last change
                                End Try
                            End If
                        Next

                        ' The card is saved before display settings are copied, so the copy reads
                        ' the new values.
                        curruserwidgets.SaveWidget(currwidget)
                        'if we selected copy display to all cards....
                        If request_args("copy_display") = "on" Then
                            'copy display settings to all device cards
                            CopyDisplaySettingsToAllCards(currwidget)
                            bCardRedraw = True
                        End If
                        'we toggled show/hide device name or location, need to completely redraw the card html here
                        If bCardRedraw Then
                            ' A redraw refreshes the whole page; otherwise only this card is
                            ' re-rendered from card_device.html with its ref and widget id.
                            pageCommands.Add("REFRESH", "TRUE")
                        Else
                            Dim newDeviceDiv = Global_Vars.gWebServer.TemplateFile(state, IO.File.ReadAllText(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\Dashboards\Cards\Internal\card_device.html")), "ref=" & currwidget.DeviceRef.ToString() & "&widget_id=" & currwidget.Id, "")
                            divToUpdate.Add("card_update_" & currwidget.Id, newDeviceDiv)
                        End If
                    End If
                Catch ex As Exception

                End Try

            Case "save_thermostat_card_edits"
                Dim card_ref As String
                ' Thermostat dialog fields carry the widget id as a suffix, so for widget "abc"
                ' the name checkbox is "show_name_abc".
                For Each kvp1 As String In request_args.Keys
                    If kvp1.StartsWith("thermostat_card_widget_id_") Then
                        'find widget_id of opened dialog
                        card_ref = request_args(kvp1)
                        Exit For
                    End If
                Next


                Dim curruserwidgets As DashboardManager.UserDashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                Dim currwidget As ThermostatWidget = CType(curruserwidgets.WidgetById(card_ref), ThermostatWidget)

                If currwidget IsNot Nothing Then

                    'When saving the card edits, we maybe set a new device ref first
                    currwidget.DeviceRefTemp = currwidget.DeviceRef

                    Dim bCardRedraw As Boolean
                    ' Common settings come first, as for device cards, and set the redraw flag.
                    HandleCardCommonSettings(currwidget, bCardRedraw, request_args)

                    '
                    ' DEVICE CARD SETTINGS
                    '
                    currwidget.ShowName = False
                    currwidget.ShowLocation2 = False
                    currwidget.ShowLocation1 = False
                    currwidget.ShowFeatureBar = False
                    currwidget.ShowTemperature = False
                    currwidget.ShowHeatControls = False
                    currwidget.ShowCoolControls = False
                    currwidget.ShowModeControls = False
                    currwidget.ShowFanModeControls = False

                    ' save thermostat card settings
                    If request_args("show_feature_bar_" & card_ref) = "on" Then
                        ' Each flag was cleared above and is restored only when its suffixed
                        ' checkbox was posted as "on".
                        currwidget.ShowFeatureBar = True
                    End If
                    If request_args("show_name_" & card_ref) = "on" Then
                        currwidget.ShowName = True
                    End If
                    If request_args("show_temperature_" & card_ref) = "on" Then
                        currwidget.ShowTemperature = True
                    End If
                    If request_args("show_location2_" & card_ref) = "on" Then
                        currwidget.ShowLocation2 = True
                    End If
                    If request_args("show_location1_" & card_ref) = "on" Then
                        currwidget.ShowLocation1 = True
                    End If
                    If request_args("show_heat_controls_" & card_ref) = "on" Then
                        currwidget.ShowHeatControls = True
                    End If
                    If request_args("show_cool_controls_" & card_ref) = "on" Then
                        currwidget.ShowCoolControls = True
                    End If
                    If request_args("show_mode_controls_" & card_ref) = "on" Then
                        currwidget.ShowModeControls = True
                    End If
                    If request_args("show_fan_mode_controls_" & card_ref) = "on" Then
                        currwidget.ShowFanModeControls = True
                    End If

                    ' Feature visibility and ordering follow the same "show_feature!" and
                    ' "save_feature_item" rules as the device card branch.
                    For Each feat In currwidget.AllFeatures.Values
                        feat.ShowFeature = False
                        Dim rKey = ""
                        For Each kvp1 In request_args.Keys
                            Dim skey = CType(kvp1, String)
                            If skey.Contains("!") Then
                                Try
                                    rKey = skey.Split("!"c)(1)
                                    If rKey = feat.Ref.ToString Then
                                        Exit For
                                    Else
                                        rKey = 0
                                    End If
                                Catch ex As Exception


                                End Try
                            End If
                        Next
                        If Not rKey = "" Then
                            If request_args("show_feature!" & rKey) = "on" Then
                                feat.ShowFeature = True
                            End If
                        End If
                    Next

                    'handle features in site map order
                    Dim sm As Integer = 0
                    For Each kvp1 As String In request_args.Keys
                        If kvp1.StartsWith("save_feature_item") Then
                            Dim r = request_args(kvp1)
                            Try
                                currwidget.AllFeatures(r).Order = sm
                                sm += 1
                            Catch
                                'last change
                            End Try
                        End If
                    Next

                    ' The feature dictionary is rebuilt by inserting entries in ascending Order,
                    ' so features with orders 2, 0, 1 for A, B, C are stored as B, C, A.
                    If currwidget.AllFeatures.Count > 0 Then
                        Dim allfeats As New Generic.Dictionary(Of String, DeviceWidget.FeatureProperties)
                        For Each k In currwidget.AllFeatures.OrderBy(Function(x) x.Value.Order)
                            allfeats.Add(k.Key, k.Value)
                        Next
                        currwidget.AllFeatures = allfeats
                    End If

                    ' The card is saved and then either the page refreshes or the card is
                    ' re-rendered from card_thermostat.html.
                    curruserwidgets.SaveWidget(currwidget)
                    If bCardRedraw Then
                        pageCommands.Add("REFRESH", "TRUE")
                    Else
                        Dim newThermostatDiv = Global_Vars.gWebServer.TemplateFile(state, IO.File.ReadAllText(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath + "\html\Dashboards\Cards\Internal\card_thermostat.html")), "ref=" & currwidget.DeviceRef.ToString() & "&widget_id=" & currwidget.Id, "")
                        divToUpdate.Add("card_update_" & currwidget.Id, newThermostatDiv)
                    End If

                End If

            Case "save_media_card_edits"
                Dim card_ref As String
                ' Media dialog fields are found by the "media_card_widget_id_" prefix and also use
                ' the widget id as a suffix.
                For Each kvp1 As String In request_args.Keys
                    If kvp1.StartsWith("media_card_widget_id_") Then
                        'find widget_id of opened dialog
                        card_ref = request_args(kvp1)
                        Exit For
                    End If
                Next


                Dim curruserwidgets As DashboardManager.UserDashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                Dim currwidget As MediaWidget = CType(curruserwidgets.WidgetById(card_ref), MediaWidget)

                If currwidget IsNot Nothing Then
                    Dim bCardRedraw As Boolean
                    ' Common settings are applied first, then every media display flag is cleared
                    ' and reset from posted "on" values.
                    HandleCardCommonSettings(currwidget, bCardRedraw, request_args)

                    '
                    ' DEVICE CARD SETTINGS
                    '
                    currwidget.ShowName = False
                    currwidget.ShowLocation2 = False
                    currwidget.ShowLocation1 = False
                    currwidget.ShowFeatureBar = False
                    currwidget.ShowArtwork = False
                    currwidget.ShowPlayerControls = False
                    currwidget.ShowPlayerStatus = False
                    currwidget.ShowVolume = False
                    ' save device card settings
                    If request_args("show_feature_bar_" & card_ref) = "on" Then
                        currwidget.ShowFeatureBar = True
                    End If
                    If request_args("show_name_" & card_ref) = "on" Then
                        currwidget.ShowName = True
                    End If
                    If request_args("show_location2_" & card_ref) = "on" Then
                        currwidget.ShowLocation2 = True
                    End If
                    If request_args("show_location1_" & card_ref) = "on" Then
                        currwidget.ShowLocation1 = True
                    End If
                    If request_args("show_artwork_" & card_ref) = "on" Then
                        currwidget.ShowArtwork = True
                    End If
                    If request_args("show_player_controls_" & card_ref) = "on" Then
                        currwidget.ShowPlayerControls = True
                    End If
                    If request_args("show_player_status_" & card_ref) = "on" Then
                        currwidget.ShowPlayerStatus = True
                    End If
                    If request_args("show_volume_" & card_ref) = "on" Then
                        currwidget.ShowVolume = True
                    End If
                    ' Style fields are copied as posted; a missing field stores Nothing.
                    currwidget.LocationColor = request_args("location_color")
                    currwidget.LocationSize = request_args("location_size")
                    currwidget.NameColor = request_args("name_color")
                    currwidget.NameSize = request_args("name_size")

                    currwidget.StatusColor = request_args("status_color")
                    currwidget.StatusSize = request_args("status_size")

                    curruserwidgets.SaveWidget(currwidget)
                    Try
                        If bCardRedraw Then
                            pageCommands.Add("REFRESH", "TRUE")
                        Else

                            ' Without a redraw only this card is re-rendered from card_media.html,
                            ' and any rendering error is logged.
                            Dim newMediaDiv = Global_Vars.gWebServer.TemplateFile(state, IO.File.ReadAllText(Scheduler.Global_Utils.FixPath(v5GlobalVars.gExePath & "\html\Dashboards\Cards\Internal\card_media.html")), "ref=" & currwidget.DeviceRef.ToString() & "&widget_id=" & currwidget.Id, "")
                            divToUpdate.Add("card_update_" & currwidget.Id, newMediaDiv)
                        End If
                    Catch ex As Exception
                        Global_Utils.WriteMon(ELogType.Error, "HomeSeer", "Page error with dashboard media card: " & ex.Message)
                    End Try
                End If

            Case "save_camera_card_edits"
                Dim card_ref As String
                ' Camera dialog fields use the "edit_camera_card_widget_id_" prefix, and only the
                ' name display and name style are saved.
                For Each kvp1 As String In request_args.Keys
                    If kvp1.StartsWith("edit_camera_card_widget_id_") Then
                        'find widget_id of opened dialog
                        card_ref = request_args(kvp1)
                        Exit For
                    End If
                Next


                Dim curruserwidgets As DashboardManager.UserDashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                Dim currwidget As CameraWidget = CType(curruserwidgets.WidgetById(card_ref), CameraWidget)

                If currwidget IsNot Nothing Then
                    Dim bCardRedraw As Boolean
                    HandleCardCommonSettings(currwidget, bCardRedraw, request_args)

                    '
                    ' DEVICE CARD SETTINGS
                    '
                    currwidget.ShowName = False
                    ' save cam card settings
                    If request_args("show_name_" & card_ref) = "on" Then
                        currwidget.ShowName = True
                    End If
                    currwidget.NameColor = request_args("name_color")
                    currwidget.NameSize = request_args("name_size")

                    curruserwidgets.SaveWidget(currwidget)

                End If
                ' A camera card save always refreshes the whole page, even when the card was not
                ' found.
                pageCommands.Add("REFRESH", "TRUE")

            Case "card_device_dialog_cancel"
                'reset the widget to the orig device ref because we cancelled the dialog
                Try
                    Dim widgetId = request_args("widget_id")

                    Dim userwidgets As DashboardManager.UserDashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                    Dim dashWidget As DeviceWidget = CType(userwidgets.WidgetById(widgetId), DeviceWidget)
                    If dashWidget IsNot Nothing Then
                        ' Restoring happens only when the dialog changed the device ref; the saved
                        ' snapshot replaces the features and the card is saved and the page
                        ' refreshed.
                        If Not dashWidget.DeviceRefTemp = dashWidget.DeviceRef Then
                            dashWidget.DeviceRef = dashWidget.DeviceRefTemp

                            ' Features are re-added from the snapshot keyed by ref text, the same
                            ' key form used when they were first built.
                            dashWidget.AllFeatures.Clear()

                            For Each feat In dashWidget.AllFeaturesTemp
                                dashWidget.AllFeatures.Add(feat.Ref.ToString, feat)
                            Next

                            userwidgets.SaveWidget(dashWidget)

                            pageCommands.Add("REFRESH", "TRUE")
                        End If

                    End If
                Catch ex As Exception

                End Try
            Case "card_thermostat_dialog_cancel"
                Try
                    Dim widgetId = request_args("widget_id")

                    Dim userwidgets As DashboardManager.UserDashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                    Dim dashWidget As ThermostatWidget = CType(userwidgets.WidgetById(widgetId), ThermostatWidget)
                    If dashWidget IsNot Nothing Then
                        ' Same restore steps as the device card cancel, on a thermostat card.
                        If Not dashWidget.DeviceRefTemp = dashWidget.DeviceRef Then
                            dashWidget.DeviceRef = dashWidget.DeviceRefTemp

                            dashWidget.AllFeatures.Clear()

                            For Each feat In dashWidget.AllFeaturesTemp
                                dashWidget.AllFeatures.Add(feat.Ref.ToString, feat)
                            Next

                            userwidgets.SaveWidget(dashWidget)
                            pageCommands.Add("REFRESH", "TRUE")

                        End If
                    End If
                Catch ex As Exception

                End Try
            Case "update_status"
                'check for change queue and update any cards that have changed
                Try
                    ' Only cards on the posted dashboard are updated from the change queue.
                    Dim dashboard_id = request_args("dashboard_id")

                    Dim userwidgets As DashboardManager.UserDashboards = Global_Vars.gDashboardManager.GetUserDashboards(Global_Utils.GetUserID(Global_UtilsHS4.functions.user))

                    ' Each browser session has its own change queue of changed device refs, found
                    ' through the sessionlocal header read at the start.
                    If Global_UtilsHS4.functions.SessionsList.ContainsKey(pageRestriction) Then
                        Dim changequeue As Concurrent.ConcurrentQueue(Of Integer) = Global_UtilsHS4.functions.SessionsList(pageRestriction).ChangeQueue

                        ' An empty queue or unknown session skips straight to the REFRESH command
                        ' at the end.
                        If changequeue IsNot Nothing AndAlso changequeue.Count > 0 Then
                            'we have changed values
                            Do
                                'get changed ref (string) from changed refs queue
                                Dim changedRef As Integer
                                ' Refs are drained until the queue is empty, and TryDequeue
                                ' removes each one so it is handled only once.
                                If changequeue.TryDequeue(changedRef) Then 'if we get one, remove it from the list
                                    Try
                                        Dim ref, controlref As Integer
                                        Dim dv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(changedRef)
                                        If dv IsNot Nothing Then
                                            ' A child device maps to its first associated device,
                                            ' which is the ref the cards store, while the changed
                                            ' child stays the control ref. If child 57 of device
                                            ' 50 changes, cards for 50 update with control ref 57.
                                            If dv.HSRelationship = Enums.eRelationship.Child Then
                                                controlref = changedRef
                                                ref = dv.HSAssociatedDevices(0)
                                            Else
                                                ref = changedRef
                                                controlref = changedRef
                                            End If

                                            'is this device in the active dashboard?

                                            Dim wids = userwidgets.Widgets()
                                            For Each wid In userwidgets.Widgets
                                                If wid.DashboardId = dashboard_id Then
                                                    Dim widref = ""
                                                    ' Device, media and thermostat cards are the types
                                                    ' that carry a device ref; other card types keep an
                                                    ' empty ref and never match.
                                                    Select Case wid.Type
                                                        Case EWidgetType.Device
                                                            Try
                                                                Dim dw As DeviceWidget = CType(wid, DeviceWidget)
                                                                widref = dw.DeviceRef
                                                            Catch ex As Exception

                                                            End Try
                                                        Case EWidgetType.Media
                                                            Try
                                                                Dim dw As MediaWidget = CType(wid, MediaWidget)
                                                                widref = dw.DeviceRef
                                                            Catch ex As Exception

                                                            End Try
                                                        Case EWidgetType.Thermostat
                                                            Try
                                                                Dim dw As ThermostatWidget = CType(wid, ThermostatWidget)
                                                                widref = dw.DeviceRef
                                                            Catch ex As Exception

                                                            End Try
                                                    End Select
                                                    If widref = ref.ToString And wid.DashboardId = dashboard_id Then
                                                        pageCommandsPre.Add("hidetooltips", "#controldevice_" & ref.ToString)
                                                        ' Tooltips on the device's control are hidden before
                                                        ' its status div is rebuilt, and they are
                                                        ' re-initialised after the whole queue is handled.
                                                        UpdateStatusDivsDashboard(state, controlref, wid)

                                                    End If
                                                End If
                                            Next
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If

                            Loop Until changequeue.IsEmpty
                            ' After a drained queue the request ends here, so REFRESH is not sent.
                            pageCommands.Add("inittooltips", "")
                            Exit Sub
                        End If
                    End If
                    ' Reached when the session is unknown or its queue is empty; an error inside
                    ' this branch is swallowed before it.
                    pageCommands.Add("REFRESH", "")

                Catch ex As Exception

                End Try

        End Select
        Exit Sub
    End Sub


End Class
End Namespace
