Imports System.IO

' The dashboard and notification pages rendered through the default page builder with their data, and
' their posts handled by the page's own handlers, as the server hands them on behind the licence gate.
Public Class PagesDashboardTests
    Implements IClassFixture(Of WebServerFixture)

    ''' <summary>
    ''' The shared web server fixture. Its Root is the install root under which the dashboard store
    ''' and custom card files live.
    ''' </summary>
    Private ReadOnly F As WebServerFixture
    Private ReadOnly Page As New SyvoNia.Web_UI_BootstrapDefault("default" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Hs As New Scheduler.hsapplication

    Public Sub New(ByVal f As WebServerFixture)
        Me.F = f
        ' The page handlers reach the application through hsiface, so it is pointed at this
        ' class's hsapplication before any page call.
        SyvoNia.Global_Vars2.hsiface = Hs
        ' what the start makes (the store of dashboards in the install root's Data folder)
        If SyvoNia.Global_Vars.gDashboardManager Is Nothing Then SyvoNia.Global_Vars.gDashboardManager = New HomeSeerUtil.DashboardManager.DashboardManager(Path.Combine(f.Root, "Data"))
        ' Both managers are made only when missing, so test classes in the same process share
        ' their dashboards and notifications. The tests use GUID-suffixed names and delete what
        ' they add.
        If SyvoNia.Global_Vars.gNotificationManager Is Nothing Then SyvoNia.Global_Vars.gNotificationManager = New HomeSeerUtil.NotificationManager.NotificationManager(Hs)
    End Sub

    Private Shared ReadOnly Property Dashboards As HomeSeerUtil.DashboardManager.UserDashboards
        Get
            ' The dashboards are read on each use from the same helper the pages use, so the
            ' asserts see the store the handlers changed.
            Return SyvoNia.Global_UtilsHS4.functions.user_dashboards()
        End Get
    End Property

    <Fact>
    Public Sub ADashboardShowsItsDeviceCardsAndItsSettingsPostRenamesAndRelaysItOut()
        Dim name As String = "Dash" & Guid.NewGuid.ToString("N").Substring(0, 10)
        Dim lamp As Integer = Hs.NewDeviceRef("Lamp" & Guid.NewGuid.ToString("N").Substring(0, 10))
        ' The lamp gets two single-value pairs, 0 and 100, with status texts Lit0 and Lit100. The
        ' rendered card and its buttons are checked against these.
        For Each v In {0, 100}
            Hs.DeviceVSP_AddPair(lamp, New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both) With {.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue, .Value = v, .Status = "Lit" & v})
        Next
        ' PostBack returns the reply's command lists by name. Adding a dashboard answers with a
        ' newpage command to its address.
        Assert.Contains({"newpage", "/dashboard.html?dashboard=" & name}, PostBack(Page, "dashboard.html", "action=add_dashboard&new_dashboard=" & name)("pageCommands"))
        Dim dash = Dashboards.GetDashboardByName(name)
        ' AddDeviceToDashboard returns the new card's id, which is used to find the card in the
        ' HTML and through WidgetById.
        Dim card As String = Dashboards.AddDeviceToDashboard(lamp.ToString, name, {lamp})
        ' The Finally leaves edit mode and deletes the dashboard whether or not an assert fails,
        ' so the shared store is not left with it.
        Try
            ' the card's control button sets the device, and the page draws the card with the new status
            PostBack(Page, "dashboard.html", "action=control_device_by_value&ref=" & lamp & "&value=100")
            ' The control is applied off the calling thread, so the value is polled with WaitFor
            ' before it is asserted.
            ServicesRoot.WaitFor(Function() Hs.DeviceValueEx(lamp) = 100, 5)
            Assert.Equal(100.0, Hs.DeviceValueEx(lamp))
            Dim html As String = Render(Page, "dashboard.html", "dashboard=" & name)
            ' The card must carry id_ plus the card id and the lamp's name, and a status element
            ' with id status_ plus the ref showing Lit100. Its button for the other pair must post
            ' value 0, and no template braces may be left unrendered.
            Assert.Matches("<div class=""grid-item"" id=""id_" & card & """[\s\S]*>" & Hs.DeviceName(lamp) & "<[\s\S]*id=""status_" & lamp & """[^>]*>Lit100<", html)
            Assert.Contains("dashPost('action=control_device_by_value&ref=" & lamp & "&value=0')", html)
            Assert.DoesNotContain("{{", html)

            ' a resized card is drawn again from its card file with the device it shows
            Dim resized = PostBack(Page, "dashboard.html", "action=new_card_size&cardid=" & card & "&width=200&height=150")
            ' Resizing replies with a divToUpdate entry keyed card_update_ plus the card id,
            ' holding the card redrawn and still showing Lit100. The widget stores the new width.
            Assert.Contains(resized("divToUpdate"), Function(p) p(0) = "card_update_" & card AndAlso p(1).Contains(">Lit100<"))
            Assert.Equal(200, Dashboards.WidgetById(card).Width)

            ' the settings form: renamed, made the default, laid out anew (the cards of the renamed dashboard lose their places)
            If Not Dashboards.EditMode Then PostBack(Page, "dashboard.html", "action=toggle_dashboard_edit")
            Dim form As String = Render(Page, "dashboard.html", "dashboard=" & name)
            For Each field In {"dashboard_id"" value=""" & dash.Id, "dashboard_name"" value=""" & name, "rename_dashboard", "dashboard_layout", "default_dashboard", "background_image", "format_border_size"}
                Assert.Contains("name=""" & field, form)
            Next
            Dim renamed As String = name & "x"
            ' The background is \img\bg.png URL-encoded, and it is stored as img/bg.png: the
            ' backslashes become slashes and the leading one is dropped.
            Dim reply = PostBack(Page, "dashboard.html", "action=save_dashboard_settings&dashboard_id=" & dash.Id & "&dashboard_name=" & name & "&rename_dashboard=" & renamed & "&dashboard_layout=1&default_dashboard=on&background_image=%5Cimg%5Cbg.png&format_border_size=2")
            Assert.Contains({"newpage", "dashboard.html?dashboard=" & renamed}, reply("pageCommands"))
            Assert.Equal(renamed, dash.Name)
            Assert.Equal("img/bg.png", dash.BackgroundImage)
            Assert.Equal(2, dash.FormatBorderSize)
            Assert.Equal(0, Dashboards.WidgetById(card).Width)
            ' the default dashboard is the one the page shows without a name
            Assert.Contains("<h2>Dashboard " & renamed & "</h2>", Render(Page, "dashboard.html", ""))

            ' its dimmer by its control use: the slider's percent is scaled to the control's range
            Hs.DeviceVSP_AddPair(lamp, New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both) With {.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.Range, .RangeStart = 1, .RangeEnd = 99, .ControlUse = HomeSeerAPI.ePairControlUse._Dim})
            PostBack(Page, "dashboard.html", "action=control_device_by_controluse&ref=" & lamp & "&controluse=_Dim&value=50")
            ServicesRoot.WaitFor(Function() Hs.DeviceValueEx(lamp) = 50, 5)
            Assert.Equal(50.0, Hs.DeviceValueEx(lamp))

            ' a device set 30 days after its last change: the page's time since change is those 30 days
            Hs.SetDeviceLastChange(lamp, Now.AddDays(-30))
            SyvoNia.Global_Utils.SetDevValue(lamp, 0, True)
            Assert.Contains(PostBack(Page, "dashboard.html", "action=ms_since_change&refs=" & lamp)("pageCommands"), Function(p) p(0) = "data" AndAlso p(1) Like "ms_since_change,259#######,")

            ' a user left out of the device's user list may not control it by its control use either
            Scheduler.Global_Utils.GetDeviceByRef(lamp).HSUserAccess = "guest"
            Assert.Contains({"popwarningmessage", "Error, controlling device, user does not have access to device"}, PostBack(Page, "dashboard.html", "action=control_device_by_controluse&ref=" & lamp & "&controluse=_Off&value=0")("pageCommands"))
        Finally
            If Dashboards.EditMode Then PostBack(Page, "dashboard.html", "action=toggle_dashboard_edit")
            PostBack(Page, "dashboard.html", "action=delete_dashboard&dashboard_id=" & dash.Id)
        End Try
        ' Once the Finally has run, neither the renamed dashboard nor its card may remain.
        Assert.Null(Dashboards.GetDashboardByName(name & "x"))
        Assert.Null(Dashboards.WidgetById(card))
    End Sub

    <Fact>
    Public Sub ADeviceCardShowsTheFeaturesOfItsDeviceWithTheirControls()
        Dim name As String = "Dash" & Guid.NewGuid.ToString("N").Substring(0, 10)
        ' The virtual device is created through the devices page. The regex takes its ref from the
        ' ref= part of the reply's newpage address.
        Dim created = PostBack(Page, "devices.html", "action=new_device&device_type=virtual&virtual_device_name=Gate" & name)
        Dim ref As Integer = CInt(Text.RegularExpressions.Regex.Match(created("pageCommands").First(Function(p) p(0) = "newpage")(1), "ref=(\d+)").Groups(1).Value)
        ' The device's first associated device is the feature whose name span and value-100 button
        ' the card must show.
        Dim feature As Integer = Scheduler.Global_Utils.GetDeviceByRef(ref).HSAssociatedDevices(0)
        PostBack(Page, "dashboard.html", "action=add_dashboard&new_dashboard=" & name)
        Dim dash = Dashboards.GetDashboardByName(name)
        Try
            ' the device's settings tab puts it on the dashboard; its card lists its feature and the feature's buttons
            PostBack(Page, "devices.html", "action=add_device_to_dashboard&add_to_dash_device_ref=" & ref & "&select_dashboard=" & name)
            Dim html As String = Render(Page, "dashboard.html", "dashboard=" & name)
            Assert.Contains("<span class=""feature_name"" style=""color:"">Control</span>", html)
            Assert.Contains("dashPost('action=control_device_by_value&ref=" & feature & "&value=100')", html)
        Finally
            ' The dashboard and the created device are both removed, whether or not an assert
            ' fails.
            PostBack(Page, "dashboard.html", "action=delete_dashboard&dashboard_id=" & dash.Id)
            PostBack(Page, "devprop.html", "action=delete&ref=" & ref)
        End Try
    End Sub

    <Fact>
    Public Sub ACustomCardIsListedAddedAndDrawnWithTheValuesItsEditFormSaved()
        Dim name As String = "Dash" & Guid.NewGuid.ToString("N").Substring(0, 10)
        Dim file As String = "card" & Guid.NewGuid.ToString("N").Substring(0, 10)
        Directory.CreateDirectory(Path.Combine(F.Root, "html", "Dashboards", "Cards", "Custom"))
        ' The card file opens with an HTML comment holding JSON metadata that names the card and
        ' its save_items. Its template prints the saved value save_note for var1, falling back to
        ' the widget_id query.
        IO.File.WriteAllText(Path.Combine(F.Root, "html", "Dashboards", "Cards", "Custom", file & ".html"),
            "<!-- {""name"":""" & file & """,""description"":""A note"",""version"":""1"",""author"":""me"",""save_items"":[""save_note""]} -->" & vbLf &
            "<p class='note'>{{ get_saved_value ""save_note"" (var1 ?? queries[""widget_id""]) }}</p>")
        PostBack(Page, "dashboard.html", "action=add_dashboard&new_dashboard=" & name)
        Dim dash = Dashboards.GetDashboardByName(name)
        If Not Dashboards.EditMode Then PostBack(Page, "dashboard.html", "action=toggle_dashboard_edit")
        Try
            ' the cards list offers the card file with the page's add button
            Dim add As String = "action=add_custom_card&dashboard_id=" & dash.Id & "&file=Custom%2F" & file & ".html"
            Assert.Contains("dashPost('" & add & "')", Render(Page, "dashboard.html", "dashboard=" & name))

            Dim added = PostBack(Page, "dashboard.html", add)
            ' Exactly one widget must exist. The reply's ADD_GRID_ITEM_ROWCOL command carries the
            ' card's HTML, with an empty note because nothing has been saved yet.
            Dim card = Assert.Single(Dashboards.WidgetsForDashboard(dash.Id))
            Assert.Contains(added("pageCommands"), Function(p) p(0) = "ADD_GRID_ITEM_ROWCOL" AndAlso p(1).Contains("id=""id_" & card.Id & """") AndAlso p(1).Contains("<p class='note'></p>"))

            ' its edit form posts the card's id and its saved items; the card is drawn with them
            Dim html As String = Render(Page, "dashboard.html", "dashboard=" & name)
            Assert.Contains("<input type=""hidden"" name=""wid"" value=""" & card.Id & """>", html)
            Assert.Contains("name=""save_note""", html)
            ' Saving posts the card's wid and its save_note field. The stored value and the
            ' redrawn card must both read milk.
            PostBack(Page, "dashboard.html", "action=save_custom_card_edits&wid=" & card.Id & "&save_note=milk&width=120")
            Assert.Equal("milk", card.GetSavedValue("save_note"))
            Assert.Contains("<p class='note'>milk</p>", Render(Page, "dashboard.html", "dashboard=" & name))

            ' the list's delete button removes the card file
            Dim deleted = PostBack(Page, "dashboard.html", "action=delete_card_file&dbid=" & dash.Id & "&card_file=" & file)
            Assert.False(IO.File.Exists(Path.Combine(F.Root, "html", "Dashboards", "Cards", "Custom", file & ".html")))
            Assert.Contains(deleted("divToUpdate"), Function(p) p(0) = "cards-list" AndAlso Not p(1).Contains(file))
        Finally
            ' Edit mode was switched on above if it had been off, so this single toggle leaves it
            ' off in either case.
            PostBack(Page, "dashboard.html", "action=toggle_dashboard_edit")
            PostBack(Page, "dashboard.html", "action=delete_dashboard&dashboard_id=" & dash.Id)
        End Try
    End Sub

    <Fact>
    Public Sub BackFromPollingOpensTheDashboardByItsAddress()
        ' The dashboard name goes into the newpage address with its space encoded as "+".
        Assert.Contains({"newpage", "/dashboard.html?dashboard=Main+Floor"}, PostBack(Page, "dashboard.html", "action=pollbackdb&dashboard_name=Main Floor")("pageCommands"))
    End Sub

    <Fact>
    Public Sub TheNotificationPageListsNoticesAndMarksOneRead()
        Dim nm = SyvoNia.Global_Vars.gNotificationManager
        Dim title As String = "Notice" & Guid.NewGuid.ToString("N")
        nm.AddNotification(HomeSeerUtil.NotificationManager.NotificationCategory.Scheduler, title, "Door open", True)
        Dim notice = nm.Notifications().First(Function(n) n.Title = title)
        ' The unread count is taken after the notice is added, so it includes the notice. Marking
        ' the notice read must take it off the list and lower the count in the header by one.
        Dim unread As Integer = nm.NumUnread(False, False)

        Dim html As String = Render(Page, "notifications.html", "")
        Assert.Matches("<tr id=""notification_" & notice.Guid & """ class=""unread""><td>[^<]*</td><td>" & title & "</td><td>Door open</td>", html)
        Assert.Contains("Notifications (" & unread & ")", html)

        Assert.Contains({"REFRESH", "TRUE"}, PostBack(Page, "notifications.html", "action=mark_read&guid=" & notice.Guid)("pageCommands"))
        Assert.True(notice.Read)
        Assert.DoesNotContain(title, Render(Page, "notifications.html", ""))
        Assert.Contains("Notifications (" & unread - 1 & ")", Render(Page, "notifications.html", ""))
    End Sub
End Class
