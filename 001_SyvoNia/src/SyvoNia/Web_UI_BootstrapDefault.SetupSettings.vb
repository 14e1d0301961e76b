Imports System.Collections.Specialized
Imports System.Web
Imports HomeSeerAPI
Imports Scheduler

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder


    ''' <summary>
    ''' Handles the settings page actions chosen by the action query parameter. These include
    ''' dashboard and stylesheet choice, webhooks, importing HS3 events, repairing device parent and
    ''' child links, and saving settings. When saving, only changed known settings are applied, with
    ''' network, WiFi, plugin, IP block and MyHomeSeer values each routed to their own handlers.
    ''' Exceptions are only written to the console.
    ''' </summary>
    Private Sub SetupJustSettings(ByRef state As StateObject, ByVal querystring As String)
        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)
        Dim action As String = parts("action")

        Try
            Select Case action
                Case "enable_disable_dhcp"
                    'add a command to show all input which are not related to LAN IP settings
                    pageCommands.Add("popmessage", "Click Save show/hide more settings")
                Case "default_dashboard"
                    Try
                        ' Any exception from storing the dashboard is ignored, and the page
                        ' refreshes regardless.
                        setVar("Settings", "gDefaultDashboard", parts("dashboard"))
                    Catch ex As Exception
                    End Try
                    pageCommands.Add("REFRESH", "True")
                Case "switch_stylesheet"
                    Try
                        Dim file As String = parts("file")
                        ' Both paths are resolved with GetFullPath, so ".." segments are collapsed
                        ' before the prefix check. For example, "dark.css" resolves inside the
                        ' html folder and is accepted if it exists, while "../x.css" resolves
                        ' outside it and is rejected.
                        Dim htmlDir As String = IO.Path.GetFullPath(FixPath(gExePath & "\html\"))
                        Dim fullPath As String = IO.Path.GetFullPath(FixPath(gExePath & "\html\" & file))
                        If fullPath.StartsWith(htmlDir, StringComparison.Ordinal) AndAlso IO.File.Exists(fullPath) Then
                            gStyleSheetFile = file
                            setVar("Settings", "gStyleSheetFile", file)
                        Else
                            WriteMon("Error", "Stylesheet " & file & " does not exist, not changing style.")
                        End If
                    Catch ex As Exception
                    End Try
                    pageCommands.Add("REFRESH", "TRUE")
                Case "delete_webhook"
                    Try
                        If Not StringIsNullOrEmpty(parts("index")) Then
                            ' The index is the list position of the webhook. A non-numeric or
                            ' out-of-range index throws and is ignored, so nothing is removed or
                            ' saved.
                            Dim WebHookIndex As Integer = Convert.ToInt32(parts("index"))
                            WebHookList.Remove(WebHookList(WebHookIndex))
                            WebHookSave()
                            pageCommands.Add("REFRESH", "TRUE")
                        End If
                    Catch ex As Exception
                    End Try
                Case "import_events"
                    'rebuild and import all events from hs3 exported event database files
                    Try
                        Dim g_json, e_json, filename As String
                        Dim EventGroups As List(Of Scheduler.Classes.EventGroup)
                        Dim NewEvents As List(Of Scheduler.Classes.EventClass)
                        filename = FixPath(gExePath & "\html\event_groups.json")
                        ' Each precondition failure queues a warning and uses Exit Try to abandon
                        ' the import before anything is changed.
                        If Not IO.File.Exists(filename) Then pageCommands.Add("popwarningmessage", "Missing event_groups.json file!") : Exit Try
                        g_json = IO.File.ReadAllText(filename)
                        filename = FixPath(gExePath & "\html\events.json")
                        If Not IO.File.Exists(filename) Then pageCommands.Add("popwarningmessage", "Missing events.json file!") : Exit Try
                        e_json = IO.File.ReadAllText(filename)
                        If g_json = "" Or e_json = "" Then
                            pageCommands.Add("popwarningmessage", "JSON files are empty!")
                            Exit Try
                        End If
                        ' Both groups and events are parsed before any existing event is touched,
                        ' so a parse failure leaves the current events as they were.
                        EventGroups = HSDB.ImportEventGroupsFromHS3(g_json)
                        If EventGroups Is Nothing Then
                            pageCommands.Add("popwarningmessage", "Failed to load groups!")
                            Exit Try
                        End If

                        NewEvents = HSDB.ImportEventsFromHS3File(e_json)
                        If NewEvents Is Nothing Then
                            pageCommands.Add("popwarningmessage", "Failed to load events!")
                            Exit Try
                        End If
                        ' Existing events are removed before the groups are set and the events are
                        ' added. The imported set therefore replaces all events rather than being
                        ' merged with them.
                        EventManager.RemoveAllEventsIHopeYouKnowWhatYouAreDoing()
                        EventManager.DBSetGroups(EventGroups.ToArray())
                        For Each ev As Scheduler.Classes.EventClass In NewEvents
                            EventManager.AddEvent(ev, True)
                        Next
                        pageCommands.Add("popwarningmessage", "Events have been imported.")
                    Catch ex As Exception
                        pageCommands.Add("popwarningmessage", "Error importing events: " & ex.Message)
                    End Try
                Case "fix_parent_child"
                    Labs.FixParentChild()
                    pageCommands.Add("popmessage", "Devices have been repaired, restart system and check startup log for warnings")
                Case "save_settings"
                    Dim setting As String = ""
                    Dim SettingValue As String = ""
                    Dim form As String = ""
                    Dim DNSSettingChanged As Boolean = False
                    Dim WiFiSettingsChanged As Boolean = False
                    Dim EthSettingsFailed As Boolean = False

                    'zero through length-1
                    For i As Integer = 0 To parts.Count() - 1
                        setting = parts.GetKey(i)
                        SettingValue = parts(setting).Trim()
                        'go through some special cases
                        Select Case setting
                            Case "select_tts_voice"
                                ' The "select voice" placeholder and empty choices are ignored.
                                ' When a real voice is chosen, the last cached speech file is
                                ' deleted, and any failure of that delete is ignored.
                                If SettingValue.Trim <> "" And SettingValue.Trim.ToLower <> "select voice" Then
                                    setVar("Settings", "gHSTouchTTSVoice", SettingValue)
                                    If HST_Server.last_speech_file <> "" Then
                                        Try
                                            IO.File.Delete(HST_Server.last_speech_file)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                            ' Each non-empty webhook field adds a device status webhook and saves
                            ' the list. Continue For skips the generic handling, while
                            ' select_tts_voice falls through to it.
                            Case "webhook"
                                'add the webhook to dictionary
                                If SettingValue.Trim <> "" Then
                                    Dim Hook As New WebHook
                                    Hook.HookType = WebHookType.DeviceStatusValue
                                    Hook.url = SettingValue
                                    WebHookList.Add(Hook)
                                    WebHookSave()
                                End If
                                Continue For
                        End Select
                        'Check if this is a known setting.
                        If Not checkIsVar(setting) Then
                            Console.WriteLine("Cannot find setting " & setting)
                            Continue For
                        End If
                        'further special cases
                        If SettingValue.ToLower = "on" Then SettingValue = "True"
                        Dim OldValue = getVar(setting)
                        Dim SettingIsCriticalSetting = False
                        Dim SettingChangeNeedsHsRestart = False
                        ' Only values that differ from the stored value are applied. Despite the
                        ' variable name, nothing here restarts the system.
                        If OldValue <> SettingValue Then
                            SettingChangeNeedsHsRestart = True
                        End If

                        If SettingChangeNeedsHsRestart Then
                            Select Case setting
                                ' Ethernet changes are posted one setting at a time. A failure
                                ' sets a flag so that one warning is shown after the loop.
                                Case "gIPAddress", "gIPGateway", "gIPSubnetMask", "gEthDHCP", "gIPDNS"
                                    Try
                                        DNSSettingChanged = True
                                        LinuxNetwork.PostEthernetSettingsChange(setting, SettingValue, True, Me)
                                    Catch ex As Exception
                                        EthSettingsFailed = True
                                        Console.WriteLine("Error posting Ethernet setting: " & ex.Message)
                                    End Try
                                Case "gWIFISSID", "gWIFISecurity", "gWIFIPhrase", "gWIFIDHCP", "gWIFIIPAddress", "gWIFIIPSubnetMask", "gWIFIIPGateway", "gWIFIIPDNS"
                                    Try
                                        WiFiSettingsChanged = True
                                        DNSSettingChanged = True
                                        ' False as the last argument posts a single WiFi setting
                                        ' without switching. The switchover happens once after the
                                        ' loop, when all WiFi values have been posted.
                                        LinuxNetwork.PostWIFISettingsChange(setting, SettingValue, True, Me, False)
                                    Catch ex As Exception
                                        Console.WriteLine("Error posting WIFI setting: " & ex.Message)
                                    End Try
                                Case "speakeruser", "speakerpass"                      'updating a regular var
                                    setVar("Settings", setting, SettingValue)
                                Case "weatherapikey", "screenpasscode"                      'updating a plugin var
                                    ' These settings are written to velbeVan.ini rather than to
                                    ' the default settings store.
                                    setVar("Settings", setting, SettingValue, True, "velbeVan.ini")
                                Case "gHSTouchEnabled"
                                    setVar("Settings", setting, SettingValue, True, "velbeVan.ini")
                                Case "IPBlock_Enabled", "IPBlock_BlockTimeMinutes", "IPBlock_Failures", "IPBlock_Fail_IntervalSeconds"
                                    ' IP blocking settings are kept in their own IPBlock section.
                                    setVar("IPBlock", setting, SettingValue)
                                Case Else
                                    setVar("Settings", setting, SettingValue)
                                    Select Case setting
                                        Case "gMyHomeSeerEnabled", "gWebPageTitle"
                                            ' MyHomeSeer is restarted according to its current
                                            ' enabled state, and changing the page title triggers
                                            ' the same restart.
                                            If gMyHomeSeerEnabled = True Then
                                                gPISC_Ref.MyHSStartStop(True, False)
                                            Else
                                                gPISC_Ref.MyHSStartStop(False, False)
                                            End If
                                        Case "gDisableFindService"
                                            ' gDisableFindService works inversely: disabling find
                                            ' service turns MyHomeSeer off and enabling it turns
                                            ' MyHomeSeer back on, and both are stored and applied
                                            ' immediately.
                                            If SettingValue.ToLower() = "true" Then
                                                gMyHomeSeerEnabled = False
                                                setVar("Settings", "gMyHomeSeerEnabled", "False")
                                                gPISC_Ref.MyHSStartStop(False, False)
                                            Else
                                                gMyHomeSeerEnabled = True
                                                setVar("Settings", "gMyHomeSeerEnabled", "True")
                                                gPISC_Ref.MyHSStartStop(True, False)
                                            End If
                                    End Select
                            End Select
                            Select Case setting
                                ' Changing SSL reuses the DNS flag only so that the restart notice
                                ' below is shown.
                                Case "gWebSvrSSLEnabled"
                                    DNSSettingChanged = True
                            End Select
                        End If
                    Next

                    ' The switchover runs once after all WiFi fields have been posted
                    ' individually, with empty values and True as the last argument.
                    If WiFiSettingsChanged Then
                        ' cause wifi switchover and wait
                        LinuxNetwork.PostWIFISettingsChange("", "", True, Me, True)
                    End If

                    If DNSSettingChanged Then
                        pageCommands.Add("popmessage", "The system may need to be restarted before any settings will take effect.")
                    End If

                    If EthSettingsFailed Then
                        pageCommands.Add("popwarningmessage", "One or more Ethernet settings could not be saved.")
                    End If

                    'check for special form cases
                    form = parts("form")
                    ' Saving the email form re-initialises the POP client so that the new mail
                    ' settings are picked up.
                    Select Case form
                        Case "emailform"
                            Global_Vars2.gPOPMail.InitPOPClient()
                    End Select


                    pageCommands.Add("REFRESH", "True")
                Case "cancel"
                    'Remove any changes that were not saved.
                    pageCommands.Add("REFRESH", "True")
            End Select
        Catch ex As Exception
            ' Errors are only written to the console, so the user sees no warning and the page is
            ' not refreshed.
            Console.WriteLine("Error in SetupJustSettings: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
