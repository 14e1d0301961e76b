' Handles form posts from the plugin shop page and the first-run settings wizard. Each post
' handler parses its query string into name/value pairs and branches on the "action" value. It
' reports results to the browser only by adding entries to pageCommands: refresh, popup messages,
' a new page, or a wizard step in "data". Plugin installs follow a fixed order: stop the running
' plugin, download and install, rediscover plugins, then restart the stopped one. The wizard saves
' location, flags and title, and can copy a sample database. AddMyHSUserToHS adds a user whose
' rights depend on whether a local user already exists.
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler
Imports HomeSeer.PluginSdk.Logging

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault : Inherits PageBuilderAndMenu.clsPageBuilder

#Region "shop page"


	''' <summary>
	''' An unknown or missing action matches no Case, so no page command is added and the page is
	''' left as it is.
	''' </summary>
	Private Sub ShopPost(ByRef state As StateObject, ByVal querystring As String)

		Dim parts As Collections.Specialized.NameValueCollection = Nothing
		parts = System.Web.HttpUtility.ParseQueryString(querystring)

		Dim action As String = parts("action")
		Select Case action

			Case "show_beta_plugins"
				Try
					If parts("id") = "showbetaplugins" Then
						' Convert.ToBoolean throws on anything but "True"/"False" (any case); the
						' empty Catch then skips both the save and the refresh.
						gShowBetaPlugins = Convert.ToBoolean(parts("value"))
						SyvoNia.Global_Utils.SaveConfigSetting("HomeSeer", "Settings", "gShowBetaPlugins", parts("value"), False, "")
					End If

					Me.pageCommands.Add("refresh", "true")

				Catch ex As Exception

				End Try

			Case "sync_packages"
				' TimeSpan(0,1,0,0,0) is one hour, so the recorded last download time becomes an
				' hour old.
				functions.last_updater_download_time = DateTime.Now.Subtract(New TimeSpan(0, 1, 0, 0, 0))
				Me.pageCommands.Add("refresh", "true")
				Exit Select

			Case "plug_remove"
				Dim id As String = parts("plugid")
				Dim ver As String = parts("version")
				Dim package_name As String = parts("package_name")

				' Either a plugin id or a package name is enough; when both are empty no message
				' or refresh is sent.
				If id <> "" Or package_name <> "" Then
					' The second lookup, with the last argument True, is tried only when the first
					' one returns Nothing.
					Dim p As Classes.clsPlugInfo = gHSPI.GetCLSPlugin(id, ver, package_name, False)
					If p Is Nothing Then
						p = gHSPI.GetCLSPlugin(id, ver, package_name, True)
					End If

					If p IsNot Nothing Then
						' The plugin state is set off and the plugin is shut down before
						' uninstalling it; the download time is then aged as in sync_packages.
						UpdaterV2.SetPluginState(p.ID, False)
						gHSPI.ShutdownPluginAndDisable(p.PluginName, p.InstanceName)
						gHSPI.UninstallPlugin(p)
						functions.last_updater_download_time = DateTime.Now.Subtract(New TimeSpan(0, 1, 0, 0, 0))
						Me.pageCommands.Add("popsuccessmessage", "Plugin removed successfully")
						Me.pageCommands.Add("refresh", "true")

					Else
						Me.pageCommands.Add("popwarningmessage", "Plugin cannot be removed, not found")
						Me.pageCommands.Add("refresh", "true")
					End If

				End If

			Case "plug_install"
				Dim plug_id As String = parts("plugid")
				Dim hs3_id As String = parts("hs3ulinekey")
				Dim required_version As String = parts("version")
				Dim re_init As Boolean
				Dim alert As String
				' A plugid takes precedence: hs3ulinekey is only looked at when plugid is empty.
				If plug_id <> "" Then
					' pi may be Nothing; re_init is then never set, so the re-initialises below
					' only run with a found plugin.
					Dim pi As Classes.clsPlugInfo = gHSPI.GetCLSPlugin(plug_id)

					' stop running plug-in if it is running
					If pi IsNot Nothing AndAlso gHSPI.PluginIsLoaded(pi.PluginName, pi.InstanceName) Then
						WriteMon(ELogType.Info, "HomeSeer Updater", "Plugin is loaded, unloading before updating.")
						gHSPI.ShutdownPluginAndDisable(pi.PluginName, pi.InstanceName)
						re_init = True
					End If
					' An empty return means success; any other string is shown to the user as the
					' failure message.
					alert = UpdaterV2.DownloadAndInstall(plug_id, required_version)
					If alert <> "" Then
						If re_init Then
							' the plugin stopped for the failed update starts again; the shutdown dropped it from the plugins found
							gHSPI.FindInterfaces(True)
							gHSPI.InitSingleIOPlugin(pi.PluginName, pi.InstanceName)
						End If
						Me.pageCommands.Add("popmessage", alert)
						Me.pageCommands.Add("REFRESH", "TRUE")
					Else
						If re_init Then
							WriteMon(ELogType.Info, "HomeSeer Updater", "Re-initializing plugin after update.")
							gHSPI.InitSingleIOPlugin(pi.PluginName, pi.InstanceName)
						End If
						Me.pageCommands.Add("popsuccessmessage", "Plugin installed successfully")
						Me.pageCommands.Add("newpage", "plugins.html")
					End If
				ElseIf hs3_id <> "" Then

					Dim plugin_running_name As String
					Dim re_run As Boolean
					Try
						' This flag stays True for the whole HS3 install and is cleared on every
						' way out: the early Exit Sub, the normal end and the Catch.
						gHSPI.InitializingPlugins = True
						Dim hs3updateline As Web_UI_Util.clsUpdaterLine = Nothing
						' When this lookup yields Nothing, the code skips to clearing the flag
						' without adding any page command.
						hs3updateline = WebUIInterfaces.colUpdaterLines(hs3_id)
						If hs3updateline IsNot Nothing Then

							' The running plugin is detected by its EXE file name and then found
							' by that same name so it can be shut down.
							If SyvoNia.Global_Utils.IsEXERunning(hs3updateline.filename) Then

								WriteMon(ELogType.Info, "HomeSeer Updater", "Plugin is loaded, unloading before updating.")
								Dim pi As Classes.clsPlugInfo = Nothing
								pi = gHSPI.GetCLSPluginByEXEName(hs3updateline.filename)
								If pi Is Nothing Then
									Me.pageCommands.Add("popwarningmessage", "Error installing plugin, an existing version is running but it cannot be found to shut it down.")
									gHSPI.InitializingPlugins = False
									Exit Sub
								End If
								plugin_running_name = pi.PluginName
								gHSPI.ShutdownPluginAndDisable(plugin_running_name, "")
								re_run = True

							End If

							' Install is two steps: the raw updater line is downloaded first, and
							' only a successful download is passed to UpdateSingleComponent.
							If UpdaterUtils.DownloadUpdate(hs3updateline.RawLine) Then
								If UpdaterUtils.UpdateSingleComponent(hs3updateline.RawLine) = False Then
									Me.pageCommands.Add("popwarningmessage", "Error installing plugin, check log for messages")
									Me.pageCommands.Add("REFRESH", "TRUE")
									' the shutdown dropped the stopped plugin from the plugins found
									gHSPI.FindInterfaces(True)
								Else
									gHSPI.FindInterfaces(True)
									Me.pageCommands.Add("popsuccessmessage", "Plugin installed successfully")
									Me.pageCommands.Add("newpage", "plugins.html")

									Dim def_json_settings As New Newtonsoft.Json.JsonSerializerSettings
									' With TypeNameHandling.Auto, Json.NET writes a type name
									' wherever an object's runtime type differs from its declared
									' type, so derived values such as uline keep their type when
									' read back.
									def_json_settings.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Auto

									' add definition here, needed for updater
									Dim upd_def As New UpdaterV2.clsUpdaterItem
									upd_def.config_version = "3"
									upd_def.PackageName = hs3updateline.LineSource(0)
									upd_def.EXEFile = hs3updateline.filename
									upd_def.uline = hs3updateline
									' The match ignores case and surrounding spaces, e.g. a header
									' " Beta Plugins " gives the Beta tag.
									If hs3updateline.SubCatHeader.Trim.ToLower.Contains("beta") Then
										upd_def.Tags.Add("Beta")
									End If

									Dim json_def_str As String = Newtonsoft.Json.JsonConvert.SerializeObject(upd_def, def_json_settings)
									' The definition file takes the EXE name plus ".json", e.g.
									' "HSPI_Foo.exe" gives "HSPI_Foo.exe.json" next to the
									' program.
									IO.File.WriteAllText(FixPath(Scheduler.Global_Vars2.gExePath & "\" & upd_def.EXEFile & ".json"), json_def_str)


								End If
								' This runs after both install outcomes; each of those branches
								' has already called FindInterfaces before this restart.
								If re_run = True Then
									WriteMon(ELogType.Info, "HomeSeer Updater", "Re-initializing plugin after update.")
									gHSPI.InitSingleIOPlugin(plugin_running_name, "")
								End If
							Else
								If re_run Then
									' the plugin stopped for the failed update starts again; the shutdown dropped it from the plugins found
									gHSPI.FindInterfaces(True)
									gHSPI.InitSingleIOPlugin(plugin_running_name, "")
								End If
								Me.pageCommands.Add("popwarningmessage", "Error downloading, plugin check log for messages")
								Me.pageCommands.Add("REFRESH", "TRUE")
							End If
						End If

						gHSPI.InitializingPlugins = False
					Catch ex As Exception
						' plugin_running_name is only assigned on the path that sets re_run, so
						' the restart here always has a name.
						If re_run Then
							gHSPI.FindInterfaces(True)
							gHSPI.InitSingleIOPlugin(plugin_running_name, "")
						End If
						Me.pageCommands.Add("popwarningmessage", "Error installing plugin: " & ex.Message)
						gHSPI.InitializingPlugins = False
					End Try

				Else
					Me.pageCommands.Add("popwarningmessage", "Error installing plugin, check log for messages")
					Me.pageCommands.Add("REFRESH", "TRUE")
				End If


			Case "select_search"
				Dim search As String = parts("search")
				' A missing search parameter keeps the previous filter, while an empty value
				' clears it.
				If Not search Is Nothing Then
					functions.selected_plugin_search = search
				End If
				Me.pageCommands.Add("REFRESH", "TRUE")

			Case "clear_search"
				Try
					functions.selected_plugin_search = ""
					Me.pageCommands.Add("REFRESH", "TRUE")
				Catch ex As Exception

				End Try

		End Select

	End Sub
#End Region

#Region "settings wizard"
	''' <summary>
	''' Returns USER_ADD_FAIL for an empty user or password and for any exception, and USER_EXISTS
	''' when the user exists and overwrite is False. The new user gets Rights 6 when GetLocalUser
	''' returns "" and Rights 2 otherwise, in both the add and the overwrite branch.
	''' </summary>
	Private Function AddMyHSUserToHS(ByVal user As String, ByVal pass As String, ByVal overwrite As Boolean) As UserAddError

		Try
			Dim existing_user = GetLocalUser()
			If user <> "" And pass <> "" Then
				' check if user exists
				If Not CheckUserExists(user, pass) Then
					Dim o As New Users
					o.username = user
					o.password = pass

					' check if already a local user exist that is admin, if not make this user admin
					If existing_user = "" Then
						o.Rights = 6
					Else
						o.Rights = 2

					End If

					AddUser(o)
					SaveUsers()

					Return UserAddError.USER_ADD_OK
				Else
					If overwrite = True Then
						' user exists, but we are asked to overwrite the user
						Try
							' Any error from the removal is ignored, so the replacement user is
							' still added and saved.
							UserList.Remove(user)
						Catch ex As Exception

						End Try

						Dim o As New Users
						o.username = user
						o.password = pass

						' check if already a local user exist that is admin, if not make this user admin
						If existing_user = "" Then
							o.Rights = 6
						Else
							o.Rights = 2

						End If

						AddUser(o)
						SaveUsers()

						Return UserAddError.USER_ADD_OK
					Else
						Return UserAddError.USER_EXISTS
					End If
				End If
			Else
				Return UserAddError.USER_ADD_FAIL  ' no user added to HS users list
			End If
		Catch ex As Exception
			Return UserAddError.USER_ADD_FAIL
		End Try


	End Function

	''' <summary>
	''' Only the "settings" action is handled. A missing or "-1" location sends the wizard back to
	''' step1 before anything is saved. Success moves it to step2.
	''' </summary>
	Private Sub WizardSettingsPost(ByRef state As StateObject, ByVal querystring As String)
		Dim parts As Collections.Specialized.NameValueCollection = Nothing
		parts = System.Web.HttpUtility.ParseQueryString(querystring)

		Dim action As String = parts("action")
		Select Case action

			Case "settings"
				Dim gNoPW192 As String = parts("gNoPW192")
				Dim temp_scale As String = parts("temp_scale")
				Dim location As String = parts("selectlocation")
				Dim system_name As String = parts("systemname")
				Dim install_sample As Boolean = Convert.ToBoolean(parts("install_sample"))

				' set settings

				Try
					If Not StringIsNullOrEmpty(location) AndAlso location <> "-1" Then
						' The location is comma-separated, with longitude at index 2 and latitude
						' at index 3; e.g. "a,b,-73.9,40.7" gives "-73.9" and "40.7". With fewer
						' fields the inner Catch drops the error, so the sun times are not
						' recalculated.
						Dim parts2 As String() = location.Split(",")
						Try
							gLongitude = parts2(2)
							gLatitude = parts2(3)
							GetSunRiseSunSet()
						Catch ex As Exception

						End Try

					Else
						Me.pageCommands.Add("popwarningmessage", "Please select a location from the list")
						Me.pageCommands.Add("data", "step1")

						Exit Sub

					End If

					' Only the exact strings "True" or "False" change the setting; any other value
					' leaves the stored one as it is.
					If Not StringIsNullOrEmpty(parts("gNoPW192")) AndAlso parts("gNoPW192") = "True" Then
						Global_Vars.gNoPW192 = True
						setVar("Settings", "gNoPW192", True, True, "")
					ElseIf Not StringIsNullOrEmpty(parts("gNoPW192")) AndAlso parts("gNoPW192") = "False" Then
						Global_Vars.gNoPW192 = False
						setVar("Settings", "gNoPW192", False, True, "")
					End If

					' The same rule as gNoPW192: exact "True" or "False" only.
					If Not StringIsNullOrEmpty(parts("temp_scale")) AndAlso parts("temp_scale") = "True" Then
						gGlobalTempScaleF = True
						setVar("Settings", "gGlobalTempScaleF", True, True, "")
					ElseIf Not StringIsNullOrEmpty(parts("temp_scale")) AndAlso parts("temp_scale") = "False" Then
						gGlobalTempScaleF = False
						setVar("Settings", "gGlobalTempScaleF", False, True, "")
					End If

					If Not StringIsNullOrEmpty(system_name) Then
						gWebPageTitle = system_name
						setVar("Settings", "gWebPageTitle", system_name, True, "")
					End If

					' The first-startup flag is cleared before the sample data step, so a failed
					' sample install does not restore it.
					setVar("Settings", "gFirstTimeStartup", False, True, "")

					If install_sample = True Then
						' install the sample database if we can
						Dim sample_path As String = FixPath(Scheduler.Global_Vars2.gExePath & "\Data\HS4DataSample.json")
						Dim target_path As String = FixPath(Scheduler.Global_Vars2.gExePath & "\Data\HS4Data.json")

						Dim have_failure As Boolean
						' The target is treated as a directory. The sample is copied only when
						' that directory is missing, or when it exists without devices.json.
						If IO.Directory.Exists(target_path) = False Or (IO.Directory.Exists(target_path) = True And IO.File.Exists(FixPath(target_path & "/devices.json")) = False) Then

							Try
								HomeSeerUtil.Util.Utils.CopyDirectory(sample_path, target_path, False)
								' After the copy, the configuration is reloaded so the copied data
								' is used without a restart.
								HSDB.LoadConfig(gConfigFilename, True)
							Catch ex As Exception
								have_failure = True
							End Try

						Else
							have_failure = True
						End If

						' The same warning is shown both when existing data blocked the copy and
						' when the copy or reload threw.
						If have_failure Then
							Me.pageCommands.Add("popwarningmessage", "The sample data could not be loaded because the HS4Data configuration contains a valid configuration. You can load the sample data manually by switching to the HS4DataSample in setup.")
						End If

					End If

					Me.pageCommands.Add("data", "step2")

				Catch ex As Exception

					' Any other error sends the wizard back to step1, even though settings saved
					' before the error stay saved.
					Me.pageCommands.Add("popwarningmessage", "An error occurred please try again: " & ex.Message)
					Me.pageCommands.Add("data", "step1")

				End Try

		End Select

	End Sub

#End Region

End Class
End Namespace
