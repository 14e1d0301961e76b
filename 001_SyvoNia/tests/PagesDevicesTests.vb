Imports System.Text.RegularExpressions

' The device pages of the default page builder (devices, search, device properties), rendered through
' their templates and posted to as their forms and controls post, behind the licence gate as the server
' hands a request on.

Public Class PagesDevicesTests
    Implements IClassFixture(Of WebServerFixture)

    Private ReadOnly Page As New SyvoNia.Web_UI_BootstrapDefault("default" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Hs As New Scheduler.hsapplication

    Public Sub New(ByVal f As WebServerFixture)
        SyvoNia.Global_Vars2.hsiface = Hs
        ' the location labels that the settings give at the start
        If SyvoNia.Global_Vars.gLocLabel Is Nothing Then SyvoNia.Global_Vars.gLocLabel = "Room"
        If SyvoNia.Global_Vars.gLocLabel2 Is Nothing Then SyvoNia.Global_Vars.gLocLabel2 = "Floor"
    End Sub

    Private Shared Function Part(ByVal reply As Dictionary(Of String, List(Of String())), ByVal name As String, ByVal key As String) As String
        Return reply(name).First(Function(p) p(0) = key)(1)
    End Function

    Private Function NewLamp(ByVal name As String) As Integer
        Dim ref As Integer = Hs.NewDeviceRef(name)
        For Each v In {0, 100}
            Hs.DeviceVSP_AddPair(ref, New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both) With {.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue, .Value = v, .Status = If(v = 0, "Off", "On")})
        Next
        Return ref
    End Function

    <Fact>
    Public Sub TheDevicesPageControlsADeviceUpdatesItsRowAndFiltersTheList()
        Dim name As String = "Lamp" & Guid.NewGuid.ToString("N").Substring(0, 12)
        Dim lamp As Integer = NewLamp(name)
        Dim other As Integer = NewLamp("Other" & Guid.NewGuid.ToString("N"))

        Dim html As String = Render(Page, "devices.html", "")
        Assert.Matches("<tbody id=""card_update_" & lamp & """><tr id=""dev_" & lamp & """>(.|\n)*?>Off</td>", html)
        ' the On button that the program builds, posted with its attributes as the page's script does
        Dim onButton As Match = Regex.Match(html, "<button id='but_" & lamp & "' ref='" & lamp & "' ccindex='(\d+)' action='control'[^>]*value='100'>On</button>")
        Assert.True(onButton.Success)
        PostBack(Page, "devices.html", "action=control&ref=" & lamp & "&ccindex=" & onButton.Groups(1).Value & "&value=100")
        ServicesRoot.WaitFor(Function() Hs.DeviceValueEx(lamp) = 100, 5)
        Assert.Equal(100.0, Hs.DeviceValueEx(lamp))

        ' the page's status poll, with the device count it was rendered with, redraws the changed row
        Dim count As String = Regex.Match(html, "action=update_status&device_count=(\d+)").Groups(1).Value
        Dim status = PostBack(Page, "devices.html", "action=update_status&device_count=" & count)
        Assert.Contains("<td id=""status_" & lamp & """>On</td>", Part(status, "divToUpdate", "card_update_" & lamp))

        Dim filtered = PostBack(Page, "devices.html", "action=select_filter&filter=" & name)
        Try
            Dim list As String = Part(filtered, "divToUpdate", "devices-main-html")
            Assert.Contains(">" & name & "</a>", list)
            Assert.DoesNotContain("dev_" & other & """", list)
            Assert.Contains("value=""any=" & name & """", Part(filtered, "divToUpdate", "devices-filters-html"))
        Finally
            Assert.Equal("/devices.html", Part(PostBack(Page, "devices.html", "action=clear_filter"), "pageCommands", "newpage"))
        End Try
    End Sub

    <Fact>
    Public Sub TheBulkEditPageMovesTheDevicesItsFormChecks()
        Dim lamp As Integer = NewLamp("Lamp" & Guid.NewGuid.ToString("N"))
        Dim session As String = Guid.NewGuid.ToString("N")
        ' the posts of the page's session, as its script sends them (the session in the sessionlocal header)
        Dim post = Function(body As String) Page.postBackProc(New Scheduler.StateObject With {.UserName = "admin", .htmlpage = "devices.html", .Link = "/devices.html", .hdrs = New Collection From {"sessionlocal: " & session}}, body)
        ' the devices page's bulk edit button in a new session: its device list built, then the bulk edit page
        post("action=devices_main_html")
        Assert.Contains("[""newpage"",""bulk_edit.html""]", post("action=set_bulk_edit"))
        Assert.Contains("<input type=""checkbox"" name=""checked"" value=""" & lamp & """ >", Render(Page, "bulk_edit.html", ""))

        ' its form as the browser sends it: the checked boxes, the new location, the pressed button
        post("checked=" & lamp & "&newloc1=Attic&newloc2=&action=bulk_change_loc1")
        Assert.Equal("Attic", Scheduler.Global_Utils.GetDeviceByRef(lamp).HSLocation)
    End Sub

    <Fact>
    Public Sub TheSearchPageLinksTheDevicesThatMatch()
        Dim name As String = "Heater" & Guid.NewGuid.ToString("N")
        Dim heater As Integer = NewLamp(name)
        Dim html As String = Render(Page, "search.html", "search_data=" & name.ToUpper)
        Assert.Contains("<a href=""/devices.html?ref=" & heater & "&subpage=devprop"">" & name & "</a>", html)
        Assert.Contains("<li>Nothing found.</li>", Render(Page, "search.html", "search_data=" & Guid.NewGuid.ToString("N")))
    End Sub

    <Fact>
    Public Sub ANewDevicesPropertiesAreShownSavedAndItIsDeleted()
        Dim name As String = "Porch" & Guid.NewGuid.ToString("N")
        Dim created = PostBack(Page, "devices.html", "action=new_device&device_type=virtual&virtual_device_name=" & name)
        Dim link As String = Part(created, "pageCommands", "newpage")
        Dim ref As Integer = CInt(Regex.Match(link, "ref=(\d+)&subpage=devprop").Groups(1).Value)
        Dim dv As Scheduler.Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(ref)
        Assert.Equal(name, dv.HSName)
        Dim feature As Integer = dv.HSAssociatedDevices(0)

        ' the link that the post hands on renders the device's settings tab
        Dim html As String = Render(Page, "devices.html", link.Substring(link.IndexOf("?") + 1))
        Assert.Contains("<input type=""text"" name=""name"" value=""" & name & """>", html)
        Assert.Contains("<input type=""checkbox"" name=""dvmisc_8"" >", html)

        ' the settings form as the browser sends it: a checked box as "on", an unchecked one left out
        Dim saved = PostBack(Page, "devprop.html", "action=save_device_properties&ref=" & ref & "&fromtab=settings&name=Porch2" & name & "&location=Garden&location2=Outside&dvmisc_8=on&user_Any=on&usernote=Front+door")
        Assert.Equal("devices.html", Part(saved, "pageCommands", "newpage"))
        Assert.Equal("Porch2" & name, dv.HSName)
        Assert.Equal("Garden", dv.HSLocation)
        Assert.True(dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.NO_LOG))
        Assert.False(dv.dvMISC_Check(HomeSeerAPI.Enums.dvMISC.SHOW_AS_SCENE))
        html = Render(Page, "devices.html", "ref=" & ref & "&subpage=devprop")
        Assert.Contains("<input type=""checkbox"" name=""dvmisc_8"" checked>", html)
        ' the note is shown whole, and the empty voice command empty
        Assert.Contains("<textarea name=""usernote"">Front door</textarea>", html)
        Assert.Contains("name=""voice_command"" value="""">", html)

        ' the features tab as the page loads it, and a feature's display set from it
        Assert.Contains("<tr id=""feature_" & feature & """>", Part(PostBack(Page, "devprop.html", "action=devprop_tab_html&tab=features&ref=" & ref), "divToUpdate", "featurestabhtml"))
        Dim shown = PostBack(Page, "devprop.html", "action=save_display_options&ref=" & ref & "&featureref=" & feature & "&group1=option-important")
        Assert.Contains("<option value=""option-important"" selected>", Part(shown, "divToUpdate", "featurestabhtml"))

        ' a feature's value pair edited from the status tab: the first post opens it, the second saves the form
        Dim status As String = Render(Page, "devices.html", "ref=" & ref & "&subpage=devprop&tab=status&feature=" & feature)
        Dim onIndex As String = Regex.Match(status, "name=""index"" value=""(\d+)"">\s*<input type=""text"" name=""vsp_value"" value=""100""").Groups(1).Value
        PostBack(Page, "devprop.html", "action=edit_pair&pair_ref=" & feature & "&index=" & onIndex)
        PostBack(Page, "devprop.html", "action=edit_pair&ref=" & feature & "&pair_ref=" & feature & "&index=" & onIndex & "&vsp_value=100&vsp_status=Bright")
        Assert.Equal("Bright", Scheduler.Global_Utils.GetDeviceByRef(feature).VSPairs.GetAllPairs().Single(Function(p) p.Value = 100).Status)
        Assert.Contains("<input type=""text"" name=""vsp_status"" value=""Bright"">", Render(Page, "devices.html", "ref=" & ref & "&subpage=devprop&tab=status&feature=" & feature))

        Assert.Equal("devices.html", Part(PostBack(Page, "devprop.html", "action=delete&ref=" & ref), "pageCommands", "newpage"))
        Assert.Null(Scheduler.Global_Utils.GetDeviceByRef(ref))
    End Sub

    <Fact>
    Public Sub ANewRangeGraphicIsSavedByTheFirstSaveOfItsForm()
        Dim lamp As Integer = NewLamp("Lamp" & Guid.NewGuid.ToString("N"))
        PostBack(Page, "devprop.html", "action=new_range_graphic&pair_ref=" & lamp)
        PostBack(Page, "devprop.html", "action=edit_vgpair&ref=" & lamp & "&pair_ref=" & lamp & "&index=0&vsg_range_min=0&vsg_range_max=5&vsg_value=0")
        Assert.Equal(5.0, Scheduler.Global_Utils.GetDeviceByRef(lamp).VGPairs.GetAllPairs().Single().RangeEnd)
    End Sub

    <Fact>
    Public Sub TheDeviceUtilityPageListsItsImagesAndShowsEveryGraphic()
        Dim page As New SyvoNia.DeviceUtilityPageBuilder("deviceutility" & Guid.NewGuid.ToString("N"))
        Dim admin As New Scheduler.StateObject With {.UserName = "admin"}
        ' the image picker's tree: html/images/ and what is below it, names shown as text
        Dim folder As String = IO.Path.Combine("html", "images", "Tom & Jerry " & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Try
            Assert.Contains(">" & IO.Path.GetFileName(folder).Replace("&", "&amp;") & "</a>", page.postBackProc(admin, "dir=html/images/&ext=*.png"))
            Assert.Equal("", page.postBackProc(admin, "dir=html/images/../&ext=*.png"))
            Assert.DoesNotContain(".html", page.postBackProc(admin, "dir=html/images/&ext=../*.html"))
        Finally
            IO.Directory.Delete(folder)
        End Try

        ' a single graphic at 0 and a range that starts there: the status graphics tab shows both
        Dim lamp As Integer = NewLamp("Lamp" & Guid.NewGuid.ToString("N"))
        For Each kind In {HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue, HomeSeerAPI.VSVGPairs.VSVGPairType.Range}
            Scheduler.Global_Utils.GetDeviceByRef(lamp).VGPairs.SetValue(New HomeSeerAPI.VSVGPairs.VGPair With {.PairType = kind, .RangeEnd = 100, .Graphic = "/images/x.png"})
        Next
        Dim html As String = page.GetPage(admin, "edit=1&ref=" & lamp)
        Assert.Contains("setsinglevaluevg", html)
        Assert.Contains("setrangestartvg", html)
    End Sub
End Class
