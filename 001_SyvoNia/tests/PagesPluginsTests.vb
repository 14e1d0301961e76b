Imports System.IO
Imports HomeSeer.Jui.Views
Imports HomeSeer.PluginSdk

' The plugin and camera pages of the default page builder, rendered from their templates with the
' program's data and posted to as the page script posts them: the installed plugins, the package
' list, a plugin's settings page in the wrapper, the cameras and the recordings.

''' <summary>A plugin of the plugin SDK with one settings page, held in process by the host.</summary>
Public Class WrapperTestPlugin
    Inherits AbstractPlugin

    ''' <summary>
    ''' Registers one settings page, wt_main, holding a single input, wt_name, that starts as
    ''' "first". The wrapper test expects that value in the rendered page, and after the save it
    ''' expects "second".
    ''' </summary>
    Public Sub New()
        Settings.Add(PageFactory.CreateSettingsPage("wt_main", "Main").WithView(New InputView("wt_name", "Name", "first")).Page)
    End Sub

    ''' <summary>
    ''' The wrapper test uses this Id as the plugid: in the wrapper div, in the settings link and in
    ''' the posted save body.
    ''' </summary>
    Public Overrides ReadOnly Property Id As String
        Get
            Return "WrapperTest"
        End Get
    End Property

    ''' <summary>
    ''' The tests key the plugin in IOobjs by this Name plus ":", the same "name:" key form that
    ''' RemovePlugin uses for TifList.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Return "Wrapper Test"
        End Get
    End Property

    ''' <summary>
    ''' Reads the live value of wt_name back from the settings page, so a test can see whether a
    ''' posted change reached the plugin instance itself.
    ''' </summary>
    Public Function SavedName() As String
        Return Settings("wt_main").GetViewById("wt_name").GetStringValue()
    End Function

    Protected Overrides Sub Initialize()
    End Sub

    Protected Overrides Sub OnShutdown()
    End Sub
End Class

''' <summary>
''' The tests share one WebServerFixture through IClassFixture, so they use the same install root
''' and the same global lists. Each test builds its ids from a new GUID so that its files and list
''' entries do not collide with those of another test.
''' </summary>
Public Class PagesPluginsTests
    Implements IClassFixture(Of WebServerFixture)

    Private ReadOnly F As WebServerFixture
    Private ReadOnly Page As Scheduler.clsPageBuilder

    ''' <summary>
    ''' Each global is created only when it is Nothing, so a later construction reuses what an
    ''' earlier test or the fixture already set up.
    ''' </summary>
    Public Sub New(ByVal f As WebServerFixture)
        Me.F = f
        ' The plugin scan and the package files are looked up under the fixture root, which is
        ' where InstallPlugin writes its files.
        Scheduler.Global_Vars2.gExePath = f.Root
        If SyvoNia.Global_Vars2.gHSPI Is Nothing Then SyvoNia.Global_Vars2.gHSPI = New SyvoNia.clsHSPI
        ' the package lists come from the install root, never from the network
        File.WriteAllText(Path.Combine(f.Root, "updater_override.txt"), "")
        ' The catalogue starts with no packages; tests overwrite this file, and the next
        ' sync_packages post reads it again.
        File.WriteAllText(Path.Combine(f.Root, "updater_override.json"), "{""Packages"":[]}")
        If SyvoNia.Global_Vars.WebUIInterfacesPage Is Nothing Then SyvoNia.Global_Vars.WebUIInterfacesPage = New SyvoNia.WebUIInterfaces("Interfaces")
        ' Reuses the page builder registered under PAGE_NAME, and builds one only when none is
        ' registered yet.
        Page = Scheduler.clsPageBuilder.findRegisteredPage(SyvoNia.Web_UI_BootstrapDefault.PAGE_NAME)
        If Page Is Nothing Then Page = New SyvoNia.Web_UI_BootstrapDefault(SyvoNia.Web_UI_BootstrapDefault.PAGE_NAME)
    End Sub

    ''' <summary>A plugin program of the install root with its package descriptor, as the updater leaves it.</summary>
    Private Function InstallPlugin(ByVal id As String, ByVal plugName As String) As Scheduler.Classes.clsPlugInfo
        ' Writes three files under the same base name (the program, its runtime config and the
        ' .exe.json descriptor) so the scan treats the plugin as installed; the descriptor names
        ' EXEFile HSPI_<id>.exe.
        Dim app As String = Path.Combine(F.Root, "HSPI_" & id)
        File.WriteAllText(app, "#!/bin/sh" & vbLf)
        File.WriteAllText(app & ".runtimeconfig.json", "{}")
        File.WriteAllText(app & ".exe.json", "{""config_version"":""3"",""Price"":""free"",""EXEFile"":""HSPI_" & id & ".exe"",""ID"":""" & id & """,""PackageName"":""" & plugName & """,""plugin_name"":""" & plugName & """}")
        ' Rescans with True before the lookup; without the rescan GetCLSPlugin would not find the
        ' plugin that was just written.
        SyvoNia.Global_Vars2.gHSPI.FindInterfaces(True)
        Return SyvoNia.Global_Vars2.gHSPI.GetCLSPlugin(id)
    End Function

    Private Sub RemovePlugin(ByVal id As String, ByVal plugName As String)
        ' The "HSPI_<id>*" pattern matches the program, the runtimeconfig and the .exe.json files
        ' together.
        For Each leftover In Directory.GetFiles(F.Root, "HSPI_" & id & "*")
            File.Delete(leftover)
        Next
        ' TifList keys entries by plugin name followed by ":", so this drops the entry that the
        ' scan added.
        SyvoNia.Global_Vars2.gHSPI.TifList.Remove(plugName & ":")
    End Sub

    <Fact>
    Public Sub PluginsPageListsAnInstalledPluginWhoseButtonSwitchesItOnAndOff()
        ' "P" plus ten hex digits gives a plugin id and a package name that no other test in the
        ' shared root uses.
        Dim id As String = "P" & Guid.NewGuid.ToString("N").Substring(0, 10)
        Dim pi = InstallPlugin(id, "Plug " & id)
        ' The plugin's position in TifList is sent as hs3index in the switch action that the page
        ' is expected to render.
        Dim index As Integer = SyvoNia.Global_Vars2.gHSPI.TifList.IndexOfValue(pi)
        Try
            Dim html As String = Render(Page, "plugins.html", "")
            Assert.Contains(">Plug " & id & "</a>", html)
            ' A freshly scanned plugin is not set to load, so its status reads Disabled and its
            ' button offers Enable.
            Assert.Contains("<td id=""plugin-status-" & id & """>Disabled</td>", html)
            Dim switch As String = "action=change_plugin_state&plugid=" & id & "&hs3index=" & index
            Assert.Contains("jqPost('plugins.html','" & switch & "')"">Enable<", html)

            ' the plugin's own page, opened from its name, switches it the same way
            html = Render(Page, "plugins.html", "subpage=plugins_div_edit_plugin.html&id=" & id)
            Assert.Contains("<h2>Plug " & id & "</h2>", html)
            Assert.Contains("jqPost('plugins.html','" & switch & "')"">Enable<", html)

            ' The switch is answered with exactly one page command, refresh with the value true.
            Assert.Equal({"refresh", "true"}, Assert.Single(PostBack(Page, "plugins.html", switch)("pageCommands")))
            Assert.True(Scheduler.PluginUtil.pluginSetting.PluginSetToLoad("Plug " & id, ""))
            ' the status cell is what the page's timer updates
            Assert.Contains(PostBack(Page, "plugins.html", "action=update_plugin_status")("divToUpdate"), Function(d) d(0) = "plugin-status-" & id AndAlso d(1).Contains("pending"))
            ' Once the plugin is set to load, the same button reads Disable.
            Assert.Contains(">Disable<", Render(Page, "plugins.html", ""))

            ' a newer package in the catalogue is offered once the list is fetched again
            File.WriteAllText(Path.Combine(F.Root, "updater_override.json"), "{""Packages"":[{""PackageName"":""Plug " & id & """,""EXEFile"":""HSPI_" & id & ".exe"",""ID"":""" & id & """,""Version"":""2.0.0.0"",""UC"":63}]}")
            PostBack(Page, "plugins.html", "action=sync_packages")
            ' A package taken from the JSON catalogue has an empty hs3ulinekey; only packages from
            ' the legacy file carry a U-number key.
            Assert.Contains("jqPost('plugins.html','action=plug_install&plugid=" & id & "&hs3ulinekey=&version=2.0.0.0')"">Update to 2.0.0.0<", Render(Page, "plugins.html", ""))

            ' the running plugin is stopped for the update; the update fails (its package file is not there) and the plugin starts again
            Scheduler.PluginUtil.IOobjsPending.RemoveAll(Function(h) h IsNot Nothing AndAlso h.PluginId = id)
            ' Registers a running holder under "Plug <id>:", so the install has a running plugin
            ' to stop first.
            Scheduler.PluginUtil.IOobjs("Plug " & id & ":") = New Scheduler.ModernPluginHolder With {.PluginInterface = New WrapperTestPlugin, .PluginName = "Plug " & id, .PluginId = id}
            Assert.Equal("popmessage", PostBack(Page, "plugins.html", "action=plug_install&plugid=" & id & "&hs3ulinekey=&version=2.0.0.0")("pageCommands")(0)(0))
            ' The holder is back in IOobjsPending, which shows the plugin was queued to start
            ' again after the failed update.
            Assert.Contains(Scheduler.PluginUtil.IOobjsPending, Function(h) h IsNot Nothing AndAlso h.PluginId = id)

            ' the same by its line of the legacy updater file: the download fails (nothing listens there) and the plugin starts again
            File.WriteAllText(Path.Combine(F.Root, "updater_override.txt"), "Updates,1" & vbCrLf & "" & vbCrLf & "%Plugins" & vbCrLf & "%<HS type=subcat>Plug-ins" & vbCrLf &
                "Plug " & id & ",HSPI_" & id & ".exe,,2.0.0.0,63,,http://127.0.0.1:1/,,HSPI_" & id & ".zip,1,free,me,Plug " & id & ",,,," & vbCrLf)
            PostBack(Page, "shop.html", "action=sync_packages")
            ' The legacy line gets a key of "U" followed by digits, read from the install button
            ' on the shop page.
            Dim key As String = Text.RegularExpressions.Regex.Match(Render(Page, "shop.html", ""), "hs3ulinekey=(U\d+)").Groups(1).Value
            Assert.NotEqual("", key)
            Scheduler.PluginUtil.IOobjsPending.RemoveAll(Function(h) h IsNot Nothing AndAlso h.PluginId = id)
            Scheduler.PluginUtil.IOobjs("Plug " & id & ":") = New Scheduler.ModernPluginHolder With {.PluginInterface = New WrapperTestPlugin, .PluginName = "Plug " & id, .PluginId = id}
            ' the plugin's program runs (a stand-in under its name)
            Dim program As String = Path.Combine(F.Root, "bin" & id, "HSPI_" & id)
            Directory.CreateDirectory(Path.GetDirectoryName(program))
            ' "ln -s" makes the link; the test waits for it to exist before starting the program.
            Process.Start("ln", "-s /bin/sleep " & program).WaitForExit()
            ' The argument 60 keeps sleep alive for sixty seconds; shell execution is off so that
            ' the process is started directly under the link's path.
            Using running = Process.Start(New ProcessStartInfo(program, "60") With {.UseShellExecute = False})
                Try
                    ' Waits (the limit passed is 5) until /proc shows a command line starting with
                    ' the program path, which ties the check to Linux.
                    ServicesRoot.WaitFor(Function() File.ReadAllText("/proc/" & running.Id & "/cmdline").StartsWith(program), 5)
                    ' With a live process under the plugin's program name, the install answers
                    ' popwarningmessage instead of the popmessage seen before.
                    Assert.Equal("popwarningmessage", PostBack(Page, "plugins.html", "action=plug_install&plugid=&hs3ulinekey=" & key & "&version=2.0.0.0")("pageCommands")(0)(0))
                    Assert.Contains(Scheduler.PluginUtil.IOobjsPending, Function(h) h IsNot Nothing AndAlso h.PluginId = id)
                Finally
                    ' Kills the process if it is still running, then deletes the folder together
                    ' with the link.
                    If Not running.HasExited Then running.Kill()
                    Directory.Delete(Path.GetDirectoryName(program), True)
                End Try
            End Using

            ' The switch action toggles, so posting it a second time sets the plugin back to not
            ' loading.
            PostBack(Page, "plugins.html", switch)
            Assert.False(Scheduler.PluginUtil.pluginSetting.PluginSetToLoad("Plug " & id, ""))
        Finally
            ' Empties the legacy updater file so that later syncs in the shared root do not see
            ' this package line.
            File.WriteAllText(Path.Combine(F.Root, "updater_override.txt"), "")
            Scheduler.PluginUtil.pluginSetting.RemovePlugin("Plug " & id, "")
            Scheduler.PluginUtil.IOobjsPending.RemoveAll(Function(h) h IsNot Nothing AndAlso h.PluginId = id)
            RemovePlugin(id, "Plug " & id)
        End Try
    End Sub

    <Fact>
    Public Sub ShopListsTheCatalogueMarksWhatIsInstalledAndItsSearchFilters()
        ' The "S" prefix and the separate tag are unique per run; the search below must match only
        ' the second package.
        Dim id As String = "S" & Guid.NewGuid.ToString("N").Substring(0, 10)
        Dim tag As String = "tag" & Guid.NewGuid.ToString("N").Substring(0, 8)
        InstallPlugin(id, "Shop " & id)
        File.WriteAllText(Path.Combine(F.Root, "updater_override.json"), "{""Packages"":[" &
            "{""PackageName"":""Shop " & id & """,""EXEFile"":""HSPI_" & id & ".exe"",""ID"":""" & id & """,""Version"":""2.0.0.0"",""UC"":63,""Author"":""me""}," &
            "{""PackageName"":""Other " & id & """,""EXEFile"":""HSPI_O" & id & ".exe"",""ID"":""O" & id & """,""Version"":""1.0.0.0"",""UC"":63,""Author"":""you"",""Tags"":[""" & tag & """]}]}")
        Try
            ' the list is fetched when the page asks for it and it is older than ten minutes
            PostBack(Page, "shop.html", "action=sync_packages")
            Dim html As String = Render(Page, "shop.html", "")
            ' The installed package's row shows Installed and a plug_remove button two lines below
            ' its name link.
            Assert.Matches(">Shop " & id & "</a>.*\n.*\n<td>Installed <button [^>]*action=plug_remove&plugid=" & id & "&", html)
            Assert.Contains("jqPost('shop.html','action=plug_install&plugid=O" & id & "&hs3ulinekey=&version=1.0.0.0')", html)

            html = Render(Page, "shop.html", "subpage=plugins_div_plugin_details.html&id=O" & id & "&version=1.0.0.0")
            Assert.Contains("<h2>Other " & id & " 1.0.0.0</h2>", html)
            Assert.Contains("jqPost('shop.html','action=plug_install&plugid=O" & id & "&hs3ulinekey=&version=1.0.0.0')", html)

            ' The shop answers the search with REFRESH and TRUE in capitals, unlike the lowercase
            ' refresh on the plugins page.
            Assert.Equal({"REFRESH", "TRUE"}, Assert.Single(PostBack(Page, "shop.html", "action=select_search&search=" & tag)("pageCommands")))
            html = Render(Page, "shop.html", "")
            Assert.Contains(">Other " & id & "</a>", html)
            ' The filter matches the tag, so the installed package, which has no tags, drops out
            ' of the list.
            Assert.DoesNotContain(">Shop " & id & "</a>", html)
            PostBack(Page, "shop.html", "action=clear_search")
            Assert.Contains(">Shop " & id & "</a>", Render(Page, "shop.html", ""))
        Finally
            ' The search is kept in a shared field, so it is cleared here even when an assert
            ' fails; otherwise later shop renders would stay filtered.
            SyvoNia.Global_UtilsHS4.functions.selected_plugin_search = ""
            RemovePlugin(id, "Shop " & id)
        End Try
    End Sub

    <Fact>
    Public Sub PluginSettingsPageIsWrappedAndItsSaveReachesThePlugin()
        Dim plugin As New WrapperTestPlugin
        ' Held in process with its Name and Id, then registered in IOobjs under "Wrapper Test:".
        Dim holder As New Scheduler.ModernPluginHolder With {.PluginInterface = plugin, .PluginName = plugin.Name, .PluginId = plugin.Id}
        Scheduler.PluginUtil.IOobjs(holder.PluginName & ":") = holder
        Try
            ' A settings-type JUI page whose link is "WrapperTest/settings.html"; GenJUIPage
            ' renders from this description.
            Dim wpd As New HomeSeerAPI.WebPageDesc With {.PluginID = plugin.Id, .link = plugin.Id & "/settings.html", .JUIPageType = HomeSeerAPI.WebPageDesc.eJUIPageType.Settings}
            Dim state As New Scheduler.StateObject With {.UserName = "admin", .htmlpage = wpd.link, .Link = "/" & wpd.link}
            Dim html As String = SyvoNia.Global_Vars2.gHSPI.GenJUIPage(wpd, state, wpd.link)
            ' The plugin's page sits inside a plugin_WrapperTest div whose data-plugid names the
            ' plugin, followed by the jui-page div with the page id.
            Assert.Contains("<div id=""plugin_WrapperTest"" class=""plugin-page"" data-plugid=""WrapperTest""><div class=""jui-page"" id=""wt_main"">", html)
            Assert.Contains("name=""wt_name"" value=""first""", html)
            ' The wrapper script picks its save button id from whether a device is shown; a plugin
            ' settings page posts save_plugin_settings.
            Assert.Contains("buttonId: dev ? 'save_device_config' : 'save_plugin_settings'", html)

            ' the body the page's Save button posts
            Dim r As String = Page.postBackProc(New Scheduler.StateObject With {.UserName = "admin", .htmlpage = "plugwrapper.html"},
                "{""plugid"":""WrapperTest"",""buttonId"":""save_plugin_settings"",""devRef"":0,""changes"":[{""PageId"":""wt_main"",""Id"":""wt_name"",""Value"":""second""}]}")
            ' The reply to the save is a JSON object.
            Assert.StartsWith("{", r)
            ' The posted change of wt_name to "second" reached the plugin's own settings page.
            Assert.Equal("second", plugin.SavedName())
        Finally
            ' Unregisters the holder even when an assert fails, so no later test sees this plugin
            ' in IOobjs.
            Scheduler.PluginUtil.IOobjs.Remove(holder.PluginName & ":")
        End Try
    End Sub

    <Fact>
    Public Sub CamerasPageShowsTheCameraWhoseSnapshotAndPanPostsReachIt()
        ' cam serves a JPEG and records the pan paths it is asked for, as the later asserts on
        ' Jpeg and PanCommands show.
        Using cam As New CameraStandIn
            ' Touch panels and camera discovery are off; the manual camera Porch gets a snapshot
            ' address, the guid cam-porch and up/down pan-start addresses, each under cam.Url.
            File.WriteAllText(Path.Combine(F.Root, "Config", "velbeVan.ini"), "[Settings]" & vbLf & "gHSTouchEnabled=False" & vbLf & "gFoscamDiscover=False" & vbLf &
                "[Manual Cameras]" & vbLf & "url_Porch=" & cam.Url & "snapshot.jpg" & vbLf & "guid_Porch=cam-porch" & vbLf & "urlpanupstart_Porch=" & cam.Url & "up_start" & vbLf & "urlpandownstart_Porch=" & cam.Url & "down_start" & vbLf)
            ' The snapshot of the updatecam post is written into this folder, which must exist
            ' first.
            Directory.CreateDirectory(Path.Combine(F.Root, "html", "snapshots"))
            ' Created after the ini is written, so the server starts with the Porch camera listed.
            SyvoNia.Global_Vars2.HST_Server = New Scheduler.VELBEVAN.HSTServer
            Try
                Dim html As String = Render(Page, "cameras.html", "")
                Assert.Contains("<h3>Porch</h3>", html)
                ' The page's buttons address the camera by its guid, cam-porch, and not by its
                ' name.
                Assert.Contains("jqPost('cameras.html','action=updatecam&camid=cam-porch'", html)
                Assert.Contains("jqPost('cameras.html','action=pan&direction=upstart&camid=cam-porch')", html)

                PostBack(Page, "cameras.html", "action=updatecam&camid=cam-porch")
                ' The snapshot is saved as <guid>.jpg, byte for byte what the camera served.
                Assert.Equal(cam.Jpeg, File.ReadAllBytes(Path.Combine(F.Root, "html", "snapshots", "cam-porch.jpg")))
                PostBack(Page, "cameras.html", "action=pan&direction=upstart&camid=cam-porch")
                ' direction=upstart selects the urlpanupstart address, so the camera sees a
                ' request for up_start.
                Assert.Contains("up_start", cam.PanCommands)

                ' on a new dashboard of the user's, as a card
                If SyvoNia.Global_Vars2.hsiface Is Nothing Then SyvoNia.Global_Vars2.hsiface = New Scheduler.hsapplication
                ' The dashboard manager is built over hsiface, so hsiface is created first.
                If SyvoNia.Global_Vars.gDashboardManager Is Nothing Then SyvoNia.Global_Vars.gDashboardManager = New HomeSeerUtil.DashboardManager.DashboardManager(SyvoNia.Global_Vars2.hsiface)
                Dim dash As String = "Cams" & Guid.NewGuid.ToString("N")
                ' An empty select_dashboard together with a new_dashboard name makes the post
                ' create that dashboard.
                Dim added = PostBack(Page, "cameras.html", "action=add_camera_to_dashboard&add_to_dash_camera_id=cam-porch&select_dashboard=&new_dashboard=" & dash)
                Assert.Equal({"popsuccessmessage", "Camera added to dashboard successfully."}, added("pageCommands")(0))
                ' The new dashboard holds exactly one widget, the camera card.
                Assert.Single(SyvoNia.Global_UtilsHS4.functions.widgets_for_dashboard(dash))

                ' the tabs are pages of their own
                Assert.Equal({"newpage", "cameras.html?tab=recordings"}, Assert.Single(PostBack(Page, "cameras.html", "id=recordings-tab-md")("pageCommands")))
            Finally
                ' Shuts the server down and clears the global, so the next test can create its own
                ' server.
                SyvoNia.Global_Vars2.HST_Server.Shutdown()
                SyvoNia.Global_Vars2.HST_Server = Nothing
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RecordingsAreListedByDayPlayedAndDeleted()
        Dim captures As String = Path.Combine(F.Root, "html", "captures")
        Directory.CreateDirectory(captures)
        Dim clip As String = "clip" & Guid.NewGuid.ToString("N") & ".mp4"
        ' The date in yyyy-MM-dd form, the same form that the viewdate parameter and the delete
        ' action use.
        Dim day As String = Date.Today.ToString("yyyy-MM-dd")
        File.WriteAllText(Path.Combine(captures, clip), "video")
        ' A JSON sidecar with the clip's base name gives the row its time, camera, duration and
        ' reason.
        File.WriteAllText(Path.Combine(captures, clip.Replace(".mp4", ".json")), Newtonsoft.Json.JsonConvert.SerializeObject(
            New Scheduler.VELBEVAN.FoscamFinder.FileDesc With {.Filename = clip, .StartTime = Now, .CamName = "Porch", .Duration = 10, .Reason = "Motion"}))

        ' recordings.html and cameras.html with tab=recordings must render the same list and
        ' buttons.
        For Each pg In {"recordings.html", "cameras.html"}
            Dim html As String = Render(Page, pg, "tab=recordings&viewdate=" & day)
            ' Columns are the start time, the camera name, the duration (10) and the reason
            ' (Motion).
            Assert.Matches("<tr id=""rec_" & clip & """><td>[^<]+</td><td>Porch</td><td>10</td><td>Motion</td>", html)
            Assert.Contains("<div id=""video_to_play""><iframe class=""embed-responsive"" src=""/captures/" & clip & """>", html)
            Assert.Contains("jqPost('" & pg & "','action=delete_video&file=" & clip & "&date=" & day & "')", html)
            ' A clip is listed under the day of its StartTime, so yesterday's list has no rows.
            Assert.DoesNotContain("<tr id=""rec_", Render(Page, pg, "tab=recordings&viewdate=" & Date.Today.AddDays(-1).ToString("yyyy-MM-dd")))
        Next

        ' Playing a clip replaces video_to_play with a player for /captures/<clip>.
        Dim played = PostBack(Page, "recordings.html", "action=play&file=" & clip & "&date=" & day)
        Assert.Contains(played("divToUpdate"), Function(d) d(0) = "video_to_play" AndAlso d(1).Contains("/captures/" & clip))

        Dim deleted = PostBack(Page, "recordings.html", "action=delete_video&file=" & clip & "&date=" & day)
        ' The delete reloads the recordings page for the same date.
        Assert.Equal({"newpage", "recordings.html?viewdate=" & day}, Assert.Single(deleted("pageCommands")))
        Assert.False(File.Exists(Path.Combine(captures, clip)))
        ' Deleting removes the JSON sidecar as well as the video.
        Assert.False(File.Exists(Path.Combine(captures, clip.Replace(".mp4", ".json"))))
    End Sub
End Class
