Imports System.IO
Imports System.Text.RegularExpressions

' The setup, registration, first-start wizard, error and about pages of the default page builder, rendered
' from their templates as the server does behind the licence gate, and their forms posted back with the
' fields the templates hold, to the handlers that the page builder dispatches to.

Public Class PagesSetupTests
    Implements IClassFixture(Of WebServerFixture)

    Private ReadOnly F As WebServerFixture

    Public Sub New(ByVal f As WebServerFixture)
        Me.F = f
    End Sub

    ''' <summary>
    ''' Reuses the registered default page builder, and builds one only when none is registered.
    ''' </summary>
    Private Shared Function Builder() As Scheduler.clsPageBuilder
        Dim page As Scheduler.clsPageBuilder = Scheduler.clsPageBuilder.findRegisteredPage("default")
        If page Is Nothing Then page = New SyvoNia.Web_UI_BootstrapDefault(SyvoNia.Web_UI_BootstrapDefault.PAGE_NAME)
        Return page
    End Function

    ''' <summary>
    ''' Renders as admin unless another user is given.
    ''' </summary>
    Private Shared Function Render(ByVal htmlpage As String, ByVal query As String, Optional ByVal user As String = "admin") As String
        Return PageRequests.Render(Builder(), htmlpage, query, user)
    End Function

    ''' <summary>
    ''' Posts a form of the rendered page as the page script does: its inputs and selects (the selected
    ''' option, else the first), the values given instead, then the button's name and value.
    ''' </summary>
    Private Shared Function Post(ByVal html As String, ByVal htmlpage As String, ByVal formStart As String, ByVal button As String, ParamArray values() As String) As Dictionary(Of String, List(Of String()))
        ' The form runs from the first occurrence of formStart to the next </form>; a missing
        ' start fails the test with a message.
        Dim i As Integer = html.IndexOf(formStart)
        Assert.True(i >= 0, formStart & " is not on the page")
        Dim form As String = html.Substring(i, html.IndexOf("</form>", i) - i)
        Dim fields As New Dictionary(Of String, String)
        ' Matches inputs by name, with a value only when it directly follows the name, and selects
        ' together with their option text; a later field with the same name overwrites an earlier
        ' one.
        For Each m As Match In Regex.Matches(form, "<input [^>]*name=""([^""]+)""(?: value=""([^""]*)"")?|<select name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            If m.Groups(1).Success Then
                ' Attribute values are HTML-decoded, so "p&amp;q" on the page is posted as p&q.
                fields(m.Groups(1).Value) = Net.WebUtility.HtmlDecode(m.Groups(2).Value)
            Else
                ' A selected option wins; otherwise the first option is used. Its value attribute
                ' is posted, or its text when it has none:
                ' "<option>Orlando,FL,-81.38,28.54</option>" posts that whole text.
                Dim opt As Match = Regex.Match(m.Groups(4).Value, "<option(?: value=""([^""]*)"")? selected>([^<]*)")
                If Not opt.Success Then opt = Regex.Match(m.Groups(4).Value, "<option(?: value=""([^""]*)"")?[^>]*>([^<]*)")
                fields(m.Groups(3).Value) = If(opt.Groups(1).Success, opt.Groups(1).Value, opt.Groups(2).Value)
            End If
        Next
        ' values holds name/value pairs, and only fields already in the form may be overridden, so
        ' a misspelt name fails the test.
        For v As Integer = 0 To values.Length - 1 Step 2
            Assert.True(fields.ContainsKey(values(v)), values(v) & " is not in the form")
            fields(values(v)) = values(v + 1)
        Next
        ' The button is found by its value; its name and value are appended last.
        Dim b As Match = Regex.Match(form, "<button name=""([^""]+)"" value=""" & button & """")
        Assert.True(b.Success, button & " is not a button of the form")
        ' Every field is URI-escaped, so for example "p&q" becomes "p%26q" and does not split the
        ' body.
        Dim body As String = String.Join("&", fields.Select(Function(kv) Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(kv.Value))) & "&" & b.Groups(1).Value & "=" & button
        Return PostBack(Builder(), htmlpage, body)
    End Function

    <Fact>
    Public Sub TheGeneralTabShowsTheSettingsItSavesAndTheLogColorsItAdds()
        ' Saves the title so the Finally block can put it back for other tests.
        Dim title As String = SyvoNia.Global_Vars.gWebPageTitle
        ' what the start makes before the log runs
        If SyvoNia.Global_Vars2.gLogSystem Is Nothing Then SyvoNia.Global_Vars2.gLogSystem = New SyvoNia.clsLogging(100000)
        Try
            Dim html As String = Render("setup.html", "tab=general")
            Assert.Contains("<a href=""/setup.html?tab=general"" class=""selected"">General</a>", html)
            Dim name As String = "Home" & Guid.NewGuid.ToString("N").Substring(0, 8)
            ' The save posts every field of setup_form, with only the title changed to a unique
            ' name.
            Dim r = Post(html, "setup.html", "<form id=""setup_form""", "save_settings", "gWebPageTitle", name)
            Assert.Equal(name, SyvoNia.Global_Vars.gWebPageTitle)
            Assert.Contains(r("pageCommands"), Function(p) p(0) = "REFRESH")
            html = Render("setup.html", "")
            ' The saved title is read back into the form on the next render.
            Assert.Contains("name=""gWebPageTitle"" value=""" & name & """", html)

            Dim keyword As String = "kw" & Guid.NewGuid.ToString("N")
            Post(html, "setup.html", "<form id=""log_color_add""", "add_log_color", "log_color_keyword", keyword, "log_color_color", "ff0000")
            html = Render("setup.html", "")
            ' The new row shows the colour with a leading # and holds its own data-post form,
            ' which is posted next.
            Dim row As Match = Regex.Match(html, "<tr><td>" & keyword & "</td><td style=""color:#ff0000"">#ff0000</td>\s*<td><form data-post>.*?</form>", RegexOptions.Singleline)
            Assert.True(row.Success)
            ' Passed the row alone, "<form" finds the row's remove form.
            Post(row.Value, "setup.html", "<form", "remove_log_color")
            Assert.DoesNotContain(keyword, Render("setup.html", ""))
        Finally
            SyvoNia.Global_Vars.gWebPageTitle = title
        End Try
    End Sub

    <Fact>
    Public Sub TheUsersTabAddsAUserChangesItsPagesAndDeletesIt()
        Dim name As String = "u" & Guid.NewGuid.ToString("N")
        Try
            Dim html As String = Render("setup.html", "tab=users")
            Dim r = Post(html, "setup.html", "<form id=""add_user""", "add_user", "username", name, "password", "pw1")
            Assert.Contains(r("pageCommands"), Function(p) p(0) = "REFRESH")
            Dim u As Scheduler.Users = SyvoNia.Global_Lists.UserList(name)
            ' The added user's password is stored exactly as posted.
            Assert.Equal("pw1", u.password)

            ' the new user is an administrator with every page; made a normal user, its pages are closed one by one
            html = Render("setup.html", "tab=users")
            ' The lambda reads html each time it runs, so after html is rendered again it matches
            ' the new row.
            Dim row As Func(Of String) = Function() Regex.Match(html, "<tr id=""user_\d+""><td>" & name & "</td>.*?</tr>", RegexOptions.Singleline).Value
            ' A new user is listed as admin.
            Assert.Contains("<td>admin </td>", row())
            Post(row(), "setup.html", "<form", "set_user_normal")
            ' This posts the row form from the same render as the previous post; html is not
            ' rendered again between the two posts.
            Post(row(), "setup.html", "<form", "toggle_log_access")
            ' Toggling log access removes LOG_PAGE from the normal user.
            Assert.False(SyvoNia.Global_Utils.CheckUserPageAccess(name, Scheduler.Users.ePAGE_ACCESS.LOG_PAGE))
            html = Render("setup.html", "tab=users")
            ' After the change, the row lists the remaining pages without log.
            Assert.Matches("<td>normal </td>\s*<td>events counters cameras device-control plugins</td>", row())

            ' Picks the delete form by its hidden index input, as the row holds more than one
            ' form.
            Post(row(), "setup.html", "<form data-post><input type=""hidden"" name=""index""", "delete_user")
            Assert.False(SyvoNia.Global_Lists.UserList.ContainsKey(name))
        Finally
            ' Removes the user even when an assert fails.
            SyvoNia.Global_Lists.UserList.Remove(name)
        End Try
    End Sub

    ''' <summary>The touch-panel server with its cameras, as the start makes it, without camera discovery or the panels' listener.</summary>
    Private Sub StartTouchServer()
        ' Rewrites the ini with no manual cameras and with discovery and touch panels off, so the
        ' server starts without network work.
        File.WriteAllText(Path.Combine(F.Root, "Config", "velbeVan.ini"), "[Settings]" & vbLf & "gFoscamDiscover=False" & vbLf & "gHSTouchEnabled=False" & vbLf)
        SyvoNia.Global_Vars2.HST_Server = New Scheduler.VELBEVAN.HSTServer
    End Sub

    <Fact>
    Public Sub TheVoiceTabSavesItsSettingsAndLeavesTheOthersAsTheyWere()
        ' Saves the three voice settings, which the Finally block restores.
        Dim user As String = SyvoNia.Global_Vars.speakeruser, pass As String = SyvoNia.Global_Vars.speakerpass, voice As String = SyvoNia.Global_Vars.gHSTouchTTSVoice
        StartTouchServer()
        ' Rendered as "p&amp;q", decoded by Post and escaped as "p%26q", the password must come
        ' back unchanged after a save that does not touch it.
        SyvoNia.Global_Vars.speakerpass = "p&q"
        Try
            Dim html As String = Render("setup.html", "tab=voice")
            Dim name As String = "spk" & Guid.NewGuid.ToString("N").Substring(0, 8)
            ' select_tts_voice can be given any value, since Post only checks that the field
            ' exists and not that an option matches it.
            Dim r = Post(html, "setup.html", "<form id=""setup_form""", "save_settings", "speakeruser", name, "select_tts_voice", "Voice " & name)
            Assert.Contains(r("pageCommands"), Function(p) p(0) = "REFRESH")
            Assert.Equal(name, SyvoNia.Global_Vars.speakeruser)
            Assert.Equal("Voice " & name, SyvoNia.Global_Vars.gHSTouchTTSVoice)
            Assert.Equal("p&q", SyvoNia.Global_Vars.speakerpass)
            Assert.Contains("name=""speakeruser"" value=""" & name & """", Render("setup.html", "tab=voice"))
        Finally
            SyvoNia.Global_Vars.speakeruser = user
            SyvoNia.Global_Vars.speakerpass = pass
            SyvoNia.Global_Vars.gHSTouchTTSVoice = voice
            ' Shuts down the server that StartTouchServer created and clears the global.
            SyvoNia.Global_Vars2.HST_Server.Shutdown()
            SyvoNia.Global_Vars2.HST_Server = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub TheCategoriesTabAddsRenamesAndDeletesACategory()
        Dim name As String = "cat" & Guid.NewGuid.ToString("N")
        Dim html As String = Render("setup.html", "tab=categories")
        Post(html, "setup.html", "<form id=""add_category""", "add_category", "name", name)
        html = Render("setup.html", "tab=categories")
        ' "[^<]*" after the name also matches the renamed category, name plus "x", once html has
        ' been rendered again.
        Dim row As Func(Of String) = Function() Regex.Match(html, "<tr><td>" & name & "[^<]*</td>.*?</tr>", RegexOptions.Singleline).Value
        ' A new category shows the folder.svg icon.
        Assert.Contains("<td>folder.svg</td>", row())

        Dim r = Post(row(), "setup.html", "<form", "save_category_name", "category_name", name & "x")
        ' Renaming answers with a newpage command to setup.html.
        Assert.Contains(r("pageCommands"), Function(p) p(0) = "newpage" AndAlso p(1) = "setup.html")
        Assert.NotNull(SyvoNia.Global_Vars2.gCategories.GetCategoryByName(name & "x"))
        ' Rendered again so the delete posts the form of the renamed row.
        html = Render("setup.html", "tab=categories")
        Post(row(), "setup.html", "<form", "delete_category")
        Assert.Null(SyvoNia.Global_Vars2.gCategories.GetCategoryByName(name & "x"))
    End Sub

    <Fact>
    Public Sub TheCamerasTabAddsAManualCameraSavesItsAddressAndDeletesIt()
        StartTouchServer()
        Try
            Dim name As String = "cam" & Guid.NewGuid.ToString("N").Substring(0, 8)
            Dim html As String = Render("setup.html", "tab=cameras")
            Post(html, "setup.html", "<form id=""add_camera""", "add_manual_camera", "camera_name", name)
            html = Render("setup.html", "tab=cameras")
            ' The URL field of a manual camera is named url_- followed by hex digits, and that
            ' name is captured for the save.
            Dim field As Match = Regex.Match(html, "<tr><td>" & name & "</td><td><input type=""text"" name=""(url_-[0-9A-Fa-f]+)""")
            Assert.True(field.Success)

            ' One save posts the camera address and gKeepRecordings together.
            Post(html, "setup.html", "<form id=""cameras_form""", "save_settings", field.Groups(1).Value, "http://127.0.0.1:1/snap.jpg", "gKeepRecordings", "True")
            ' CamList is keyed by camera name.
            Dim cam = SyvoNia.Global_Vars2.HST_Server.ManualCameraAccess.CamList(name)
            Assert.Equal("http://127.0.0.1:1/snap.jpg", cam.CamURL)
            Assert.True(SyvoNia.Global_Vars.gKeepRecordings)

            html = Render("setup.html", "tab=cameras")
            ' The delete form starts with the camera name and a space.
            Post(Regex.Match(html, "<form data-post>" & name & " .*?</form>").Value, "setup.html", "<form", "delete_manual_camera")
            Assert.False(SyvoNia.Global_Vars2.HST_Server.ManualCameraAccess.CamList.ContainsKey(name))
        Finally
            ' Resets the flag that the save set, along with shutting the server down.
            SyvoNia.Global_Vars.gKeepRecordings = False
            SyvoNia.Global_Vars2.HST_Server.Shutdown()
            SyvoNia.Global_Vars2.HST_Server = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub AnEventImportWhoseEventsCannotBeReadKeepsTheEvents()
        ' Creates an event and keeps its ref, to check that the event survives the import.
        Dim ref As Integer = New Scheduler.hsapplication().NewEventGetRef("ev" & Guid.NewGuid.ToString("N"), "Tests", "")
        File.WriteAllText(Path.Combine(F.Root, "html", "event_groups.json"), "[]")
        ' The groups file is a valid empty array, but "[{" cannot be parsed as an events list.
        File.WriteAllText(Path.Combine(F.Root, "html", "events.json"), "[{")
        Try
            Dim r = Post(Render("setup.html", "tab=labs"), "setup.html", "<form id=""labs_form""", "import_events")
            Assert.Contains({"popwarningmessage", "Failed to load events!"}, r("pageCommands"))
            ' The failed import leaves the existing event in place.
            Assert.NotNull(Scheduler.Global_Vars2.EventManager.GetEvent(ref))
        Finally
            File.Delete(Path.Combine(F.Root, "html", "event_groups.json"))
            File.Delete(Path.Combine(F.Root, "html", "events.json"))
        End Try
    End Sub

    <Fact>
    Public Sub ANewConfigurationIsRefusedTheNameOfOneThatExists()
        Dim inUse As String = SyvoNia.Global_Vars.gConfigFilename
        ' what the start reads: the configuration in use, a folder in the install root's Data
        SyvoNia.Global_Vars.gConfigFilename = Path.Combine(F.Root, "Data", "Home.json")
        Dim name As String = "Conf" & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' A folder named <name>.json under Data is enough to count as an existing configuration.
        Directory.CreateDirectory(Path.Combine(F.Root, "Data", name & ".json"))
        Try
            Dim r = Post(Render("setup.html", "tab=general"), "setup.html", "<form id=""config_new""", "new_config", "newconfigname", name)
            Assert.Contains(r("pageCommands"), Function(p) p(0) = "popwarningmessage")
            ' The refused name leaves the configuration in use unchanged.
            Assert.Equal(Path.Combine(F.Root, "Data", "Home.json"), SyvoNia.Global_Vars.gConfigFilename)
        Finally
            SyvoNia.Global_Vars.gConfigFilename = inUse
        End Try
    End Sub

    <Fact>
    Public Sub TheRegisterPageIsRefusedByTheLicenceServerStepByStep()
        ' the page a browser gets through the licence gate
        Dim html As String = F.Get("/register.html", "Authorization: Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("admin:pw")))
        Assert.StartsWith("HTTP/1.", html)
        ' Licence 12345 is refused, the failure text lands in step1-summary-txt and the data
        ' command keeps the page on step1.
        Dim r = Post(html, "register.html", "<form id=""register""", "register", "licenseid", "12345", "password", "secret")
        Assert.Contains(r("divToUpdate"), Function(p) p(0) = "step1-summary-txt" AndAlso p(1).StartsWith("Registration failed"))
        Assert.Contains(r("pageCommands"), Function(p) p(0) = "data" AndAlso p(1) = "step1")
        ' The failed attempt leaves the status different from Purchashed.
        Assert.NotEqual(HomeSeerAPI.Enums.REGISTRATION_MODES.Purchashed, Scheduler.clsRegister.GetRegistrationStatus("hs4", False, False, False, ""))
        Assert.Contains("id=""step1-summary-txt""", html)

        ' a licence left out is told in the first step, where the page stays
        r = Post(html, "register.html", "<form id=""register""", "register")
        Assert.Contains(r("divToUpdate"), Function(p) p(0) = "step1-summary-txt" AndAlso p(1).Contains("not in the correct format"))

        ' no web user is made without the licence server
        Dim user As String = "web" & Guid.NewGuid.ToString("N")
        ' The web-user form is answered with a warning, and no user is added.
        r = Post(html, "register.html", "<form id=""register_webuser""", "createwebuser", "myhsuser", user, "myhspass", "p", "myhspassconfirm", "p")
        Assert.Contains(r("pageCommands"), Function(p) p(0) = "popwarningmessage")
        Assert.False(SyvoNia.Global_Lists.UserList.ContainsKey(user))
    End Sub

    <Fact>
    Public Sub TheWizardSavesTheLocationAndTheSystemName()
        Dim title As String = SyvoNia.Global_Vars.gWebPageTitle
        Dim lon As String = SyvoNia.Global_Vars.gLongitude, lat As String = SyvoNia.Global_Vars.gLatitude
        ' A header line followed by one location whose last two comma fields are the longitude and
        ' the latitude.
        File.WriteAllText(Path.Combine(F.Root, "Config", "locations.csv"), "version 1" & vbLf & "Orlando,FL,-81.38,28.54" & vbLf)
        Try
            Dim html As String = Render("wizard_settings.html", "")
            Assert.Contains("<option>Orlando,FL,-81.38,28.54</option>", html)
            ' Posting the rendered defaults keeps the wizard on step1.
            Dim r = Post(html, "wizard_settings.html", "<form id=""wizard""", "settings")
            Assert.Contains(r("pageCommands"), Function(p) p(0) = "data" AndAlso p(1) = "step1")

            Dim name As String = "Sys" & Guid.NewGuid.ToString("N").Substring(0, 8)
            ' With a location and a system name the wizard moves on to step2.
            r = Post(html, "wizard_settings.html", "<form id=""wizard""", "settings", "selectlocation", "Orlando,FL,-81.38,28.54", "systemname", name)
            Assert.Contains(r("pageCommands"), Function(p) p(0) = "data" AndAlso p(1) = "step2")
            Assert.Equal(name, SyvoNia.Global_Vars.gWebPageTitle)
            ' "Orlando,FL,-81.38,28.54" gives the longitude -81.38 and the latitude 28.54.
            Assert.Equal("-81.38", SyvoNia.Global_Vars.gLongitude)
            Assert.Equal("28.54", SyvoNia.Global_Vars.gLatitude)
        Finally
            File.Delete(Path.Combine(F.Root, "Config", "locations.csv"))
            SyvoNia.Global_Vars.gWebPageTitle = title
            SyvoNia.Global_Vars.gLongitude = lon
            SyvoNia.Global_Vars.gLatitude = lat
        End Try
    End Sub

    <Fact>
    Public Sub TheNetworkTabWritesTheWiFiNameAsTheSupplicantReadsIt()
        ' Keeps the ini text and the Wi-Fi globals so the Finally block can restore them.
        Dim ini As String = Path.Combine(F.Root, "Config", "settings.ini"), before As String = File.ReadAllText(ini)
        Dim ssid As String = SyvoNia.Global_Vars.gWIFISSID, sys As String = Path.Combine(F.Root, "sys")
        Dim security As String = SyvoNia.Global_Vars.gWIFISecurity
        Directory.CreateDirectory(Path.Combine(sys, "etc", "wpa_supplicant"))
        ' Adds gLinuxSystemRoot directly under the [Settings] header, pointing at sys under the
        ' install root.
        File.WriteAllText(ini, before.Replace("[Settings]", "[Settings]" & vbLf & "gLinuxSystemRoot=" & sys))
        Try
            Assert.Equal(sys, SyvoNia.LinuxNetwork.SysRoot) ' checked first: nothing may reach this machine's /etc
            ' a name on two lines stays one value (hex) in the supplicant's file
            Post(Render("setup.html", "tab=network"), "setup.html", "<form id=""setup_form""", "save_settings", "gWIFISSID", "Home" & vbLf & "Net")
            ' Each of the eight characters becomes two hex digits, sixteen in all, so the line
            ' feed in the name cannot break the file's lines.
            Assert.Contains(vbLf & "ssid=486F6D650A4E6574" & vbLf, File.ReadAllText(Path.Combine(sys, "etc", "wpa_supplicant", "wpa_supplicant.conf")))
            ' an open network (security None, as read from its file) gets no pass phrase line
            SyvoNia.Global_Vars.gWIFISecurity = "None"
            Post(Render("setup.html", "tab=network"), "setup.html", "<form id=""setup_form""", "save_settings", "gWIFISSID", "Cafe")
            Dim conf As String = File.ReadAllText(Path.Combine(sys, "etc", "wpa_supplicant", "wpa_supplicant.conf"))
            ' With security None, the network is written with key_mgmt=NONE.
            Assert.Contains(vbLf & "key_mgmt=NONE" & vbLf, conf)
            Assert.DoesNotContain("psk=", conf)
        Finally
            ' Restores the ini, so the later network code no longer writes under sys.
            File.WriteAllText(ini, before)
            SyvoNia.Global_Vars.gWIFISSID = ssid
            SyvoNia.Global_Vars.gWIFISecurity = security
        End Try
    End Sub

    <Fact>
    Public Sub AMissingPageShowsTheErrorPageAndTheAboutPageTheVersion()
        ' A GUID in the page name makes sure no such template exists.
        Assert.Contains("<div id=""error"">Error 404 Not Found</div>", Render("nosuch" & Guid.NewGuid.ToString("N") & ".html", ""))
        ' The version is regex-escaped because its dots would otherwise match any character.
        Assert.Matches("<tr><td>Version</td><td>[^<]*" & Regex.Escape(SyvoNia.Global_UtilsHS4.functions.hs_version) & "[^<]*</td></tr>", Render("about.html", ""))
    End Sub
End Class
