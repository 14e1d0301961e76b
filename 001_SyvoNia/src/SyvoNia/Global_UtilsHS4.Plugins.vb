' Supplies data to the web interface's plugin, camera and serial-port pages: it lists configured
' cameras, the machine's serial ports with the saved one marked, installed plugins with license,
' status and update details, and the catalog of available packages. updater_get_packages merges
' two sources, the updater package list and the updater lines, into one sorted list. It can filter
' that list through CheckPluginFilterMatch using the shared selected_plugin_search text.
' plugins_installed calls it unfiltered to find updates for plugins that have no ID. Most methods
' swallow exceptions and return what they built so far or a default.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Script.Serialization
Imports Scheduler
Imports HomeSeerAPI
Imports Newtonsoft.Json

Namespace SyvoNia
Partial Module Global_UtilsHS4

    Partial Public NotInheritable Class functions

        ''' <summary>
        ''' Returns True when the ID matches the MAC of a FoscamAccess entry that reports pan/tilt
        ''' support, or the CamID of any ManualCameraAccess entry; manual cameras get no capability
        ''' check. Any exception, such as an uninitialized server object, yields False.
        ''' </summary>
        Public Shared Function camera_supports_panning(ByVal camid As String) As Boolean
            Try
                If SyvoNia.Global_Vars2.HST_Server.FoscamAccess.CamList.Count > 0 Then
                    For Each kvp As System.Collections.DictionaryEntry In SyvoNia.Global_Vars2.HST_Server.FoscamAccess.CamList
                        ' A matching MAC without pan/tilt support does not return False here; the
                        ' search goes on to the manual list.
                        Dim cd As VELBEVAN.FoscamFinder.CamDesc = kvp.Value
                        If cd.CamMAC = camid Then
                            If cd.CamSupportsPanTilt = True Then Return True
                        End If
                    Next
                End If
                For Each kvp As System.Collections.DictionaryEntry In SyvoNia.Global_Vars2.HST_Server.ManualCameraAccess.CamList
                    Dim cd As VELBEVAN.ManualCamera.CamDescManual = kvp.Value
                    If cd.CamID = camid Then
                        Return True
                    End If
                Next
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Returns cam_item entries with FoscamAccess cameras first (id is the MAC, model is set),
        ''' then manual cameras (id is CamID, no model). A missing HST_Server or FoscamAccess gives
        ''' an empty list. Exceptions are swallowed, so a failure partway returns the cameras
        ''' collected so far.
        ''' </summary>
        Public Shared Function camera_snapshots() As List(Of cam_item)
            Dim camlist As New List(Of cam_item)
            Try
                If Not SyvoNia.Global_Vars2.HST_Server Is Nothing Then
                    If Not SyvoNia.Global_Vars2.HST_Server.FoscamAccess Is Nothing Then
                        If SyvoNia.Global_Vars2.HST_Server.FoscamAccess.CamList.Count > 0 Then
                            For Each kvp As System.Collections.DictionaryEntry In SyvoNia.Global_Vars2.HST_Server.FoscamAccess.CamList
                                Dim cd As VELBEVAN.FoscamFinder.CamDesc = kvp.Value
                                Dim cd_item As New cam_item
                                cd_item.name = cd.CamName
                                cd_item.id = cd.CamMAC
                                cd_item.model = cd.CamModel

                                ' A Foscam camera is listed only when a password is saved for its
                                ' MAC in velbeVan.ini. Manual cameras are always listed.
                                Dim password As String = SyvoNia.Global_Utils.GetSettingWithFile("", "Cameras", "pass_" & cd.CamMAC, "", "velbeVan.ini")
                                If password = "" Then
                                    'skip this camera
                                Else
                                    camlist.Add(cd_item)
                                End If
                            Next
                        End If
                        ' Nested inside the FoscamAccess check, so manual cameras are listed only
                        ' when FoscamAccess is not Nothing.
                        For Each kvp As System.Collections.DictionaryEntry In SyvoNia.Global_Vars2.HST_Server.ManualCameraAccess.CamList
                            Dim cd As VELBEVAN.ManualCamera.CamDescManual = kvp.Value
                            Dim cd_item As New cam_item
                            cd_item.name = cd.CamName
                            cd_item.id = cd.CamID
                            camlist.Add(cd_item)
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
            Return camlist
        End Function

        ''' <summary>
        ''' Shared search text set by the web UI. It is read by selected_plugin_list,
        ''' CheckPluginFilterMatch and updater_get_packages, so one value affects every caller in
        ''' the process until it changes.
        ''' </summary>
        Public Shared Property selected_plugin_search As String


        Public Shared Function selected_plugin_list() As String
            Try
                Return selected_plugin_search
            Catch
            End Try

        End Function

        ''' <summary>
        ''' True if at least one updater package is flagged Featured; a failure reading the package
        ''' list reads as False.
        ''' </summary>
        Public Shared Function featured_available() As Boolean
            Try
                For Each updater_package As UpdaterV2.clsUpdaterItem In UpdaterV2.UpdaterPackages.Packages
                    If updater_package.Featured Then Return True
                Next
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Throttles downloads: within 600 seconds of the last successful download it returns True
        ''' without contacting the updater. last_updater_download_time moves only on success, so a
        ''' failed download is retried on the next call. For example, a success at time T makes
        ''' every call up to T plus 599 seconds return True at once.
        ''' </summary>
        Public Shared Function download_updates() As Boolean
            If DateTime.Now.Subtract(last_updater_download_time).TotalSeconds < 600 Then Return True ' just did a download
            Dim ret As Boolean = UpdaterV2.DownloadUpdates()
            If ret Then last_updater_download_time = DateTime.Now
            Return ret
        End Function

        ''' <summary>
        ''' Lists the machine's serial port names and marks the one saved for this plugin instance.
        ''' The setting key is "COMPort_" plus the trimmed plugin name, a colon and the instance,
        ''' with COM1 as the default. A plugin with no saved port therefore shows COM1 selected when
        ''' that port exists.
        ''' </summary>
        Public Shared Function com_ports(ByVal plugin_name As String, plugin_instance As String) As List(Of port)
            Dim plist As New List(Of port)
            Try
                Dim curr_port As String = ""
                curr_port = SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "COMPort_" & plugin_name.Trim & ":" & plugin_instance, "COM1")

                For Each s As String In My.Computer.Ports.SerialPortNames
                    If s Is Nothing Then
                        'somehow found a null entry from a com port query, yes it happened in the wild
                        Continue For
                    End If
                    If String.IsNullOrEmpty(s.Trim) Then
                        Continue For
                    End If
                    Dim p As New port
                    p.port_name = s
                    ' The port name is trimmed and case is ignored, so " com3" matches a saved
                    ' "COM3".
                    If s.Trim.ToUpper = curr_port.ToUpper Then
                        p.selected = True
                    End If
                    plist.Add(p)
                Next
            Catch ex As Exception
            End Try
            Return plist
        End Function

        ''' <summary>
        ''' If StripHTML throws, execution leaves the Try and reaches End Function, so the result is
        ''' Nothing rather than an empty string.
        ''' </summary>
        Public Shared Function strip_html(ByVal html As String) As String
            Try
                Return StripHTML(html, False)
            Catch
            End Try

        End Function

        ''' <summary>
        ''' Builds one plug_item per entry in gHSPI.TifList, with hs3index holding its position in
        ''' that list, then sorts by Name. The Try wraps the whole loop, so an exception on one
        ''' plugin drops it and every later one. Entries already added are still sorted and
        ''' returned.
        ''' </summary>
        Public Shared Function plugins_installed() As List(Of plug_item)
            Dim plist As New List(Of plug_item)
            Try
                Dim s As Scheduler.Classes.clsPlugInfo = Nothing
                For i As Integer = 0 To gHSPI.TifList.Count - 1
                    s = gHSPI.TifList.GetByIndex(i)
                    Dim u As UpdaterV2.clsUpdaterItem = gHSPI.GetSavedPluginConfig(s.FileName)
                    Dim hsp As New plug_item
                    hsp.hs3index = i
                    hsp.id = s.ID
                    hsp.Name = s.PluginName
                    ' Version comes from the version info of the file on disk, while the update
                    ' checks below compare against s.PlugVersion.
                    hsp.Version = GetVersionInfo(FixPath(gExePath & "\" & s.FileName))
                    If PluginUtil.pluginSetting.PluginIsLoadedRemotely(s) Then
                        hsp.LoadedRemotely = True
                    End If
                    If PluginUtil.pluginSetting.PluginSetToLoad(s.PluginName, s.InstanceName) Then
                        hsp.Loaded = True
                    End If
                    ' Only the default instance, with an empty instance name, offers a COM port
                    ' setting.
                    If s.HSCOMPort And s.InstanceName = "" Then
                        hsp.HasCOMPort = True
                    End If
                    ' AccessLevel 1 marks a plugin bundled with the core product, so no
                    ' registration lookup is made and License stays unset.
                    If s.AccessLevel = 1 Then
                        'its included with the core product
                        hsp.Included = True
                    Else
                        Select Case clsRegister.GetRegistrationStatus(s.PluginName, False, False, s.HSOwned, hsp.id)
                            Case HomeSeerAPI.Enums.REGISTRATION_MODES.Registered
                                hsp.License = "Registered"
                            Case HomeSeerAPI.Enums.REGISTRATION_MODES.Trial
                                ' Trial days are looked up by plugin ID, falling back to the
                                ' plugin name when the ID is empty.
                                Dim pid As String = s.ID
                                If s.ID = "" Then pid = s.PluginName
                                hsp.License = "Trial " & clsRegister.DaysLeftOnTrial(pid).ToString & " days left"
                            Case HomeSeerAPI.Enums.REGISTRATION_MODES.NoLicence
                                hsp.License = "No License"
                        End Select
                    End If

                    If hsp.Loaded Then hsp.Status = Global_Vars.WebUIInterfacesPage.PluginStatus(s, s.InstanceName) Else hsp.Status = "Disabled"

                    ' is_beta starts from the saved plugin config and is cleared below if the
                    ' updater does not confirm the installed version as a beta build.
                    If Not u Is Nothing Then
                        hsp.is_beta = UpdaterV2.IsBeta(u)
                    End If

                    If hsp.is_beta Then
                        If Not UpdaterV2.VerifyVersionIsBeta(s.ID, s.PlugVersion) Then
                            hsp.is_beta = False
                        End If
                    End If


                    Dim ua As String = ""
                    Dim ub As String = ""
                    ' Plugins with an ID use the updater directly. A release install is also
                    ' checked against the beta channel, so it can show both a release update and a
                    ' beta update.
                    If s.ID <> "" Then
                        'is an updater plugin
                        ua = UpdaterV2.CheckUpdateAvailable(s.ID, s.PlugVersion, hsp.is_beta)
                        If Not hsp.is_beta Then
                            'is a full release, check beta version as well
                            ub = UpdaterV2.CheckUpdateAvailable(s.ID, s.PlugVersion, True)
                        End If
                    Else
                        'non updater plugin
                        Dim uplugs As List(Of UpdaterV2.clsUpdaterItem) = updater_get_packages(False, False)
                        ' Plugins without an ID are matched by executable file name against the
                        ' unfiltered package list, which is rebuilt for each such plugin. Only
                        ' entries with a non-empty hs3ulinekey are considered, and every entry
                        ' built from an updater line has one.
                        If uplugs IsNot Nothing Then
                            For Each x As UpdaterV2.clsUpdaterItem In uplugs
                                If x.hs3ulinekey <> "" Then
                                    If s.FileName.ToLower = x.EXEFile.ToLower Then
                                        hsp.hs3ulinekey = x.hs3ulinekey
                                        hsp.icon = x.IconFile
                                        Dim v As String = x.Version
                                        If v.Contains(" ") Then v = v.Substring(v.IndexOf(" ") + 1)
                                        If CompareFileVersion(v, s.PlugVersion) = 1 Then
                                            ' A beta offer is taken only when the installed plugin
                                            ' is itself a beta. When several entries match, the
                                            ' last qualifying one wins.
                                            If Not x.beta OrElse (hsp.is_beta AndAlso x.beta) Then
                                                ua = x.Version
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If

                    If ua <> "" Then
                        hsp.VersionAvailable = ua
                        hsp.UpdateAvailable = True
                    End If
                    If ub <> "" Then
                        hsp.BetaVersionAvailable = ub
                        hsp.BetaUpdateAvailable = True
                    End If
                    ' Icon fallback order: the matched line entry's icon, then the updater icon
                    ' for the ID, then a fixed default image.
                    If StringIsNullOrEmpty(hsp.icon) Then
                        hsp.icon = UpdaterV2.PlugIcon(s.ID)
                    End If
                    If StringIsNullOrEmpty(hsp.icon) Then
                        hsp.icon = "http://vendor.example/updates4/icons/400_Logo-Sq-White-Circle-2019.png"
                    End If
                    ' Single-executable multi-instance plugins always appear, with a placeholder
                    ' name when no instance is set. Those run as separate executables appear only
                    ' for named instances; Continue For skips the unnamed base entry entirely.
                    If s.SupportsMultipleInstances Then
                        hsp.supports_multiple_instances = True
                        If s.SupportsMultipleInstancesSingleEXE Then
                            If s.InstanceName <> "" Then
                                hsp.instance_name = s.InstanceName
                            Else
                                hsp.instance_name = "See Plugin Config"
                            End If
                            hsp.instance_single_exe = True
                        Else
                            hsp.instance_single_exe = False
                            If s.InstanceName <> "" Then
                                hsp.instance_name = s.InstanceName
                            Else
                                Continue For
                            End If
                        End If
                    End If


                    plist.Add(hsp)
                Next
            Catch ex As Exception
            End Try
            ' Entries with a Nothing name sort first; the rest use String.CompareTo, which is
            ' culture-sensitive.
            plist.Sort(Function(x As plug_item, y As plug_item)
                           If x.Name Is Nothing AndAlso y.Name Is Nothing Then
                               Return 0
                           ElseIf x.Name Is Nothing Then
                               Return -1
                           ElseIf y.Name Is Nothing Then
                               Return 1
                           Else
                               Return x.Name.CompareTo(y.Name)
                           End If
                       End Function)
            Return plist
        End Function


        ''' <summary>
        ''' Decides whether a package passes the current search. Packages the updater treats as
        ''' internal pass only when one comma-separated part of the search equals the keyword
        ''' checked below. Case is ignored but spaces are not, so a space after a comma stops the
        ''' match.
        ''' </summary>
        Private Shared Function CheckPluginFilterMatch(ByRef ui As UpdaterV2.clsUpdaterItem) As Boolean
            Dim ret As Boolean = True
            Try

                If UpdaterV2.IsHomeSeerInternal(ui) Then
                    'this is an internal package
                    If selected_plugin_search = "" Then
                        Return False
                    End If
                    Dim t() As String = selected_plugin_search.Split(",")
                    For Each s1 As String In t
                        If s1.ToLower = "homeseer internal" Then
                            Return True
                        End If
                    Next
                    Return False
                End If


                ' Other packages pass everything when the search is empty. Otherwise the search is
                ' split on spaces, and every word must appear, ignoring case, in the package name,
                ' short description, author or a tag. "door lock" passes a package named "Door
                ' Sensor" only if "lock" appears in its description, author or tags.
                If selected_plugin_search = "" Then
                    Return True
                End If
                Dim t1() As String = selected_plugin_search.Split(" ")
                For Each s2 As String In t1
                    s2 = s2.Trim
                    If s2 = "" Then Continue For
                    ret = False
                    s2 = s2.ToLower
                    If ui.PackageName.ToLower.Contains(s2) Then
                        ret = True
                        Continue For
                    End If
                    If ui.ShortDescription.ToLower.Contains(s2) Then
                        ret = True
                        Continue For
                    End If
                    If ui.Author.ToLower.Contains(s2) Then
                        ret = True
                        Continue For
                    End If
                    ' Reached only when the word missed the name, description and author; without
                    ' tags the package fails at once.
                    If ui.Tags Is Nothing Then Return False
                    For Each x As String In ui.Tags
                        If x.ToLower.Contains(s2) Then
                            ret = True
                            Exit For
                        End If
                        If ui.ID = "" Then
                            'this is a non-updater plugin, search its tags
                            If x.ToLower.Contains(s2) Then
                                ret = True
                                Exit For
                            End If
                        End If
                    Next
                    If ret = False Then
                        'doesn't match search field
                        Return False
                    End If
                Next

            Catch ex As Exception
            End Try
            ' After an exception the result is whatever ret held at that point, which is True if
            ' the failure came before any word was tested.
            Return ret
        End Function

        Public Shared Property selected_plugin_id As String
        Public Shared Property selected_plugin_version As String
        Public Shared Property selected_plugin_beta As String

        ''' <summary>
        ''' Returns the field at index, or an empty string when the array is Nothing, the index is
        ''' past its upper bound or the element is Nothing. Short updater lines therefore yield
        ''' empty fields instead of throwing.
        ''' </summary>
        Private Shared Function LineField(ByVal fields() As String, ByVal index As Integer) As String
            If fields Is Nothing OrElse index > UBound(fields) OrElse fields(index) Is Nothing Then Return ""
            Return fields(index)
        End Function

        ''' <summary>
        ''' Returns available packages from two sources, sorted by PackageName. With filter False
        ''' every qualifying item is returned; with filter True each must also pass
        ''' CheckPluginFilterMatch. An exception outside the inner Try blocks gives an empty list.
        ''' </summary>
        Public Shared Function updater_get_packages(ByVal filter As Boolean, ByVal mobile_browser As Boolean) As List(Of UpdaterV2.clsUpdaterItem)
            Try
                Dim pack_in As List(Of UpdaterV2.clsUpdaterItem) = UpdaterV2.UpdaterPackages.Packages
                Dim pack_out As New List(Of UpdaterV2.clsUpdaterItem)

                ' Sets flags in place on the shared objects in UpdaterPackages.Packages: beta when
                ' a tag equals "beta" after trimming and ignoring case, and installed when the
                ' plugin is found installed. The flags persist for later callers.
                For Each ui As UpdaterV2.clsUpdaterItem In pack_in
                    Try
                        If ui.Tags IsNot Nothing AndAlso ui.Tags.Count > 0 Then
                            For Each s As String In ui.Tags
                                If s.ToLower.Trim = "beta" Then
                                    ui.beta = True
                                    Exit For
                                End If
                            Next
                        End If
                    Catch ex As Exception
                    End Try
                    If gHSPI.PluginIsInstalled(ui.EXEFile, ui) Then
                        ui.installed = True
                    End If
                    ' Only packages whose UC holds '?' or '/' are offered, in both modes.
                    If ui.UC = Asc("?") Or ui.UC = Asc("/") Then
                        If filter Then
                            ' Skips a package already in pack_out, so a repeated item is added
                            ' once when filtering.
                            If pack_out.Contains(ui) Then Continue For
                            If CheckPluginFilterMatch(ui) Then
                                pack_out.Add(ui)
                            End If
                        Else
                            pack_out.Add(ui)
                        End If
                    End If
                Next

                ' For a filtered, empty search from a mobile browser, the updater lines are not
                ' read at all; only the package list is returned, sorted.
                If selected_plugin_search = "" And filter = True And mobile_browser Then
                    pack_out.Sort(Function(x As UpdaterV2.clsUpdaterItem, y As UpdaterV2.clsUpdaterItem)
                                      If x.PackageName Is Nothing AndAlso y.PackageName Is Nothing Then
                                          Return 0
                                      ElseIf x.PackageName Is Nothing Then
                                          Return -1
                                      ElseIf y.PackageName Is Nothing Then
                                          Return 1
                                      Else
                                          Return x.PackageName.CompareTo(y.PackageName)
                                      End If
                                  End Function)
                    Return pack_out
                End If
                Dim colUpdaterList As Scheduler.Web_UI_Util.clsUpdaterLine = Nothing
                ' Second source: each updater line becomes a new clsUpdaterItem. A line is skipped
                ' when it is invalid, lacks source fields, a key, a first field or a subcategory
                ' header, or does not apply to this product.
                For k As Integer = 0 To WebUIInterfaces.colUpdaterLines.Count - 1

                    colUpdaterList = WebUIInterfaces.colUpdaterLines.GetByIndex(k)

                    If colUpdaterList Is Nothing Then Continue For
                    If colUpdaterList.Invalid Then Continue For
                    If colUpdaterList.LineSource Is Nothing Then Continue For
                    If StringIsNullOrEmpty(colUpdaterList.Key) Then Continue For
                    If StringIsNullOrEmpty(colUpdaterList.LineSource(0)) Then Continue For
                    If StringIsNullOrEmpty(colUpdaterList.SubCatHeader) Then Continue For

                    If Not colUpdaterList.Invalid Then
                        If Not WebUIInterfaces.ValidForProduct(colUpdaterList.ProductMask) Then Continue For
                    End If

                    'update
                    Dim ui As New UpdaterV2.clsUpdaterItem

                    ui.hs3ulinekey = colUpdaterList.Key
                    Try

                        ' The subcategory header becomes a tag, and a header containing "beta"
                        ' marks the item as beta. If Tags is Nothing the exception is swallowed
                        ' and the item gets no tag.
                        If ui.Tags.Contains(colUpdaterList.SubCatHeader) Then
                        Else
                            ui.Tags.Add(colUpdaterList.SubCatHeader)
                            If colUpdaterList.SubCatHeader.ToLower.Contains("beta") Then ui.beta = True
                        End If

                    Catch ex As Exception
                    End Try
                    Try
                        Dim IconFile As String = ""
                        ' The icon comes from field 13 only when that field begins with "http:". A
                        ' short line, an empty field or a relative path gets the blank placeholder
                        ' image.
                        If UBound(colUpdaterList.LineSource) < 13 Then
                            IconFile = "http://updater.vendor.example/Updates3/icons/blank.gif"
                        ElseIf colUpdaterList.LineSource(13).Trim.Length > 0 Then
                            If colUpdaterList.LineSource(13).Trim.ToLower.StartsWith("http:") Then
                                'full path, use it
                                IconFile = colUpdaterList.LineSource(13).Trim
                            Else
                                'not a full path, show a blank image
                                IconFile = "http://updater.vendor.example/Updates3/icons/blank.gif"
                            End If
                        Else
                            IconFile = "http://updater.vendor.example/Updates3/icons/blank.gif"
                        End If
                        ui.IconFile = IconFile
                    Catch ex As Exception
                    End Try

                    ' Fields up to 14 are read through LineField. A field missing from a shorter
                    ' line reads as an empty string.
                    ui.PackageName = LineField(colUpdaterList.LineSource, 0)
                    ui.Version = LineField(colUpdaterList.LineSource, 3)
                    ui.Author = LineField(colUpdaterList.LineSource, 11)
                    ui.ReleaseNotesURL = LineField(colUpdaterList.LineSource, 14)
                    ui.ZipFile = LineField(colUpdaterList.LineSource, 8)
                    ui.EXEFile = LineField(colUpdaterList.LineSource, 1)
                    ui.Price = LineField(colUpdaterList.LineSource, 10)
                    ' Field 10 holds price markup. The store link is the text starting six
                    ' characters past "href=", which skips the opening quote, up to the next
                    ' single quote, so "<a href='X'>$19.95</a>" gives "X".
                    ui.StoreURL = ui.Price
                    If ui.StoreURL.Contains("href") Then
                        ui.StoreURL = ui.StoreURL.Substring(ui.StoreURL.IndexOf("href=") + 6)
                        ui.StoreURL = ui.StoreURL.Substring(0, ui.StoreURL.IndexOf("'"))
                    Else
                        ui.StoreURL = ""
                    End If
                    If ui.Price.Contains("$") Then
                        ' Takes the digits, dots and commas right after the first "$", so "$19.95"
                        ' gives "19.95".
                        ui.Price = Regex.Match(ui.Price.Substring(ui.Price.IndexOf("$") + 1), "^[0-9.,]*").Value
                    Else
                        ui.Price = "Free"
                    End If
                    If gHSPI.PluginIsInstalled(ui.EXEFile, ui) Then
                        ui.installed = True
                    End If
                    Try

                        ' A non-empty field 16 replaces the store link. A line shorter than 17
                        ' fields throws here, and the earlier value stays.
                        If colUpdaterList.LineSource(16).Trim <> "" Then ui.StoreURL = colUpdaterList.LineSource(16).Trim

                    Catch ex As Exception
                    End Try

                    If filter Then

                        ' With an empty search, every line is hidden on mobile browsers and lines
                        ' tagged "Legacy" are hidden everywhere. Any search text sends the line
                        ' through CheckPluginFilterMatch instead.
                        If selected_plugin_search = "" And (mobile_browser Or ui.Tags.Contains("Legacy")) Then
                            Continue For
                        Else
                            If CheckPluginFilterMatch(ui) Then
                                pack_out.Add(ui)
                            End If
                        End If
                    Else
                        pack_out.Add(ui)
                    End If

                Next
                ' Same ordering as plugins_installed: Nothing names first, then String.CompareTo.
                pack_out.Sort(Function(x As UpdaterV2.clsUpdaterItem, y As UpdaterV2.clsUpdaterItem)
                                  If x.PackageName Is Nothing AndAlso y.PackageName Is Nothing Then
                                      Return 0
                                  ElseIf x.PackageName Is Nothing Then
                                      Return -1
                                  ElseIf y.PackageName Is Nothing Then
                                      Return 1
                                  Else
                                      Return x.PackageName.CompareTo(y.PackageName)
                                  End If
                              End Function)
                Return pack_out
            Catch ex As Exception
            End Try
            Return New List(Of UpdaterV2.clsUpdaterItem)
        End Function

    End Class

End Module
End Namespace
