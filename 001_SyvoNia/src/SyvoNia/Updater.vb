Imports System.IO
Imports System.Net
Imports HomeSeerAPI
Imports HomeSeerAPI.Enums
Imports HomeSeer.PluginSdk.Logging
Imports Scheduler
Imports Newtonsoft.Json

Namespace SyvoNia
''' <summary>
''' Holds the package catalog in the shared UpdaterPackages field. DownloadUpdates fills that
''' catalog, and every lookup method below reads it. Until the first successful download, Packages
''' is an empty list, so the lookups find nothing and return their empty or default results.
''' </summary>
Friend Class UpdaterV2

    Private Const UpdaterV2URL = "https://updatercontrol.example/updates4/updaterv2.json"
    ''' <summary>
    ''' Starts as an empty catalog so that lookups made before any download return their defaults
    ''' instead of failing. DownloadUpdates replaces the whole object, not its contents.
    ''' </summary>
    Public Shared UpdaterPackages As New clsUpdaterPackages

    ''' <summary>
    ''' Shape of the catalog JSON. The field names must match the JSON property names for
    ''' deserialization to fill them.
    ''' </summary>
    Public Class clsUpdaterPackages
        Public Version As String = "4.0.0.0"
        Public Packages As New List(Of clsUpdaterItem)
    End Class

    ''' <summary>
    ''' One catalog entry. DownloadAndInstall sets config_version and plugin_name on the matched
    ''' entry and then serializes the entire object to disk.
    ''' </summary>
    Public Class clsUpdaterItem
        Public PackageName As String = ""
        Public EXEFile As String = ""
        Public ID As String = ""
        Public Version As String = ""
        Public UC As Integer
        Public ZipFile As String = ""
        Public Author As String = ""
        Public Price As String = ""
        Public IconFile As String = ""
        Public StoreURL As String = ""
        Public ReleaseNotesURL As String = ""
        Public Featured As Boolean
        Public ShortDescription As String = ""
        Public SupportURL As String = "https://helpdesk.example"
        ''' <summary>
        ''' IsBeta matches these tags by the prefix "beta" and IsHomeSeerInternal by exact text.
        ''' Both compare after trimming and lowercasing the tag.
        ''' </summary>
        Public Tags As New List(Of String)

        Public hs3ulinekey As String = ""
        Public installed As Boolean
        Public beta As Boolean
        Public config_version As String = ""
        Public plugin_name As String = ""
        Public uline As Web_UI_Util.clsUpdaterLine
    End Class

    ''' <summary>
    ''' Reads the catalog text, deserializes it, then starts the updater process and waits for it.
    ''' It returns False on any exception, or when UpdaterFetchInProgress is still set after the
    ''' wait, and True otherwise.
    ''' </summary>
    Public Shared Function DownloadUpdates() As Boolean
        Try
            Dim WC As New WebClient
            Dim S As String

            ' A local override file next to the executable takes precedence over the server. The
            ' warning makes it visible in the monitor that a local catalog is in use.
            If File.Exists(FixPath(Scheduler.Global_Vars2.gExePath & "\updater_override.json")) Then
                S = File.ReadAllText(FixPath(Scheduler.Global_Vars2.gExePath & "\updater_override.json"))
                WriteMon("Warning", "Using updater override file: updater_override.json for updates!")
            Else
                S = WC.DownloadString(UpdaterV2URL & "?license=" + clsRegister.GetLicenseID("hs4").ToString & "&ver=" & SyvoNia.Global_Vars.EXEVersion)
            End If

            ' Empty text leaves the previously loaded catalog in place rather than clearing it.
            If S <> "" Then
                Dim J As New JsonSerializerSettings
                ' With TypeNameHandling.None, type names inside the JSON are ignored and the fixed
                ' clsUpdaterPackages shape is used.
                J.TypeNameHandling = TypeNameHandling.None
                UpdaterPackages = JsonConvert.DeserializeObject(Of clsUpdaterPackages)(S, J)
            End If

            ' Polls every 100 ms for up to 40 000 ms. For example, if the fetch flag clears at 2
            ' 350 ms, the loop exits on its next check; if it never clears, the loop stops near 40
            ' s and the function returns False.
            Dim sw As New Stopwatch
            sw.Start()
            StartUpdaterProcess()
            Do
                Threading.Thread.Sleep(100)
            Loop While UpdaterFetchInProgress And sw.ElapsedMilliseconds < 40000
            If UpdaterFetchInProgress Then
                Return False
            End If

        Catch ex As Exception
            WriteMon("Error", "Unable to download plugins list from server: " & ex.Message)
            Console.WriteLine("Error downloading updates: " & ex.Message)
            If ex.InnerException IsNot Nothing Then
                Console.WriteLine("More Info: " & ex.InnerException.Message)
            End If
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Refreshes the catalog, then posts update notifications for every installed plugin. The
    ''' result of DownloadUpdates is not checked. Any exception ends the pass silently, so plugins
    ''' after the failing one get no notification.
    ''' </summary>
    Public Shared Sub CheckForPluginUpdates()
        Try
            DownloadUpdates()


            For Each Plug As functions.plug_item In functions.plugins_installed
                If Plug.UpdateAvailable Then
                    ' The beta flag only changes the wording of the message; the notification
                    ' category and title stay the same.
                    If Plug.is_beta Then
                        gNotificationManager.AddNotification(HomeSeerUtil.NotificationManager.NotificationCategory.Update, "Update Available for " & Plug.Name, "A plugin Beta update is available for plugin " & Plug.Name & "<br>Current version: " & Plug.Version & "<br>New version: " & Plug.VersionAvailable, False)
                    Else
                        gNotificationManager.AddNotification(HomeSeerUtil.NotificationManager.NotificationCategory.Update, "Update Available for " & Plug.Name, "A plugin update is available for plugin " & Plug.Name & "<br>Current version: " & Plug.Version & "<br>New version: " & Plug.VersionAvailable, False)
                    End If
                End If

                If Plug.BetaUpdateAvailable Then
                    gNotificationManager.AddNotification(HomeSeerUtil.NotificationManager.NotificationCategory.Update, "Update Available for " & Plug.Name, "A plugin Beta update is available for your released plugin " & Plug.Name & "<br>Current version: " & Plug.Version & "<br>New version: " & Plug.BetaVersionAvailable & "<br>Please make sure you back up your system before applying any beta version.", False)
                End If
            Next

        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function VerifyVersionIsBeta(ID As String, PlugVersion As String) As Boolean
        Try
            For Each pl As clsUpdaterItem In UpdaterPackages.Packages
                If IsHomeSeerInternal(pl) Then Continue For
                If CompareFileVersion(pl.Version, PlugVersion) = 0 And Not pl.beta Then
                    Return False
                End If
            Next
        Catch ex As Exception
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns the version of the first entry, in catalog order, that has this ID, differs as a
    ''' string from PlugVersion, and for which CompareFileVersion returns 1. Tag-beta entries count
    ''' only when beta is True; non-beta entries always count. It returns "" when no entry
    ''' qualifies.
    ''' </summary>
    Public Shared Function CheckUpdateAvailable(ID As String, PlugVersion As String, beta As Boolean) As String
        Try
            For Each pl As clsUpdaterItem In UpdaterPackages.Packages
                If IsHomeSeerInternal(pl) Then Continue For
                If pl.ID = ID Then
                    ' The string inequality skips an identical version before the comparison. For
                    ' example, with beta False, an entry tagged "Beta" is passed over even if its
                    ' version is higher.
                    If pl.Version <> PlugVersion And ((IsBeta(pl) And beta) Or Not IsBeta(pl)) Then
                        If CompareFileVersion(pl.Version, PlugVersion) = 1 Then
                            Return pl.Version
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Uses a prefix match, so tags such as " Beta-2" or "beta release" also count.
    ''' </summary>
    Public Shared Function IsBeta(ui As clsUpdaterItem) As Boolean
        Try
            For Each t In ui.Tags
                If t.ToLower.Trim.StartsWith("beta") Then
                    Return True
                End If
            Next
        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Entries with this tag are skipped by VerifyVersionIsBeta and CheckUpdateAvailable, but
    ''' PlugIcon and PlugShopItem still return them.
    ''' </summary>
    Public Shared Function IsHomeSeerInternal(ui As clsUpdaterItem) As Boolean
        Try
            For Each t In ui.Tags
                If t.ToLower.Trim = "homeseer internal" Then
                    Return True
                End If
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' When IDs are duplicated, the first entry in catalog order wins. Returns "" if there is no
    ''' match.
    ''' </summary>
    Public Shared Function PlugIcon(ID As String) As String
        Try
            For Each pl As clsUpdaterItem In UpdaterPackages.Packages
                If pl.ID = ID Then
                    Return pl.IconFile
                End If
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Returns the catalog's own object, so changes a caller makes to it show up in later lookups.
    ''' Returns Nothing if there is no match.
    ''' </summary>
    Public Shared Function PlugShopItem(ID As String) As clsUpdaterItem
        Try
            For Each pl As clsUpdaterItem In UpdaterPackages.Packages
                If pl.ID = ID Then
                    Return pl
                End If
            Next
        Catch ex As Exception
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Enables or disables a plugin in the plugin settings and then reloads the plugins. It returns
    ''' license error text when licensing fails, and "" in every other case, including an unknown ID
    ''' or a swallowed exception.
    ''' </summary>
    Public Shared Function SetPluginState(ID As String, enable As Boolean) As String
        Try
            Dim pi As Classes.clsPlugInfo = gHSPI.GetCLSPlugin(ID)
            If pi IsNot Nothing Then
                If enable Then
                    ' Level 1 plugins are added without a registration check, and failures from
                    ' AddPlugin are ignored.
                    If pi.AccessLevel = 1 Then
                        Try
                            PluginUtil.pluginSetting.AddPlugin(pi.PluginName, pi.InstanceName)
                        Catch ex As Exception
                        End Try
                    ElseIf (pi.AccessLevel > 1) And (clsRegister.GetRegistrationStatus(pi.PluginName, False, False, pi.HSOwned, pi.ID) = REGISTRATION_MODES.eUnregistered) Then
                        ' An empty result from CreatePluginLicense means the license was obtained.
                        ' Any other text is passed back to the caller as the error detail.
                        Dim Lic As String = Scheduler.clsRegister.CreatePluginLicense(pi.PluginName)
                        If Lic = "" Then
                            Try
                                PluginUtil.pluginSetting.AddPlugin(pi.PluginName, pi.InstanceName)
                            Catch ex As Exception
                            End Try
                        Else
                            Return "There was a problem obtaining a license for this plugin: " & Lic
                        End If
                    Else
                        Try
                            PluginUtil.pluginSetting.AddPlugin(pi.PluginName, pi.InstanceName)
                        Catch ex As Exception
                        End Try
                    End If
                Else
                    PluginUtil.pluginSetting.RemovePlugin(pi.PluginName, pi.InstanceName)
                End If

                ' Reloading plugins and refreshing the web server's assemblies runs after both
                ' enabling and disabling, so that the settings change takes effect. It is skipped
                ' when the ID is unknown.
                gHSPI.InitIOPlugins(True, True)
                gWebServer.UpdateASPHostAssemblies()
            End If
        Catch ex As Exception
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Finds the matching catalog entry and obtains its zip file. It then copies the zip into a
    ''' per-version folder, unzips it, installs the files, removes the zips, rescans for plugins,
    ''' and writes the entry as JSON next to the executable. It returns "" on success and error text
    ''' for most failures.
    ''' </summary>
    Public Shared Function DownloadAndInstall(id As String, version As String) As String
        Try
            Dim zipfile As String = ""
            Dim ui As clsUpdaterItem = Nothing
            Dim found As Boolean
            For Each pl As clsUpdaterItem In UpdaterPackages.Packages
                ui = pl
                If pl.ID = id And pl.Version = version And (pl.UC = 63 Or pl.UC = 47) Then
                    found = True
                    Exit For
                End If
            Next

            If Not found Then
                Return "Error, package not found!"
            End If

            WriteMon(ELogType.Info, "HomeSeer Updater", "Plugin install for " & ui.PackageName & " starting...")

            ' Only the file name part of ZipFile is kept. For example, ".../pkg/Foo_1.2.zip"
            ' becomes Updates4\Zips\Foo_1.2.zip, whatever the remote path.
            zipfile = FixPath(Scheduler.Global_Vars2.gExePath & "\Updates4\Zips\" & IO.Path.GetFileName(ui.ZipFile))


            ' A "//" in ZipFile, as in a URL scheme, selects a download. Otherwise the bare file
            ' name is copied from the process's current directory.
            If ui.ZipFile.Contains("//") Then

                Try
                    'get file
                    Dim WC As New WebClient
                    WC.DownloadFile(ui.ZipFile, zipfile)
                Catch ex As Exception
                    Return "Error downloading update, bad or missing zip file: " & ex.Message
                End Try
            Else
                Try
                    Console.WriteLine("source:" & IO.Path.GetFileName(zipfile))
                    Console.WriteLine("dest  :" & zipfile)

                    ' File.Copy without overwrite throws if the destination already exists, which
                    ' ends up in the error text below.
                    File.Copy(IO.Path.GetFileName(zipfile), zipfile)
                Catch ex As Exception
                    Return "Error copying local file: " & ex.Message
                End Try
            End If

            Dim NewDir As String = ""
            Dim origzip As String = ""

            origzip = IO.Path.GetFileName(ui.ZipFile)
            NewDir = Scheduler.Global_Vars2.gExePath & "\Updates4\" & ui.PackageName & ui.Version

            If Not Directory.Exists(FixPath(Scheduler.Global_Vars2.gExePath & "\Updates4\" & ui.PackageName & ui.Version)) Then
                Try
                    Directory.CreateDirectory(FixPath(Scheduler.Global_Vars2.gExePath & "\Updates4\" & ui.PackageName & ui.Version))
                Catch ex As Exception
                    WriteMon(ELogType.Error, "HomeSeer Updater", "Unable to create directory: " & NewDir & " :" & ex.Message)
                    Return False
                End Try
            End If

            Try
                ' Removes a copy left from an earlier attempt before copying afresh.
                If My.Computer.FileSystem.FileExists(FixPath(NewDir & "\" & origzip)) Then File.Delete(FixPath(NewDir & "\" & origzip))
                ' Checks again that the zip exists in Zips before copying it into the version
                ' folder.
                If Not My.Computer.FileSystem.FileExists(FixPath(Scheduler.Global_Vars2.gExePath & "\Updates4\Zips\" & origzip)) Then
                    Return "Installation of package " & ui.PackageName & " failed.  The installation file '" & origzip & "' does not exist.  Please retry download."
                End If
                FileCopy(FixPath(Scheduler.Global_Vars2.gExePath & "\Updates4\Zips\" & origzip), FixPath(NewDir & "\" & origzip))
            Catch ex As Exception
                Return "Unable to copy ZIP file " & origzip & " :" & ex.Message
            End Try

            Try
                Zip.Updater_UnZipFile(FixPath(NewDir & "\" & origzip), "", True, True, "")
            Catch ex As Exception
                Return "Unzipping package: " & origzip & " :" & ex.Message
            End Try

            ' InstallFiles signals success with Nothing or "". Any other text is appended to the
            ' failure message.
            Dim rslt As String = UpdaterUtils.InstallFiles(NewDir)

            If Not String.IsNullOrEmpty(rslt) Then
                Return "Installation of package " & ui.PackageName & " failed. " & rslt
            End If

            ' Failures while deleting the zips are ignored, because installation has already
            ' finished.
            Try
                File.Delete(FixPath(Scheduler.Global_Vars2.gExePath & "\Updates4\Zips\" & origzip))
                File.Delete(FixPath(NewDir & "\" & origzip))
            Catch
            End Try

            'now make sure to find the interface so we can GetFriendlyName 
            gHSPI.FindInterfaces(True)

            ' This lookup relies on the rescan just above, so that a newly installed plugin can be
            ' found by its ID.
            Dim pi As Classes.clsPlugInfo = gHSPI.GetCLSPlugin(ui.ID)

            Dim settings As New JsonSerializerSettings
            settings.TypeNameHandling = TypeNameHandling.Auto
            ' Both fields are set before serializing so they are stored in the file. For example,
            ' an EXEFile of "HSPI_Foo.exe" produces "HSPI_Foo.exe.json".
            ui.config_version = "3"
            ui.plugin_name = pi.PluginName

            Dim j As String = JsonConvert.SerializeObject(ui, settings)
            File.WriteAllText(FixPath(Scheduler.Global_Vars2.gExePath & "\" & ui.EXEFile & ".json"), j)

            WriteMon(ELogType.Info, "HomeSeer Updater", "Plugin " & ui.PackageName & " installed successfully.")

            Return ""

        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class

''' <summary>
''' Wraps a ResourceManager for "Scheduler.Resources" in the executing assembly, with the culture
''' fixed when the object is constructed.
''' </summary>
Friend Class HSResCode
    Private mvarRM As Resources.ResourceManager = Nothing
    Private mvarCult As System.Globalization.CultureInfo
    Public Sub New(ByVal Cult As System.Globalization.CultureInfo)

        ' A missing culture is fatal, but a failure to create the ResourceManager is only logged.
        ' In that case mvarRM stays Nothing, and every later GS call returns the "Error getting
        ' resource" text.
        If Cult Is Nothing Then
            Throw New Exception("The Culture information MUST be supplied when initializing this class.")
        End If

        mvarCult = Cult

        Try
            mvarRM = New Resources.ResourceManager("Scheduler.Resources", Reflection.Assembly.GetExecutingAssembly())
        Catch ex As Exception
            WriteMon("Startup", "Error starting Resource Manager - messages may not display properly: " & ex.Message, "", 1, "Initializer of HSResCode", 0, True, 0, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Returns "" for Nothing or empty input. A missing resource set returns the tag name itself. A
    ''' key not found in an existing set makes GetString return Nothing.
    ''' </summary>
    Public Function GS(ByRef TagName As String) As String
        'GS: GetString...

        If TagName Is Nothing Then
            Return ""
        End If

        If StringIsNullOrEmpty(TagName) Then
            Return ""
        End If

        Try
            GS = mvarRM.GetString(TagName, mvarCult)
        Catch ex As Resources.MissingManifestResourceException
            GS = TagName
        Catch ex As Exception
            GS = "Error getting resource: " & ex.Message
        End Try
    End Function

End Class
End Namespace
