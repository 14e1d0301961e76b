Imports System.Collections.Specialized
Imports System.Net.Sockets
Imports System.IO
Imports System.Web
Imports System.Data.SQLite
Imports Scheduler
Imports HomeSeerAPI
Imports HSCF
Imports HSCF.Say
Imports HomeSeerUtil

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Adds device sref to the named dashboard of the current web user and returns whatever text
    ''' the dashboard call returns. It returns "" when dashboard_name is empty or when anything
    ''' throws, for example a non-numeric sref or a device lookup that fails.
    ''' </summary>
    Private Function AddDeviceToDashboardHelper(ByVal sref As String, ByVal dashboard_name As String) As String
        Dim s As String = ""

        If StringIsNullOrEmpty(dashboard_name) Then Return ""

        Try
            Dim dv As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(Convert.ToInt32(sref))
            ' The device's legacy HS type is mapped to the modern TypeInfo so that thermostats and
            ' AV controls can be told apart from other devices.
            Dim type_info As HomeSeer.PluginSdk.Devices.Identification.TypeInfo = HomeSeerUtil.PluginLegacyTypeUtil.ToModernType(dv.HSDeviceType)

            ' Select Case True runs the first Case whose condition is True. A thermostat or AV
            ' control is only picked when its ApiType is Device or NotSpecified. A thermostat with
            ' any other ApiType falls through to Case Else and is added as a plain device.
            Select Case True
                Case type_info.Type = HomeSeer.PluginSdk.Devices.Identification.EDeviceType.Thermostat And (type_info.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Device Or type_info.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.NotSpecified)
                    ' The associated device references are passed along with the root reference,
                    ' so the dashboard call receives the whole device group, not only sref.
                    s = gDashboardManager.GetUserDashboards(GetUserID(functions.user)).AddThermostatToDashboard(sref, dashboard_name, dv.HSAssociatedDevices)
                Case type_info.Type = HomeSeer.PluginSdk.Devices.Identification.EDeviceType.AVControl And (type_info.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.Device Or type_info.ApiType = HomeSeer.PluginSdk.Devices.Identification.EApiType.NotSpecified)
                    s = gDashboardManager.GetUserDashboards(GetUserID(functions.user)).AddMediaToDashboard(sref, dashboard_name, dv.HSAssociatedDevices)
                Case Else
                    s = gDashboardManager.GetUserDashboards(GetUserID(functions.user)).AddDeviceToDashboard(sref, dashboard_name, dv.HSAssociatedDevices)
            End Select
        Catch ex As Exception

        End Try

        Return s
    End Function

    ''' <summary>
    ''' Handles posts from the plugins page. The querystring is parsed into name/value pairs, and
    ''' the "action" value selects one branch. Results go back through divToUpdate, which maps an
    ''' element id to its new content, and through pageCommands, which carries client commands such
    ''' as refresh and pop-up messages. An unknown or missing action does nothing.
    ''' </summary>
    Private Sub PluginsPost(ByRef state As StateObject, ByVal querystring As String)

        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")
        Select Case action
            Case "update_plugin_status"
                Try
                    For Each p As functions.plug_item In functions.plugins_installed
                        ' Each installed plugin's status text replaces the element
                        ' "plugin-status-" & id, so a plugin with id 42 updates
                        ' "plugin-status-42". An exception stops the loop silently, and the
                        ' plugins after it are not updated.
                        divToUpdate.Add("plugin-status-" & p.id, p.Status)
                    Next
                Catch ex As Exception

                End Try
            Case "sync_packages"
                ' The recorded time of the last updater download is set to one hour before now,
                ' and then the page is refreshed.
                functions.last_updater_download_time = System.DateTime.Now.Subtract(New System.TimeSpan(1, 0, 0))
                pageCommands.Add("refresh", "true")
            Case "select_plugin_port"
                Try
                    Dim sel_index As String = parts("index")
                    If Not StringIsNullOrEmpty(sel_index) Then
                        Dim sel_value As String = parts("value")
                        If Not StringIsNullOrEmpty(sel_value) Then
                            ' The index is a position in gHSPI.TifList. If CInt throws on
                            ' non-numeric text, the outer Catch swallows it, and that also skips
                            ' the refresh below.
                            Dim plugclass As Classes.clsPlugInfo = gHSPI.TifList.GetByIndex(CInt(sel_index))
                            plugclass.PortName = sel_value
                            ' The port is stored under the key "COMPort_" & plugin name & ":" &
                            ' instance name, so plugin "Zwave" with instance "Main" uses
                            ' "COMPort_Zwave:Main". The running plugin is not touched, which is
                            ' why the message asks for a restart.
                            SaveConfigSetting("HomeSeer", "Settings", "COMPort_" & plugclass.PluginName & ":" & plugclass.InstanceName, sel_value)
                            pageCommands.Add("popmessage", "Port saved. Please restart the plugin to use the new port")
                        End If
                    End If
                    ' The refresh is requested even when index or value was empty and nothing was
                    ' saved.
                    pageCommands.Add("refresh", "true")
                Catch ex As Exception

                End Try
            Case "plug_add_instance"

                Try
                    Dim hs3index As String = parts("hs3index")

                    If Not StringIsNullOrEmpty(hs3index) Then
                        Dim PIS As Classes.clsPlugInfo = gHSPI.TifList.GetByIndex(Convert.ToInt32(hs3index))
                        If Not PIS Is Nothing Then
                            Dim instance_name As String = parts("instance_name")
                            If Not StringIsNullOrEmpty(instance_name) Then
                                ' A ":" is refused because settings keys join the plugin name and
                                ' the instance name with ":", as the COMPort key above shows.
                                If instance_name.Contains(":") Then
                                    pageCommands.Add("popwarningmessage", "Instance name cannot contain "":""")
                                Else
                                    ' give the new plugin an unique instance name, so we later identify the assign instance name to HSPI
                                    Try
                                        ' If registering the instance or rescanning the interfaces
                                        ' throws, the error is shown as a warning, but the refresh
                                        ' below still runs.
                                        PluginUtil.pluginSettingInstances.AddPlugin(PIS.PluginName, instance_name)

                                        ' check if the previous/first instance of the plugin was loaded AND the new instance should also be loaded
                                        Dim ifCount As Integer = gHSPI.gIFCount
                                        ' FindInterfacesCount updates gHSPI.gIFCount. The full
                                        ' FindInterfaces(True) scan only runs when that count
                                        ' differs from the value saved just before the call.
                                        gHSPI.FindInterfacesCount()
                                        If gHSPI.gIFCount <> ifCount Then
                                            gHSPI.FindInterfaces(True)
                                        End If

                                    Catch ex As Exception
                                        pageCommands.Add("popwarningmessage", ex.Message)
                                    End Try
                                    pageCommands.Add("refresh", "true")
                                End If
                            Else
                                pageCommands.Add("popwarningmessage", "Instance name cannot be blank.")
                            End If

                        End If
                    End If
                Catch ex As Exception

                End Try

            Case "plug_install"
                ' Install requests are passed, with the same raw querystring, to the shop page's
                ' post handler.
                ShopPost(state, querystring)
            Case "plug_remove"

                ' The plugin is found by plugid plus version when plugid is given, otherwise by
                ' its position in TifList. A missing plugid compares equal to "", so it also takes
                ' the index path. If neither path finds a plugin, nothing happens, not even a
                ' refresh.
                Dim plugid As String = parts("plugid")
                Dim ver As String = parts("version")
                Dim hs3index As String = parts("hs3index")
                Dim plug As Classes.clsPlugInfo = Nothing

                If plugid <> "" Then
                    plug = gHSPI.GetCLSPlugin(plugid, ver, "")
                Else
                    If StringIsNullOrEmpty(parts("hs3index")) = False Then
                        plug = gHSPI.TifList.GetByIndex(Convert.ToInt32(parts("hs3index")))
                    End If
                End If
                If plug IsNot Nothing Then

                    ' A plugin that has an ID is also marked disabled through UpdaterV2 before it
                    ' is shut down.
                    If plug.ID <> "" Then
                        UpdaterV2.SetPluginState(plug.ID, False)
                    End If

                    ' The plugin is stopped first. After that, a named instance only has its
                    ' instance setting removed, while a plugin with an empty instance name is
                    ' uninstalled completely.
                    gHSPI.ShutdownPluginAndDisable(plug.PluginName, plug.InstanceName)
                    If plug.InstanceName <> "" Then
                        PluginUtil.pluginSettingInstances.RemovePlugin(plug.PluginName, plug.InstanceName)
                        pageCommands.Add("popsuccessmessage", "Plugin instance removed successfully")
                    Else
                        gHSPI.UninstallPlugin(plug)
                        pageCommands.Add("popsuccessmessage", "Plugin uninstalled successfully")
                    End If
                    pageCommands.Add("refresh", "true")
                End If
            Case "register_plugin"
                pageCommands.Add("newpage", "register.html?plugid=" & parts("plugid") & "&plugname=" & parts("plugname"))

            Case "enable_plugin"
                Dim message As String = ""
                Dim id As String = parts("plugid")
                ' SetPluginState returns text to show. Empty text means no pop-up, but the page
                ' refreshes either way.
                message = UpdaterV2.SetPluginState(id, True)
                If message <> "" Then
                    pageCommands.Add("popsuccessmessage", message)
                End If
                pageCommands.Add("refresh", "true")
            Case "disable_plugin"
                Dim message As String = ""
                Dim id As String = parts("plugid")
                message = UpdaterV2.SetPluginState(id, False)
                If message <> "" Then
                    pageCommands.Add("popsuccessmessage", message)
                End If
                pageCommands.Add("refresh", "true")
            ' Toggles a plugin on or off. Without a plugid the plugin is treated as classic and
            ' found by hs3index. With a plugid, TifList is searched for a matching ID, and
            ' hs3index is used as a fallback if that search finds nothing.
            Case "change_plugin_state"
                Dim message As String = ""
                Dim _plug_id As String = parts("plugid")
                Dim _hs3index As String = parts("hs3index")
                Dim plug As Classes.clsPlugInfo = Nothing

                If StringIsNullOrEmpty(_plug_id) Then
                    ' this is a classic(V1) plugin
                    If StringIsNullOrEmpty(_hs3index) Then
                        pageCommands.Add("popwarningmessage", "Cannot find selected plugin, try a page refresh")
                        ' Exit Sub also skips the refresh at the end of this branch.
                        Exit Sub
                    End If

                    plug = gHSPI.TifList.GetByIndex(Convert.ToInt32(_hs3index))
                Else

                    For k As Integer = 0 To gHSPI.TifList.Count - 1
                        plug = gHSPI.TifList.GetByIndex(k)
                        If plug.ID = _plug_id Then Exit For
                        ' Resetting plug on every non-matching pass leaves it Nothing after the
                        ' loop when no ID matched, instead of holding the last entry examined.
                        plug = Nothing
                    Next
                End If

                If plug Is Nothing And Not StringIsNullOrEmpty(parts("hs3index")) Then
                    plug = gHSPI.TifList.GetByIndex(Convert.ToInt32(parts("hs3index")))
                End If

                If plug IsNot Nothing Then

                    ' When PluginIsLoadedRemotely reports the plugin as loaded, this branch only
                    ' shuts the plugin down and disconnects it; its load setting is not changed
                    ' here.
                    If PluginUtil.pluginSetting.PluginIsLoadedRemotely(plug) Then
                        Dim _pluginHolder As AbstractPluginHolder = PluginUtil.GetPluginHolderByID(plug.ID)

                        ' V3 plugin and loaded somewhere (HS4 or HS3)
                        Try
                            ' ShutdownComplete does not exist in v3, just perform the shutdown (and wait?)
                            ' trying to shutdown a plugin delivered as an exe is done in the derived class, the primitive may not always work
                            _pluginHolder.ShutdownIO()
                        Catch ex As Exception
                            ' A failed shutdown is only logged, so the disconnect below is still
                            ' attempted.
                            WriteMon("Warning", "Problem shutting down plugin Msg-A:" & plug.PluginName & ":" & ex.Message)
                        End Try

                        Try
                            ' ensure we disconnected
                            _pluginHolder.client.Disconnect()
                        Catch ex As Exception
                        End Try
                    Else
                        ' not active anywhere, just turn it on or off buy updating the config setting
                        If StringIsNullOrEmpty(_plug_id) Then
                            ' this is a classic(V1) plugin
                            If PluginUtil.pluginSetting.PluginSetToLoad(plug.PluginName, plug.InstanceName) Then
                                ' can't use SetPluginEnabled for a multi-instance plugin
                                PluginUtil.pluginSetting.RemovePlugin(plug.PluginName, plug.InstanceName)
                            Else
                                ' AccessLevel 1 is added directly. A level above 1 whose
                                ' registration status is REGISTERED_TRIAL first needs a license,
                                ' and the plugin is only added if CreatePluginLicense returns "".
                                ' Every other level is added directly.
                                If plug.AccessLevel = 1 Then
                                    Try
                                        PluginUtil.pluginSetting.AddPlugin(plug.PluginName, plug.InstanceName)
                                    Catch ex As Exception
                                        pageCommands.Add("popwarningmessage", ex.Message)
                                    End Try
                                Else
                                    ' "And" does not short-circuit, so GetRegistrationStatus is
                                    ' called even when AccessLevel is 1 or less.
                                    If plug.AccessLevel > 1 And clsRegister.GetRegistrationStatus(plug.PluginName, False, False, plug.HSOwned, plug.ID) = HomeSeerAPI.Enums.REGISTRATION_MODES.REGISTERED_TRIAL Then
                                        Dim message1 As String = clsRegister.CreatePluginLicense(plug.PluginName)
                                        If message1 = "" Then
                                            ' if unregistered registration trial is not expired create trial license
                                            Try
                                                PluginUtil.pluginSetting.AddPlugin(plug.PluginName, plug.InstanceName)
                                            Catch ex As Exception
                                                pageCommands.Add("popwarningmessage", ex.Message)
                                            End Try
                                        Else
                                            pageCommands.Add("popwarningmessage", "There was a problem obtaining a license for this plugin: " & message1)
                                        End If
                                    Else
                                        Try
                                            PluginUtil.pluginSetting.AddPlugin(plug.PluginName, plug.InstanceName)
                                        Catch ex As Exception
                                            pageCommands.Add("popwarningmessage", ex.Message)
                                        End Try
                                    End If
                                End If
                            End If
                            ' After any classic on/off attempt, the I/O plugins are re-initialised
                            ' and the ASP host assemblies are refreshed, even if AddPlugin failed
                            ' above.
                            gHSPI.InitIOPlugins(True, True)
                            ' make sure that the ASP host is available the next time "RunWebserver" is executed
                            gWebServer.UpdateASPHostAssemblies()
                        Else
                            Dim plugV2 As Scheduler.ModernPluginHolder = gHSPI.GetV2PluginByID(_plug_id)

                            ' The plugin is switched off when a modern holder exists for its ID,
                            ' or when it is set to load with an empty instance name. Otherwise it
                            ' is switched on. Any text returned by SetPluginState is shown.
                            If Not plugV2 Is Nothing OrElse (Not plug Is Nothing AndAlso PluginUtil.pluginSetting.PluginSetToLoad(plug.PluginName, "")) Then
                                message = UpdaterV2.SetPluginState(_plug_id, False)
                            Else
                                ' a V3 name. disabled and not active anywhere, update the config file
                                ' this could potentially, as long as registration is OK, start the plugin
                                message = UpdaterV2.SetPluginState(_plug_id, True)
                            End If

                            If message <> "" Then
                                pageCommands.Add("popmessage", message)
                            End If
                        End If
                    End If
                End If

                ' Every path that reaches this line requests a refresh, including the case where
                ' no plugin was found.
                pageCommands.Add("refresh", "true")

        End Select

    End Sub

    ''' <summary>
    ''' Handles posts from the recordings page. The "action" value selects deleting a clip, changing
    ''' the viewed date, or playing a clip.
    ''' </summary>
    Private Sub RecordingsPost(ByRef state As StateObject, ByVal querystring As String)

        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")
        Select Case action
            Case "delete_video"
                Try
                    ' Each delete has its own Try, so a missing .json or .jpg file, a missing file
                    ' parameter, or a name that CaptureFilePath rejects does not stop the other
                    ' deletes. For "clip1.mp4" the deletes target clip1.mp4, clip1.json and
                    ' clip1.jpg in the captures folder.
                    File.Delete(CaptureFilePath(parts("file")))
                Catch ex As Exception

                End Try
                Try
                    File.Delete(CaptureFilePath(parts("file").Replace(".mp4", ".json")))
                Catch ex As Exception

                End Try
                Try
                    File.Delete(CaptureFilePath(parts("file").Replace(".mp4", ".jpg")))
                Catch ex As Exception

                End Try

                ' The remembered video is cleared, and the recordings page is reopened for the
                ' date that was posted.
                functions._video_to_play = ""
                pageCommands.Add("newpage", "recordings.html?viewdate=" & parts("date"))
            Case "apply_date"
                Try
                    Dim _date As String = parts("date")
                    If Not StringIsNullOrEmpty(_date) Then
                        ' The page only navigates when a date was posted.
                        pageCommands.Add("newpage", "recordings.html?viewdate=" & _date)
                    End If
                Catch ex As Exception

                End Try
            Case "play"
                Dim video_file As String = parts("file")
                Dim _date As String = parts("date")
                ' The chosen file name is remembered in functions._video_to_play and shown in an
                ' iframe under /captures/. HtmlEncode turns quote characters into entities, so a
                ' quote in the name cannot end the single-quoted src attribute.
                functions._video_to_play = video_file
                divToUpdate.Add("video_to_play", "<iframe class='embed-responsive' src='/captures/" & HttpUtility.HtmlEncode(video_file) & "'></iframe>")
        End Select

    End Sub

    ''' <summary>
    ''' Resolves a file name against the html\captures folder under gExePath and throws
    ''' ArgumentException unless the result lies strictly inside that folder. Both paths go through
    ''' Path.GetFullPath, so ".." segments are collapsed before the comparison. "a\..\b.mp4"
    ''' resolves to captures\b.mp4 and passes, while "..\x.mp4" resolves outside the folder and
    ''' throws.
    ''' </summary>
    Private Function CaptureFilePath(ByVal file_name As String) As String
        Dim base_dir As String = Path.GetFullPath(FixPath(gExePath & "\html\captures\"))
        ' The base path is made to end with exactly one separator. Without it, a sibling folder
        ' such as "captures2" would also match the "captures" prefix.
        base_dir = base_dir.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim full_path As String = Path.GetFullPath(FixPath(gExePath & "\html\captures\" & file_name))
        ' When the separator is a backslash, the prefix check ignores case; otherwise the
        ' comparison is exact.
        Dim cmp As StringComparison = If(Path.DirectorySeparatorChar = "\"c, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
        ' The length check rejects a name that resolves to the folder itself, such as an empty
        ' name.
        If Not full_path.StartsWith(base_dir, cmp) OrElse full_path.Length = base_dir.Length Then
            Throw New ArgumentException("Invalid capture file name")
        End If
        Return full_path
    End Function

End Class
End Namespace
