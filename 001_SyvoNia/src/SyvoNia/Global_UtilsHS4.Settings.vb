' Supplies the values that the setup and recordings pages render, mostly as strings or lists
' shaped for HTML such as "checked", "true"/"false" or small markup fragments. The recording
' helpers scan the capture folder for JSON descriptors and count a descriptor only when its video
' file still exists. recordings_list also deletes expired captures and, when given a day, stores
' the newest match and the filtered list in shared state for playback. Other helpers read user
' rights, log colours, settings, location files and configuration files. The plugin helpers
' forward calls to plugins looked up by ID. Almost every helper swallows errors and returns an
' empty or default value instead of throwing.
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports Scheduler
Imports System.IO.Compression
Imports System.Web
Imports System.Linq
Imports HomeSeerAPI
Imports Scheduler.Classes
Imports System.Security.Cryptography
Imports HomeSeer.Jui.Types
Imports System.Web.Script.Serialization
Imports System.Text
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports Scriban
Imports Scriban.Runtime


Imports System.Net.Http

Namespace SyvoNia
Partial Module Global_UtilsHS4


    Partial Public NotInheritable Class functions


        ''' <summary>
        ''' Builds a list of the days that have at least one recording, as "[year,month-1,day]"
        ''' triples, so month indexing starts at zero. Example: a capture started 5 March 2024 gives
        ''' "[2024,2,5]". Output looks like "disable: [true,[2024,2,5],...]", and "disable: []" if
        ''' the scan itself fails.
        ''' </summary>
        Public Shared Function available_recordings_dates() As String

            Try

                Dim r1 As New Dictionary(Of String, String)

                Dim json As String

                ' Each JSON file describes one capture; the video it names is resolved against
                ' this same folder.
                Dim file_list As IEnumerable(Of String) = System.IO.Directory.EnumerateFiles(FixPath(gExePath & "\html\captures"), "*.json")

                Dim settings As New JsonSerializerSettings
                ' Type names are ignored so the descriptor JSON cannot choose which .NET type gets
                ' built; missing and default-valued members keep the FileDesc defaults.
                settings.TypeNameHandling = TypeNameHandling.None
                settings.NullValueHandling = NullValueHandling.Ignore
                settings.DefaultValueHandling = DefaultValueHandling.Ignore

                Dim desc As VELBEVAN.FoscamFinder.FileDesc

                ' A file that fails to read or parse is skipped by the inner Try, so one bad
                ' descriptor does not hide the other dates.
                For Each v As String In file_list

                    Try

                        json = System.IO.File.ReadAllText(v)

                        desc = Newtonsoft.Json.JsonConvert.DeserializeObject(Of VELBEVAN.FoscamFinder.FileDesc)(json, settings)

                        ' Descriptors whose video has already been removed add no date, so the
                        ' page does not offer days with nothing to play.
                        If System.IO.File.Exists(FixPath(gExePath & "\html\captures\" & desc.Filename)) Then

                            Try

                                ' "available_recordings_dates": "[ [2021, 0, 03], [2022, 0, 04], [2023, 0, 04],
                                ' [2024, 0, 06], [2025, 0, 06], [2026, 0, 06], [2027, 0, 07],
                                ' [2028, 0, 08], [2029, 0, 08], [2030, 0, 08], [2031, 0, 10],
                                ' [2032, 0, 10], [2033, 0, 10], [2034, 0, 11], [2035, 0, 12] ]",

                                Dim item As String = "[" & desc.StartTime.Year.ToString & "," & desc.StartTime.Month - 1.ToString & "," & desc.StartTime.Day.ToString & "]"

                                ' The dictionary serves only as a set: several captures on the
                                ' same day yield one entry, and the keys keep insertion order for
                                ' the join below.
                                If r1.ContainsKey(item) = False Then
                                    r1.Add(item, item)
                                End If

                            Catch ex As Exception

                            End Try

                        End If



                    Catch ex As Exception

                    End Try

                Next

                ' The triples are joined with commas after the leading true; with no recordings
                ' the result is "disable: [true,]".
                Dim disableString As String = "disable: [true," & String.Join(",", r1.Select(Function(x) x.Key).ToArray()) & "]"

                Return disableString

            Catch ex As Exception

                Return "disable: []"

            End Try


        End Function

        ''' <summary>
        ''' Returns capture descriptors, newest first. A Nothing day returns every capture that has
        ''' a video file. Any other value is parsed as a date, and a value that does not parse falls
        ''' back to today. Example: "2024-03-05" keeps only captures whose StartTime falls on that
        ''' calendar day. It returns Nothing if the capture folder cannot be listed.
        ''' </summary>
        Public Shared Function recordings_list(ByVal sday As String) As List(Of VELBEVAN.FoscamFinder.FileDesc)

            Try

                Dim r1 As New List(Of VELBEVAN.FoscamFinder.FileDesc)

                Dim json As String

                Dim file_list As IEnumerable(Of String) = System.IO.Directory.EnumerateFiles(FixPath(gExePath & "\html\captures"), "*.json")

                Dim settings As New JsonSerializerSettings
                settings.TypeNameHandling = TypeNameHandling.None
                settings.NullValueHandling = NullValueHandling.Ignore
                settings.DefaultValueHandling = DefaultValueHandling.Ignore

                Dim desc As VELBEVAN.FoscamFinder.FileDesc

                Dim valid_date As Date

                ' This fallback only matters when sday is not Nothing, because the Nothing case
                ' below ignores valid_date.
                If Date.TryParse(sday, valid_date) = False Then
                    valid_date = Date.Now
                End If

                For Each v As String In file_list

                    Try

                        json = System.IO.File.ReadAllText(v)

                        desc = Newtonsoft.Json.JsonConvert.DeserializeObject(Of VELBEVAN.FoscamFinder.FileDesc)(json, settings)

                        Dim video_file As String = FixPath(gExePath & "\html\captures\" & desc.Filename)

                        If System.IO.File.Exists(video_file) Then

                            Dim days_old As Integer = CInt(Date.Now.Subtract(desc.StartTime).TotalDays())

                            ' Retention check runs before filtering, so merely listing recordings
                            ' prunes anything older than gMaxDaysToKeepRecordings days. Example:
                            ' with a limit of 7, a capture started 7.5 days ago is deleted here.
                            If Date.Now.Subtract(desc.StartTime).TotalDays() > gMaxDaysToKeepRecordings Then
                                Try
                                    ' Each of the three deletes has its own Try, so a locked video
                                    ' does not stop the sidecar JSON and thumbnail from being
                                    ' removed.
                                    System.IO.File.Delete(video_file)
                                Catch ex As Exception

                                End Try
                                Try
                                    ' The sidecar and thumbnail paths are derived by swapping the
                                    ' ".mp4" extension on the video path.
                                    System.IO.File.Delete(video_file.Replace(".mp4", ".json"))
                                Catch ex As Exception

                                End Try
                                Try
                                    System.IO.File.Delete(video_file.Replace(".mp4", ".jpg"))
                                Catch ex As Exception

                                End Try
                                ' Deleted captures never reach the result list.
                                Continue For
                            End If

                            ' Nothing means no filter, which is different from an unparsable day:
                            ' that case still filters, using today.
                            If sday Is Nothing Then

                                r1.Add(desc)

                            Else

                                ' filter here

                                If desc.StartTime.Year = valid_date.Year And
                                    desc.StartTime.Month = valid_date.Month And
                                    desc.StartTime.Day = valid_date.Day Then

                                    r1.Add(desc)

                                End If

                            End If


                        End If

                    Catch ex As Exception

                    End Try

                Next

                ' Descending StartTime puts the most recent capture at index 0, which the playback
                ' selection below relies on.
                Dim r As List(Of VELBEVAN.FoscamFinder.FileDesc) = r1.OrderByDescending(Function(e) e.StartTime).ToList

                ' Only a day-specific request changes the shared playback state; the unfiltered
                ' call leaves _video_to_play and recordings untouched.
                If sday IsNot Nothing Then
                    Try
                        If r.Count > 0 Then
                            ' The newest capture of the chosen day becomes the default video to
                            ' play.
                            _video_to_play = r(0).Filename
                            recordings = r
                        Else
                            ' An empty day clears the selection rather than keeping a video from
                            ' another day.
                            _video_to_play = ""
                            recordings = New List(Of VELBEVAN.FoscamFinder.FileDesc)
                        End If
                    Catch ex As Exception
                        _video_to_play = ""
                        recordings = New List(Of VELBEVAN.FoscamFinder.FileDesc)
                    End Try

                End If


                Return r

            Catch ex As Exception

            End Try

            Return Nothing

        End Function

        ''' <summary>
        ''' Returns "checked" when the user name appears in the device's pipe-separated HSUserAccess
        ''' list, compared case-insensitively. Example: "Admin|Guest" with user "guest" gives
        ''' "checked". A non-numeric ref throws inside Convert.ToInt32 and ends as "".
        ''' </summary>
        Public Shared Function user_has_access(ref As String, user As String) As String

            Try

                Dim d As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))

                If d IsNot Nothing Then
                    ' An empty access string splits into one empty item, which only matches an
                    ' empty user name.
                    Dim plist As String() = d.HSUserAccess.Split("|"c)
                    For Each item In plist
                        If item.ToLower = user.ToLower Then
                            Return "checked"
                        End If
                    Next
                End If

            Catch ex As Exception

            End Try

            Return ""

        End Function

        ''' <summary>
        ''' Display variant of user_has_access. It also grants access when the list contains "any",
        ''' and it grants every device when CheckUserAccess(2) passes for the current caller,
        ''' whatever the user argument is.
        ''' </summary>
        Public Shared Function user_has_access_for_display(ref As String, user As String) As String

            Try

                'Admin users get access to everything for troubleshooting
                If CheckUserAccess(2) = True Then
                    Return "checked"
                End If

                Dim d As DeviceClass = GetDeviceByRef(Convert.ToInt32(ref))

                If d IsNot Nothing Then
                    Dim plist As String() = d.HSUserAccess.Split("|"c)
                    For Each item In plist
                        ' Example: "Any" lowercases to "any", so a device shared with everyone is
                        ' shown to every user.
                        If item.ToLower = user.ToLower Or item.ToLower = "any" Then
                            Return "checked"
                        End If
                    Next
                End If

            Catch ex As Exception

            End Try

            Return ""

        End Function


        ''' <summary>
        ''' Turns each stored user into a clsuser by testing individual bits of the rights and
        ''' page_access masks. Each flag is only ever set to True, so unset bits keep the clsuser
        ''' defaults.
        ''' </summary>
        Public Shared Function users_list() As List(Of clsuser)

            Dim r As New List(Of clsuser)

            Dim i As Integer

            Try

                Dim UserEN As IDictionaryEnumerator = UserList.GetEnumerator

                Do While UserEN.MoveNext()
                    Dim DE As DictionaryEntry = CType(UserEN.Current, DictionaryEntry)
                    Dim u As New clsuser
                    Dim user As Users = CType(DE.Value, Users)

                    ' Null entries are skipped before i is incremented, so index counts only the
                    ' users actually returned, starting at 0.
                    If user Is Nothing Then
                        Continue Do
                    End If

                    ' A user may carry several role bits at once, so more than one of isguest,
                    ' isnormal and isadmin can be true.
                    If (user.Rights And USER_RIGHTS_GUEST) > 0 Then u.isguest = True
                    If (user.Rights And USER_RIGHTS_NORMAL) > 0 Then u.isnormal = True
                    If (user.Rights And USER_RIGHTS_ADMIN) > 0 Then u.isadmin = True
                    If (user.Rights And USER_RIGHTS_LOCAL) <> 0 Then u.use_local = True
                    u.name = user.username
                    If (user.page_access And VIEW_EVENTS_PAGE) <> 0 Then u.event_access = True
                    If (user.page_access And VIEW_COUNTERS_PAGE) <> 0 Then u.counters_access = True
                    If (user.page_access And VIEW_LOG_PAGE) <> 0 Then u.log_access = True
                    If (user.page_access And VIEW_CAMERAS_PAGE) <> 0 Then u.camera_access = True
                    If (user.page_access And VIEW_DEVICE_PAGE_CONTROL) <> 0 Then u.device_control = True
                    If (user.page_access And VIEW_PLUGINMANAGEMENT_PAGE) <> 0 Then u.plugin_management = True
                    u.index = i

                    r.Add(u)

                    i += 1

                Loop


            Catch ex As Exception

            End Try

            Return r

        End Function

        ''' <summary>
        ''' Exposes CheckUserAccess with an explicit user, unlike the admin check above, which
        ''' passes rights only.
        ''' </summary>
        Public Shared Function user_access_by_rights(rights As Integer, user As String) As Boolean

            Return CheckUserAccess(rights, user)

        End Function

        ''' <summary>
        ''' Copies each log colour rule into a logcolor carrying its filter keyword, colour style
        ''' and dictionary key. An exception part way through returns the entries collected so far.
        ''' </summary>
        Public Shared Function log_colors_list() As List(Of logcolor)

            Dim r As New List(Of logcolor)

            Try

                Dim LogEN As IDictionaryEnumerator = gLogSystem.KeyPairs.GetEnumerator
                Dim ColEntry As clsLogging.ColorPair
                Do While LogEN.MoveNext()
                    Dim DE As DictionaryEntry = CType(LogEN.Current, DictionaryEntry)
                    ColEntry = CType(DE.Value, clsLogging.ColorPair)


                    Dim c As New logcolor
                    c.keyword = ColEntry.Filter
                    c.color_hex = ColEntry.ColorStyle
                    ' The key is kept so a rule can be addressed individually even when two rules
                    ' share a keyword.
                    c.key = CStr(DE.Key)

                    r.Add(c)


                Loop

            Catch ex As Exception

            End Try

            Return r

        End Function


        ''' <summary>
        ''' Builds the nine setup tabs in fixed order, each marked selected with the lowercase
        ''' strings "true" or "false". If setup_tab_selected_id matches none of the ids, no tab is
        ''' selected.
        ''' </summary>
        Public Shared Function setup_tabs() As List(Of tabitem)

            Dim r As New List(Of tabitem)

            Try

                Dim tab As New tabitem
                tab.name = "General"
                tab.id = "general"

                ' An empty selection is written back to the shared field as "general", so later
                ' calls and the page agree on the active tab.
                If setup_tab_selected_id = "" Then
                    setup_tab_selected_id = "general"
                End If

                If tab.id = setup_tab_selected_id Then
                    ' Boolean.ToString gives "True"; lowering it yields "true" for markup and
                    ' script.
                    tab.selected = True.ToString.ToLower
                Else
                    tab.selected = False.ToString.ToLower
                End If

                r.Add(tab)

                tab = New tabitem
                tab.name = "Users"
                tab.id = "users"

                If tab.id = setup_tab_selected_id Then
                    tab.selected = True.ToString.ToLower
                Else
                    tab.selected = False.ToString.ToLower
                End If

                r.Add(tab)

                tab = New tabitem
                tab.name = "Categories"
                tab.id = "categories"

                If tab.id = setup_tab_selected_id Then
                    tab.selected = True.ToString.ToLower
                Else
                    tab.selected = False.ToString.ToLower
                End If

                r.Add(tab)

                tab = New tabitem
                tab.name = "Network"
                tab.id = "network"

                If tab.id = setup_tab_selected_id Then
                    tab.selected = True.ToString.ToLower
                Else
                    tab.selected = False.ToString.ToLower
                End If

                r.Add(tab)

                tab = New tabitem
                tab.name = "Email"
                tab.id = "email"


                If tab.id = setup_tab_selected_id Then
                    tab.selected = True.ToString.ToLower
                Else
                    tab.selected = False.ToString.ToLower
                End If

                r.Add(tab)

                tab = New tabitem
                tab.name = "Cameras"
                tab.id = "cameras"

                If tab.id = setup_tab_selected_id Then
                    tab.selected = True.ToString.ToLower
                Else
                    tab.selected = False.ToString.ToLower
                End If

                r.Add(tab)

                tab = New tabitem
                tab.name = "Voice"
                tab.id = "voice"

                If tab.id = setup_tab_selected_id Then
                    tab.selected = True.ToString.ToLower
                Else
                    tab.selected = False.ToString.ToLower
                End If

                r.Add(tab)

                tab = New tabitem
                tab.name = "Custom"
                tab.id = "custom"

                If tab.id = setup_tab_selected_id Then
                    tab.selected = True.ToString.ToLower
                Else
                    tab.selected = False.ToString.ToLower
                End If

                r.Add(tab)

                tab = New tabitem
                tab.name = "Labs"
                tab.id = "labs"

                If tab.id = setup_tab_selected_id Then
                    tab.selected = True.ToString.ToLower
                Else
                    tab.selected = False.ToString.ToLower
                End If

                r.Add(tab)

            Catch ex As Exception

            End Try

            Return r

        End Function


        ''' <summary>
        ''' Describes the licence, e.g. "Licensed as &lt;edition&gt; (LicenseID=&lt;id&gt;)", adding
        ''' the remaining trial days only in trial mode. Returns Nothing if any registration query
        ''' throws.
        ''' </summary>
        Public Shared Function licenseinfo() As String

            Try


                Dim licens As String = "Licensed as " & clsRegister.GetHSEditionString & " (LicenseID=" & clsRegister.GetLicenseID("hs4").ToString & ")"

                If clsRegister.GetRegistrationStatus("hs4") = HomeSeerAPI.Enums.REGISTRATION_MODES.Trial Then
                    licens &= " (Trial Mode with " & clsRegister.DaysLeftOnTrial("hs4").ToString & " days left)"
                End If

                Return licens

            Catch ex As Exception

            End Try

            Return Nothing

        End Function

        ''' <summary>
        ''' Gives "checked" for a setting that converts to True, otherwise "". A value CBool cannot
        ''' convert, such as arbitrary text, throws, is logged to the console, and also yields "".
        ''' </summary>
        Public Shared Function get_setting_bool(setting As String) As String

            Try

                If CBool(SettingsManager.getVar(setting)) = True Then
                    Return "checked"
                End If

            Catch ex As Exception
                Console.WriteLine("Error in get_setting_bool: " & ex.Message)
            End Try

            Return ""

        End Function

        Public Shared Function get_setting_text(setting As String) As String

            Try

                ' A missing setting converts to an empty string rather than failing here.
                Dim val As String = CStr(SettingsManager.getVar(setting))

                ' HTML-encoding lets the value be placed inside an input value attribute without
                ' breaking the markup.
                val = HttpUtility.HtmlEncode(val)

                Return val

            Catch ex As Exception
                Console.WriteLine("Error in get_setting_text: " & ex.Message)
            End Try

            Return ""

        End Function

        Public Shared Function get_setting_int(setting As String) As Integer

            Try

                ' Non-numeric values throw in CInt and fall through to 0, so 0 cannot be told
                ' apart from a failed read.
                Return CInt(SettingsManager.getVar(setting))

            Catch ex As Exception
                Console.WriteLine("Error in get_setting_int: " & ex.Message)
            End Try

            Return 0

        End Function

        Public Shared Function get_setting_text_w_file(setting As String, file As String) As String

            Try

                ' Unlike get_setting_text, this returns the raw value without HTML encoding.
                Return CStr(SettingsManager.getVar(setting))

            Catch ex As Exception
                Console.WriteLine("Error in get_setting_text: " & ex.Message)
            End Try

            Return ""

        End Function

        ''' <summary>
        ''' Produces the toggle markup shown in the comment below. Its checked state comes from
        ''' get_setting_bool, and disabled adds the disabled attribute.
        ''' </summary>
        Public Shared Function hs_checkbox_setting(setting As String, label As String, Optional disabled As Boolean = False) As String

            Try

                'returns html for rendering a checkbox for labs, eg: 
                '<div class='hs-toggle'>
                '    <span class='hs-toggle-control'>
                '        <span class='form-check form-check-inline hs-toggle-checkbox'>
                '            <input type='checkbox' class='form-check-input' id='example_setting' name='example_setting'>
                '            <label class='form-check-label hs-toggle-checkbox-label' for='example_setting'></label>
                '        </span>
                '    </span>
                '    <label class='hs-toggle-text' for='example_setting'>Example setting label</label>
                '</div>

                Dim r As New System.Text.StringBuilder

                r.Append("<div class='hs-toggle'>")
                r.Append("<span class='hs-toggle-control'><span class='form-check form-check-inline hs-toggle-checkbox'>")
                ' The setting name is used as both id and name, so the form posts the toggle under
                ' the setting key, and both labels point at it through for.
                r.Append("<input type='checkbox' class='form-check-input' id='" & setting & "' name='" & setting & "' " & get_setting_bool(setting))
                If disabled = True Then
                    r.Append(" disabled")
                End If
                ' The attribute string ends with get_setting_bool's "checked" or "", then
                ' optionally " disabled", before the tag closes.
                r.Append("/>")
                r.Append("<label class='form-check-label hs-toggle-checkbox-label' for='" & setting & "'></label>")
                r.Append("</span></span>")
                r.Append("<label class='hs-toggle-text' for='" & setting & "'>" & label & "</label>")
                r.Append("</div>")

                Return r.ToString

            Catch ex As Exception

            End Try

            Return ""

        End Function

        ''' <summary>
        ''' Returns location lines for the setup page, always starting with the manual-entry option
        ''' even when no file is found.
        ''' </summary>
        Public Shared Function geolocations() As List(Of String)

            Dim r As New List(Of String)

            r.Add("(Manually enter Latitude and Longitude)")

            Try

                Dim loc_file As String = ""

                If FileExists(FixPath(gExePath & "\Config\locations.csv")) = True Then
                    loc_file = FixPath(gExePath & "\Config\locations.csv")
                ElseIf FileExists(FixPath(gExePath & "\Config\us.txt")) = True Then
                    loc_file = FixPath(gExePath & "\Config\us.txt")
                ElseIf FileExists(FixPath(gExePath & "\us.txt")) = True Then
                    loc_file = FixPath(gExePath & "\us.txt")
                Else
                    WriteMon("Error", "Cannot find the locations file in the config folder ""locations.csv"", locations will not be available in setup. ")
                    Return r
                End If

                Dim g As String = System.IO.File.ReadAllText(loc_file)

                If g <> "" Then
                    ' Splitting on LF and then stripping CR handles both Windows and Unix line
                    ' endings. Example: "Version 2\r\nBoston,42.3,-71.0\r\n" adds
                    ' "Boston,42.3,-71.0" and a final empty entry.
                    Dim lines As String() = g.Split(CChar(vbLf))
                    For Each s2 As String In lines
                        s2 = s2.Replace(vbCr, "")
                        s2 = s2.Replace(vbLf, "")
                        ' Lines starting with "version", in any case, are treated as a file header
                        ' and left out.
                        If s2.ToLower.StartsWith("version") Then
                            ' do nothing
                        Else
                            r.Add(s2)
                        End If
                    Next
                End If

            Catch ex As Exception
                Console.WriteLine("Error in locations: " & ex.Message)
            End Try


            Return r

        End Function


        ''' <summary>
        ''' Lists configuration choices from the Data folder: subfolders whose names end in .json,
        ''' then .hsd files labelled for import. Example: home.hsd appears as "(Import) home.hsd".
        ''' </summary>
        Public Shared Function configlist() As List(Of String)

            Dim r As New List(Of String)

            Try

                Dim dirInfo As New System.IO.DirectoryInfo(FixPath(gExePath & "\Data"))
                ' GetDirectories matches folder names, not files, so only .json-named directories
                ' are listed here.
                Dim sDirs() As System.IO.DirectoryInfo = dirInfo.GetDirectories("*.json")
                For Each d2 As System.IO.DirectoryInfo In sDirs
                    r.Add(d2.Name)
                Next

                Dim files() As System.IO.FileInfo = dirInfo.GetFiles("*.hsd")
                Dim file As System.IO.FileInfo

                For Each file In files
                    ' energy.hsd is excluded by a case-insensitive name match.
                    If file.Name.ToLower = "energy.hsd" Then
                        ' do nothing, this is not a valid configuration file
                    Else
                        r.Add("(" & "Import" & ") " & file.Name)
                    End If
                Next

            Catch ex As Exception

            End Try

            Return r

        End Function

        ''' <summary>
        ''' Returns only the file name of the active configuration; "Not Set" is returned only if
        ''' GetFileName throws.
        ''' </summary>
        Public Shared Function current_config() As String

            Try

                Return System.IO.Path.GetFileName(gConfigFilename)

            Catch ex As Exception

            End Try

            Return "Not Set"

        End Function


        ''' <summary>
        ''' Calls a named function on a plugin found by ID, copying the script arguments into an
        ''' Object array first. Returns "" when the plugin is not found or the call throws.
        ''' </summary>
        Public Shared Function plugin_function(plugid As String, func As String, scrparms As ScriptArray) As Object

            Dim parms() As Object = Nothing

            Try

                ' With no arguments parms stays Nothing instead of becoming an empty array, and
                ' that Nothing is what the plugin receives.
                If scrparms.Count > 0 Then
                    ' ReDim to Count - 1 gives exactly Count slots. Example: two script arguments
                    ' fill parms(0) and parms(1).
                    ReDim parms(scrparms.Count - 1)
                    Dim i As Integer
                    For Each obj As Object In scrparms
                        parms(i) = obj
                        i += 1
                    Next
                End If

                Dim smplugin As ModernPluginHolder = gHSPI.GetV2PluginByID(plugid)

                If smplugin IsNot Nothing Then
                    Return smplugin.PluginFunction(func, parms)
                End If

            Catch ex As Exception
                ' The null-conditional length logs an empty count when the failure happened before
                ' any arguments were copied.
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, plugid, $"Error while executing plugin_function {func} with {parms?.Length} parameters : {ex.Message}")
            End Try

            Return ""

        End Function

        ''' <summary>
        ''' Reads a plugin property, passing the script arguments as an array or Nothing when there
        ''' are none. The result is converted with CStr, and an unknown plugin or any failure gives
        ''' "".
        ''' </summary>
        Public Shared Function plugin_property_get(plugid As String, prop As String, Optional scrparms As ScriptArray = Nothing) As String

            Try

                Dim smplugin As ModernPluginHolder = gHSPI.GetV2PluginByID(plugid)

                If smplugin IsNot Nothing Then
                    Return CStr(smplugin.PluginPropertyGet(prop, If(scrparms IsNot Nothing AndAlso scrparms.Count > 0, scrparms.ToArray(), Nothing)))
                End If

            Catch ex As Exception
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Error, plugid, $"plugin_property_get: Error while getting property with the name {prop} : {ex.Message}")
            End Try

            Return ""

        End Function


    End Class

End Module
End Namespace
