Option Strict Off
Option Explicit On

Imports System.Web
Imports System.IO
Imports Scheduler
Imports HomeSeerAPI
Imports System.Text.RegularExpressions
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports System.Collections.Specialized
Imports HomeSeer.Web
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.Jui.Types
Imports HomeSeer.Jui.Views
Imports Scheduler.Web_UI_Util
Imports System.Web.UI
Imports Page = HomeSeer.Jui.Views.Page

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Local Utility Functions"
    ''' <summary>
    ''' Counts the users whose Rights bitmask shares at least one bit with rights_check, and returns
    ''' True only when exactly one user matches. For example, with rights_check = 4 and users
    ''' holding rights 5 and 2, only 5 matches (5 And 4 = 4), so the count is 1 and the result is
    ''' True. If the loop throws, Exit Try leaves the function without a Return, so it yields the
    ''' Boolean default, False.
    ''' </summary>
    Private Function CheckLastUserRights(ByVal rights_check As Integer) As Boolean
        Try
            Dim user_count As Integer
            For Each userEntry As DictionaryEntry In UserList
                Dim user As Users = userEntry.Value
                If (user.Rights And rights_check) <> 0 Then
                    user_count += 1
                End If
            Next
            If user_count = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Exit Try
        End Try
    End Function
#End Region


    ''' <summary>
    ''' Handles a JSON post from a plugin's settings page or device configuration page. Only the
    ''' changed views are sent to the plugin, each applied as a delta against the plugin's cached
    ''' original view. Every failure is written to the console and rethrown, so the caller receives
    ''' the exception.
    ''' </summary>
    Private Sub PluginPost(ByRef state As StateObject, ByVal querystring As String)
        Try
            Dim data = CType(JsonConvert.DeserializeObject(querystring, GetType(SettingsPostData)), SettingsPostData)
            ' The button id is lowercased so the Select below matches regardless of the casing the
            ' page sent.
            Dim commandToActOn = data.buttonId.ToLower()
            Select Case commandToActOn
                Case "save_plugin_settings"
                    Dim plugin = gHSPI.GetV2PluginByID(data.plugid)
                    Dim pluginAsIPlugin = DirectCast(plugin?.GetInterface(), IPlugin)
                    ' If no plugin is found for plugid, or it does not expose IPlugin, nothing is
                    ' saved and the sub returns silently.
                    If pluginAsIPlugin IsNot Nothing Then

                        ' This collection starts empty and receives only the pages that had
                        ' changes, so the plugin gets a partial settings set rather than a full
                        ' copy.
                        Dim updatedPluginSettings As New SettingsCollection

                        Dim changesByPageId As Dictionary(Of String, Page) = New Dictionary(Of String, Page)
                        For Each change As JuiViewChange In data.changes
                            ' A change whose PageId is not in the plugin's cache is skipped
                            ' without error, because it has no original view to diff against.
                            If (plugin.SettingsCollectionCache Is Nothing = False AndAlso plugin.SettingsCollectionCache.ContainsPageId(change.PageId)) Then
                                Dim originalView As AbstractView = plugin.SettingsCollectionCache(change.PageId).GetViewById(change.Id)
                                ' Each page is created once, the first time one of its changes is
                                ' seen. Later changes for the same PageId add to that existing
                                ' page instead of replacing it.
                                If (updatedPluginSettings.ContainsPageId(change.PageId) = False) Then
                                    updatedPluginSettings.Add(Page.Factory.CreateSettingPage(change.PageId, change.PageId))
                                End If
                                updatedPluginSettings(change.PageId).AddViewDelta(originalView, change.Value)
                            End If
                        Next

                        Dim updateResult As String = updatedPluginSettings.ToJsonString()
                        ' The plugin reports the outcome only as a Boolean, so a False result
                        ' becomes a generic exception that the outer Catch logs and rethrows.
                        Dim success As Boolean = pluginAsIPlugin.SaveJuiSettingsPages(updateResult)
                        If (success = False) Then
                            Throw New Exception("Save failed for unknown reason")
                        End If
                    End If
                    Exit Sub
                Case "save_device_config"
                    Dim devP As ModernPluginHolder = gHSPI.GetV2PluginByID(data.plugid)
                    Dim pluginAsIPlugin As IPlugin = DirectCast(devP?.GetInterface(), IPlugin)
                    ' Any() guards the index 0 read below, so an empty change list saves nothing.
                    If pluginAsIPlugin IsNot Nothing AndAlso data.changes.Any() Then
                        ' A single device configuration page is built, with its id taken from the
                        ' first change. Every change in the post is assumed to belong to that one
                        ' page.
                        Dim changesByPageId = data.changes(0).PageId
                        Dim DevicePage As Page = Page.Factory.CreateDeviceConfigPage(changesByPageId, $"{changesByPageId} changes")
                        For Each change As Web_UI_Util.JuiViewChange In data.changes
                            ' The cached original page is looked up by device reference, not by
                            ' PageId. Changes for a device with no cached page are dropped.
                            If (devP.DeviceConfigPageCache Is Nothing = False AndAlso devP.DeviceConfigPageCache.ContainsKey(data.devRef)) Then
                                Dim originalView As AbstractView = devP.DeviceConfigPageCache(data.devRef).GetViewById(change.Id)
                                DevicePage.AddViewDelta(originalView, change.Value)
                            End If
                        Next
                        Dim updateResult As String = DevicePage.ToJsonString()
                        ' The device reference goes with the JSON so the plugin knows which
                        ' device's configuration to update.
                        Dim success As Boolean = pluginAsIPlugin.SaveJuiDeviceConfigPage(updateResult, data.devRef)
                        If (success = False) Then
                            Throw New Exception("Save failed for unknown reason")
                        End If
                    End If
                    Exit Sub
                Case Else
                    ' An unknown buttonId ends up in the outer Catch, which logs it and rethrows
                    ' it.
                    Throw New Exception("Invalid action type or malformed data")
            End Select
        Catch ex As Exception
            System.Console.WriteLine("Error in PluginPost : " & ex.Message)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Dispatches the general setup form actions selected by the action query parameter. These
    ''' include energy database reset, update checks and installs, saving global settings, log
    ''' colour keywords and configuration file management. Results go back to the page as
    ''' pageCommands entries such as REFRESH, newpage or pop messages.
    ''' </summary>
    Private Sub SetupGeneral(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)

        Dim action As String = parts("action")

        ' This flag is set only when energy tracking goes from disabled to enabled during a save.
        ' It triggers a start of the energy subsystem.
        Dim TimeZoneChanged As Boolean

        Try
            Select Case action
                Case "delete_energy_db"
                    Try
                        ' The database file is removed first and the energy subsystem is then
                        ' restarted. A failure in either step is only logged, and no message is
                        ' shown to the user.
                        File.Delete(FixPath(gExePath & "\Data\Energy\Energy.hsd"))
                        StartUp_StartEnergy_Real()
                    Catch ex As Exception
                        WriteMon(ELogType.Error, "HomeSeer", "There was an error while attempting to reset the Energy database: " & ex.Message)
                    End Try
                Case "update_check"
                    Dim checkResults As String = ""
                    Dim updateAvailable As String = CheckUpdateAvailable(checkResults)
                    Console.WriteLine("updateavailable:" & updateAvailable)
                    ' An empty result from CheckUpdateAvailable means no update was found. The
                    ' page is refreshed in both cases.
                    If updateAvailable = "" Then
                        pageCommands.Add("popmessage", "Latest version is already installed")
                    End If
                    pageCommands.Add("REFRESH", "TRUE")
                Case "release_install"
                    Try
                        Dim updateResult As String = UpdateNow(False)
                        ' A non-empty result from UpdateNow is shown as a message. An empty result
                        ' sends the browser to the countdown page, which waits 120 seconds and
                        ' then loads devices.html.
                        If Not updateResult = "" Then
                            pageCommands.Add("popmessage", updateResult)
                        Else
                            pageCommands.Add("newpage", "countdown.html?timeout=120&hidesearch=true&targeturl=devices.html")
                        End If
                    Catch ex As Exception
                        WriteMon(ELogType.Error, "HomeSeer", "There was an error while installing the update: " & ex.Message)
                        pageCommands.Add("popwarningmessage", "Error installing update: " & ex.Message)
                    End Try
                Case "install_beta"
                    Try
                        ' This is the same flow as release_install, except that passing True to
                        ' UpdateNow selects the beta.
                        Dim updateResult As String = UpdateNow(True)
                        If Not updateResult = "" Then
                            pageCommands.Add("popmessage", updateResult)
                        Else
                            pageCommands.Add("newpage", "countdown.html?timeout=120&hidesearch=true&targeturl=devices.html")
                        End If
                    Catch ex As Exception
                        WriteMon(ELogType.Error, "HomeSeer", "There was an error while installing the beta: " & ex.Message)
                        pageCommands.Add("popwarningmessage", "Error installing beta: " & ex.Message)
                    End Try
                Case "save_settings"

                    ' Walks every submitted form field by index. Fields that checkIsVar does not
                    ' know as settings are ignored, apart from the time zone field.
                    For z As Integer = 0 To parts.Count - 1
                        Dim key As String = parts.GetKey(z)
                        Dim k1 As String = parts.Item(z).Trim()
                        If key = "select_time_zone" Then
                            ' The value must not be the "Choose" placeholder and must contain only
                            ' letters, digits, _, +, / and -. For example, "America/New_York"
                            ' passes, while a value containing a space or ; fails and is not
                            ' passed to the shell.
                            If Not k1 Is Nothing AndAlso k1.Contains("Choose") = False AndAlso Regex.IsMatch(k1, "^[A-Za-z0-9_+/-]+$") Then
                                Try
                                    RunLinuxCommand("sudo timedatectl set-timezone " & k1)
                                Catch ex As Exception
                                    WriteMon("Error", "Setting system timezone: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                                End Try
                            End If
                        End If
                        If checkIsVar(key) = True Then
                            ' A checked HTML checkbox submits "on", which is stored as "True".
                            If k1 = "on" Then k1 = "True"
                            If key = "gLocationSelection" OrElse key = "gLatitude" OrElse key = "gLongitude" Then
                                setVar("Settings", key, k1, True, "")
                                ' Sunrise and sunset are recalculated right after any location
                                ' field is stored, so they follow the new coordinates.
                                GetSunRiseSunSet()
                            ElseIf key = "gEnableEnergy" Then
                                ' Energy is started only on a False to True transition. Saving
                                ' True while energy is already on does not restart it.
                                If gEnableEnergy = False And k1 = "True" Then
                                    TimeZoneChanged = True
                                End If
                                setVar("Settings", key, k1, True, "")
                                If TimeZoneChanged = True Then
                                    StartUp_StartEnergy_Real()
                                End If
                            Else
                                setVar("Settings", key, k1, True, "")
                            End If
                        End If
                    Next

                    ' After saving, the code looks for a known geolocation whose coordinates equal
                    ' the stored ones. Each entry must split into exactly 4 comma-separated parts,
                    ' with longitude in part 2 and latitude in part 3.
                    Dim geos As List(Of String) = functions.geolocations()
                    Dim GeoString As String = ""
                    For Each geo As String In geos
                        Dim parts1() As String = geo.Split(","c)
                        If Not parts1 Is Nothing AndAlso parts1.Length = 4 Then
                            Dim sLon As String = parts1(2)
                            Dim sLat As String = parts1(3)
                            ' The coordinates are compared as strings, so a match needs the same
                            ' text form of gLongitude and gLatitude as in the list.
                            If sLon = gLongitude.ToString() And sLat = gLatitude.ToString() Then
                                GeoString = geo
                                Exit For
                            End If
                        End If
                    Next
                    ' If no known location matches, the selection is stored as manual entry so the
                    ' page shows the coordinates as user-entered.
                    If GeoString = "" Then
                        gLocationSelection = "(Manually enter Latitude and Longitude)"
                        setVar("Settings", "gLocationSelection", gLocationSelection, True, "")
                    Else

                    End If
                    pageCommands.Add("REFRESH", "TRUE")
                Case "remove_log_color"
                    Dim key As String = parts("key")
                    If Not StringIsNullOrEmpty(key) Then
                        ' Removes the keyword pair by its key and saves the list straight away. A
                        ' missing key does nothing and does not refresh the page.
                        gLogSystem.KeyPairs.Remove(key)
                        gLogSystem.SaveKeys()
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Case "add_log_color"
                    Dim filter = parts("log_color_keyword")
                    Dim style As String = parts("log_color_style")
                    Dim color As String = parts("log_color_color")
                    ' A keyword is required, together with at least one of a style or a colour.
                    If (StringIsNullOrEmpty(style) And StringIsNullOrEmpty(color)) Or StringIsNullOrEmpty(filter) Then
                        pageCommands.Add("popwarningmessage", "Missing input, keyword or style/color.")
                    Else
                        Dim keypair As New SyvoNia.clsLogging.ColorPair
                        ' A colour takes precedence over a style. A bare colour such as "ff0000"
                        ' is stored as "#ff0000".
                        If color = "" Then
                            keypair.ColorStyle = style
                        Else
                            keypair.ColorStyle = color
                            If Not keypair.ColorStyle.StartsWith("#") Then
                                keypair.ColorStyle = "#" & keypair.ColorStyle
                            End If
                        End If
                        keypair.Filter = filter
                        Dim s As String = ""
                        ' Keys are "K" plus a three-digit number. The search starts one past the
                        ' current count and moves up past keys that are taken. For example, with 3
                        ' pairs it tries K004 first, and if that is taken it tries K005.
                        Dim find As Integer = gLogSystem.KeyPairs.Count + 1
                        Do
                            If find > 50 Then
                                pageCommands.Add("popwarningmessage", "Could not add new keyword/color-style pair - only 50 are allowed.")
                                ' Above K050 the loop stops. Exit Select leaves the whole action,
                                ' so nothing is added and the page is not refreshed.
                                Exit Select
                            End If
                            s = "K" & Format(find, "000")
                            If gLogSystem.KeyPairs.ContainsKey(s) Then
                                find += 1
                            Else
                                Exit Do
                            End If
                        Loop
                        Try
                            gLogSystem.KeyPairs.Add(s, keypair)
                            gLogSystem.SaveKeys()
                        Catch ex As Exception
                            WriteMon("Error", "Exception adding new keyword/color-style pair: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                        End Try
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Case "new_config"
                    Dim newConfigFilename As String = parts("newconfigname")
                    If newConfigFilename Is Nothing = False Then
                        ' The name is normalised to a .json file. The "(Import)" marker is
                        ' stripped and ".hsd" is swapped, so "Home.hsd" becomes "Home.json" and
                        ' "Home" becomes "Home.json".
                        newConfigFilename = newConfigFilename.Replace("(Import)", "").Trim()
                        If newConfigFilename.ToLower().EndsWith(".hsd") = True Then newConfigFilename = Path.GetFileNameWithoutExtension(newConfigFilename) & ".json"
                        If newConfigFilename.EndsWith(".json") = False Then newConfigFilename &= ".json"
                        Dim dirpath As String = Path.GetDirectoryName(gConfigFilename)
                        Dim fullFilePath = FixPath(dirpath & "\" & newConfigFilename)
                        ' Both files and directories are checked, so an existing entry of either
                        ' kind with this name blocks creation.
                        If File.Exists(fullFilePath) Or Directory.Exists(fullFilePath) Then
                            pageCommands.Add("popwarningmessage", "New config file already exists, pick a different name")
                        Else
                            gConfigFilename = fullFilePath
                            ' True is passed to LoadConfig for a new configuration, while
                            ' switch_config passes False for an existing one.
                            HSDB.LoadConfig(gConfigFilename, True)
                            ' Only the file name is stored in the settings. The path is then
                            ' rebuilt under the Data folder.
                            setVar("Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), True, "")
                            gConfigFilename = FixPath(gExePath & "\Data\" & gConfigFilename)
                            pageCommands.Add("popsuccessmessage", "New configuration has been created")
                            pageCommands.Add("REFRESH", "TRUE")
                        End If
                    End If
                Case "rename_config"
                    Dim newname As String = parts("newname")
                    If newname Is Nothing = False Then
                        Try
                            Dim oldFile As String = Path.GetFileName(gConfigFilename)
                            ' The new path is built by swapping the current file name in the full
                            ' path for newname plus ".json". For example, "Home.json" with newname
                            ' "Cabin" becomes "Cabin.json".
                            Dim newFullPath As String = gConfigFilename.Replace(oldFile, newname & ".json")
                            Directory.Move(gConfigFilename, newFullPath)
                            gConfigFilename = newFullPath
                            ' The in-memory database is told the new folder name before the
                            ' setting is saved, so both point at the moved location.
                            HSDB.UpdateFolderName(Path.GetFileName(gConfigFilename))
                            setVar("Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), True, "")
                            pageCommands.Add("popsuccessmessage", "Configuration has been renamed")
                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Error with rename: " & ex.Message)
                        End Try
                        ' The refresh is queued whether or not the rename succeeded, so the page
                        ' always reloads after a rename attempt.
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Case "switch_config"
                    Dim NewName As String = parts("file")
                    If NewName Is Nothing = False Then
                        NewName = NewName.Replace("(Import)", "").Trim()
                        ' The file name is resolved under the Data folder. A name that does not
                        ' exist there does nothing and does not refresh the page.
                        Dim NewConfigFile As String = FixPath(gExePath & "\Data\" & NewName)
                        If File.Exists(NewConfigFile) Or Directory.Exists(NewConfigFile) Then
                            gConfigFilename = NewConfigFile
                            HSDB.LoadConfig(gConfigFilename, False)
                            setVar("Settings", "gConfigFilename", Path.GetFileName(gConfigFilename), True, "")
                            gConfigFilename = FixPath(gExePath & "\Data\" & gConfigFilename)
                            pageCommands.Add("popsuccessmessage", "Configuration has been changed")
                            pageCommands.Add("REFRESH", "TRUE")
                        End If
                    End If
                Case "cancel"
                    pageCommands.Add("REFRESH", "TRUE")
            End Select
        Catch ex As Exception
            ' Any exception not handled inside a case is logged and shown to the user as a
            ' warning.
            WriteMon(ELogType.Error, "HomeSeer", "There was an error while saving settings: " & ex.Message)
            pageCommands.Add("popwarningmessage", "Error saving settings: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Handles category actions from the setup page: renaming, entering edit mode, setting an
    ''' image, deleting and adding. Categories are addressed by GUID, except when adding, which uses
    ''' a name. Exceptions are swallowed with no log or message.
    ''' </summary>
    Private Sub SetupCategories(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)
        Dim action As String = parts("action")

        Try
            Select Case action
                Case "save_category_name"
                    Try
                        ' If category_name is absent, calling Trim on Nothing throws. The empty
                        ' Catch then swallows it, and no redirect is queued.
                        Dim name As String = parts("category_name").Trim
                        If Not StringIsNullOrEmpty(name) Then
                            gCategories.RenameCategoryUsingGUID(name, parts("guid"))
                        End If
                        ' The page reloads as setup.html with no edit parameter, which leaves edit
                        ' mode.
                        Me.pageCommands.Add("newpage", "setup.html")
                    Catch ex As Exception
                    End Try
                Case "edit_category_name"
                    Try
                        ' The GUID is added to the query string so setup.html opens that category
                        ' in edit mode.
                        Me.pageCommands.Add("newpage", "setup.html?edit=" & parts("guid"))
                    Catch ex As Exception
                    End Try
                Case "set_image"
                    Dim guid As String = parts("guid")
                    Dim image As String = parts("image")
                    ' In VB a missing parameter (Nothing) compares equal to "", so an absent guid
                    ' or image skips the call.
                    If guid <> "" And image <> "" Then
                        gCategories.SetImageForCategoryByGUID(image, guid)
                        Me.pageCommands.Add("REFRESH", "TRUE")
                    End If
                Case "delete_category"
                    Dim guid As String = parts("guid")
                    If guid <> "" Then
                        gCategories.DeleteCategoryUsingGUID(guid)
                        Me.pageCommands.Add("REFRESH", "TRUE")
                    End If
                Case "add_category"
                    Dim name As String = parts("name")
                    Dim error_adding As Boolean = False

                    If Not name Is Nothing AndAlso Not name.Trim() = "" Then
                        ' A duplicate name is rejected before the add is attempted. An empty
                        ' return from AddCategoryByName is then treated as failure.
                        If gCategories.GetCategoryByName(name) Is Nothing Then
                            ' New categories start with the folder.svg image until set_image
                            ' changes it.
                            If gCategories.AddCategoryByName(name, "folder.svg") = "" Then
                                Me.pageCommands.Add("popwarningmessage", "Error adding category, does it exist?")
                            Else
                                Me.pageCommands.Add("REFRESH", "TRUE")
                            End If
                        Else
                            Me.pageCommands.Add("popwarningmessage", "Error adding category, it already exists, pick a different name")
                        End If
                    Else
                        Me.pageCommands.Add("popwarningmessage", "Category name cannot be blank")
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
