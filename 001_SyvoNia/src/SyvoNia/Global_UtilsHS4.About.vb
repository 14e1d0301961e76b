' Builds the name/value rows of a system information page and exposes small helpers that a web
' front end reads: script and media file listings, script text, location lists and per-user filter
' selections. about_info is the main routine; each row is created as a new about_item, filled, and
' added to one list in a fixed order, with most rows wrapped in their own Try so one failing
' source drops only that row. The shared state property holds the current request's StateObject,
' and about_info and the location helpers read the user name and remote address from it, so it
' must be set before they are called. The filter helpers look up the current user in FiltersList
' and fall back to empty lists or False when there is no entry.
Imports System.Net
Imports System.Web
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Partial Friend Module Global_UtilsHS4

	Partial Public NotInheritable Class functions


        ''' <summary>
        ''' Returns the rows in display order. When full is False only the basic rows are produced;
        ''' when True it also adds license ID, subscription details, user access, client and WAN
        ''' addresses, last event, unique script count and speaker clients. An exception outside the
        ''' inner Try blocks ends collection early, but the rows gathered so far are still returned.
        ''' </summary>
        Public Shared Function about_info(full As Boolean) As List(Of about_item)
            
            Dim info As New List(Of about_item)

            Try
                Dim t_info As about_item
                Dim ui_items As String

                t_info = New about_item
                t_info.name = "Date/time"
                Try
                    Dim l_name as string
                    ' Picks the daylight or standard zone name to match the current local time, so
                    ' the label agrees with the time shown beside it.
                    If Now.IsDaylightSavingTime Then
                        l_name = TimeZone.CurrentTimeZone.DaylightName
                    Else
                        l_name = TimeZone.CurrentTimeZone.StandardName
                    End If
                    
                    t_info.value = Now.ToString & " " & l_name
                    
                    info.Add(t_info)
                Catch ex As Exception
                End Try

                t_info = New about_item
                t_info.name = "Version"
                Try
                    Dim Ver As String = GetAssemblyFileVersion
                    ' The value reads as edition, the word "Edition", then the file version, with
                    ' " (Linux)" appended as fixed text.
                    t_info.value = clsRegister.GetHSEditionString() & " Edition " & Ver
                    t_info.value &= " (Linux)"
                    info.Add(t_info)
                Catch ex As Exception

                End Try

                t_info = New about_item
                t_info.name = "MONO Version"
                Try
                    Dim Ver As String = RunLinuxCommand("mono --version")
                    Ver = Ver.Substring(0, Ver.IndexOf("Copyright"))
                    t_info.value = Ver
                Catch ex as exception
                    Console.WriteLine("Error running Linux command: " & ex.Message)
                End Try
                info.Add(t_info)

                t_info = New about_item
                t_info.name = "License"
                Try
                    ' The status is fetched again for the trial check, so up to two calls are
                    ' made. Any status other than registered or trial reads "Unlicensed".
                    If clsRegister.GetRegistrationStatus("hs4") = HomeSeerAPI.Enums.REGISTRATION_MODES.RegistrationStatusRegistered Then
                        t_info.value = "Registered"
                    ElseIf clsRegister.GetRegistrationStatus("hs4") = HomeSeerAPI.Enums.REGISTRATION_MODES.RegistrationStatusTrial Then
                        t_info.value = "Trial Mode With " & clsRegister.DaysLeftOnTrial("hs4").ToString & " days left"
                    Else
                        t_info.value = "Unlicensed"
                    End If
                    info.Add(t_info)
                Catch ex As Exception

                End Try

                If full Then
                    t_info = New about_item
                    t_info.name = "License ID"
                    ' Unlike most rows, this lookup has no inner Try, so a failure here ends the
                    ' whole list at the outer Catch.
                    t_info.value = clsRegister.GetLicenseID("hs4") 
                    info.Add(t_info)
                End If

                Dim SubscriptionGood As Boolean = False
                If full Then
                    t_info = New about_item
                    t_info.name = "MyHS Subscription"
                    Try
                        ' Requests the subscription, then reads SubscriptionReturn; Nothing means
                        ' there is no subscription data. SubscriptionGood gates the detail rows
                        ' below, which dereference SubscriptionReturn without checking it.
                        myhs.MyHSConnection.SubscriptionRequest(True)
                        If myhs.MyHSConnection.SubscriptionReturn Is Nothing Then
                            t_info.value = "Unavailable"
                        Else
                            SubscriptionGood = True
                        End If
                    Catch ex As Exception
                        t_info.value = "Unavailable"
                    End Try
                    If SubscriptionGood Then t_info.value = myhs.MyHSConnection.SubscriptionReturn.Name
                    info.Add(t_info)
                End If

                If full AndAlso SubscriptionGood Then
                    t_info = New about_item
                    t_info.name = "MyHS Subscription Backup Interval"
                    ' With NoBackup only the interval and camera rows are shown. Any other
                    ' interval also adds the backup time, and Monthly additionally adds the day
                    ' from BackupIntervalValue.
                    If myhs.MyHSConnection.SubscriptionReturn.BackupInterval = ConnectionInfo.eBackupInterval.NoBackup Then
                        t_info.value = "No Backup"
                    Else
                        t_info.value = myhs.MyHSConnection.SubscriptionReturn.BackupInterval.ToString
                    End If
                    info.Add(t_info)

                    t_info = New about_item
                    t_info.name = "MyHS Subscription Max Cameras"
                    t_info.value = myhs.MyHSConnection.SubscriptionReturn.Cameras.ToString
                    info.Add(t_info)

                    If myhs.MyHSConnection.SubscriptionReturn.BackupInterval = ConnectionInfo.eBackupInterval.NoBackup Then
                    Else
                        t_info = New about_item
                        t_info.name = "MyHS Subscription Backup Time"
                        t_info.value = myhs.MyHSConnection.SubscriptionReturn.BackupIntervalTime
                        info.Add(t_info)

                        If myhs.MyHSConnection.SubscriptionReturn.BackupInterval = ConnectionInfo.eBackupInterval.Monthly Then
                            t_info = New about_item
                            t_info.name = "MyHS Subscription Backup Day"
                            t_info.value = myhs.MyHSConnection.SubscriptionReturn.BackupIntervalValue.ToString
                            info.Add(t_info)
                        End If
                    End If
                End If

                t_info = New about_item
                t_info.name = "Confguration File"
                t_info.value = gConfigFilename
                info.Add(t_info)

                t_info = New about_item
                t_info.name = "Uptime"
                t_info.value = GetSystemUpTime()
                info.Add(t_info)

                If full Then
                    t_info = New about_item
                    t_info.name = "User/Access"
                    Try
                        ' The checks run in the order 1, 2, 8 and the first that passes sets the
                        ' label, so a user passing more than one check is shown with the earliest
                        ' match.
                        If CheckUserAccess(1) Then
                            t_info.value = state.UserName & " (Guest)"
                        ElseIf CheckUserAccess(2) Then
                            t_info.value = state.UserName & " (Admin)"
                        ElseIf CheckUserAccess(8) Then
                            t_info.value = state.UserName & " (Normal)"
                        Else
                            t_info.value = state.UserName & " (UNKNOWN)"
                        End If
                        info.Add(t_info)
                    Catch ex As Exception
                    End Try
                End If

                t_info = New about_item
                t_info.name = "Lan IP"
                t_info.value = gHostIP & " (" & gThisHostName & ")"
                info.Add(t_info)

                If full Then
                    t_info = New about_item
                    t_info.name = "Client IP"
                    Try
                        Dim h As New IPHostEntry
                        ' Reverse lookup of the caller's address; if it throws, the Client IP row
                        ' is left out.
                        h = Dns.GetHostEntry(state.remoteip)
                        t_info.value = state.remoteip.ToString & " (" & h.HostName & ")"
                        info.Add(t_info)
                    Catch ex As Exception
                    End Try


                    t_info = New about_item
                    t_info.name = "WAN IP"


                    Dim WANIP As String = ""
                    ' GetMyWANIP may return blank text, which selects the note branch below or no
                    ' row at all.
                    WANIP = GetMyWANIP()

                    ' The WAN row is added when the lookup returns non-blank text and the
                    ' reverse DNS lookup succeeds, or with a note when the lookup is blank and
                    ' both services are disabled. Any exception drops the row.
                    If WANIP.Trim.Length > 0 Then

                        Try
                            Dim h1 As New IPHostEntry
                            h1 = Dns.GetHostEntry(WANIP)
                            t_info.value = WANIP & " (" & h1.HostName & ")"
                            info.Add(t_info)
                        Catch ex As Exception
                        End Try
                    ' Not binds only to gMyHomeSeerEnabled, so the note is shown when
                    ' MyHS is disabled and the find service is disabled.
                    ElseIf Not gMyHomeSeerEnabled And gDisableFindService Then
                        t_info.value &= " Unable to get WAN IP, MyHS and Find service disabled in setup"
                        info.Add(t_info)
                    End If
                End If

                t_info = New about_item
                t_info.name = "Device Count"
                t_info.value = DeviceListSL.Count.ToString
                info.Add(t_info)

                t_info = New about_item
                t_info.name = "Event Count"
                t_info.value = EventManager.Count.ToString
                info.Add(t_info)

                If full Then
                    t_info = New about_item
                    t_info.name = "Last Event Ran"
                    ' Starts at DateTime.MinValue so any event that has ever triggered is later.
                    ' With no events or no triggers the value becomes ", Ran at " followed by the
                    ' minimum date.
                    Dim l_dte As DateTime = DateTime.MinValue
                    Dim l_event As String = ""

                    Try
                        For Each evLoop As EventClass In EventManager.GetEvents()
                            If evLoop Is Nothing Then Continue For
                            ' DateDiff(second, trigger, current best) is negative when the trigger
                            ' is later than the best so far. For example, with the best at 10:00,
                            ' an event at 10:05 gives -300 and replaces it, while one at 09:00
                            ' gives 3600 and is skipped.
                            If DateDiff(DateInterval.Second, evLoop.Last_Trigger_Time, l_dte) < 0 Then
                                l_dte = evLoop.Last_Trigger_Time
                                l_event = evLoop.EvGroup.Group & " : " & evLoop.Name
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                    t_info.value = l_event & ", Ran at " & l_dte.ToString
                    info.Add(t_info)

                    ' Keys are lower-cased script names, so names differing only in case count
                    ' once; the value keeps the first spelling seen.
                    Dim uniqueScripts As New SortedList
                    Dim l_script As String = ""

                    Try
                        For Each evLoop As EventClass In EventManager.GetEvents()
                            If evLoop Is Nothing Then Continue For

                            'go through the event actions
                            Dim oEvActs() As EvAct_BASE
                            oEvActs = evLoop.GetEventActions
                            Dim Iacts As Integer = 0
                            While Iacts < oEvActs.Length
                                Dim s As EvAct_BASE = oEvActs(Iacts)
                                If s.Action_Type = ACTION_TYPE.HS_Script Then
                                    Dim sc As EvACT_SCRIPT = s
                                    ' Script actions whose text starts with "&" are not counted.
                                    If Left(sc.script.Trim, 1) <> "&" Then
                                        l_script = sc.script
                                        ' Strips any argument part: "Lights.vb(Main)" has "(" at
                                        ' position 10, leaving "Lights.vb". When there is no "(",
                                        ' InStr returns 0 and the whole text is kept.
                                        Dim pos As Int16 = InStr(sc.script, "(")
                                        If pos Then l_script = Mid(l_script, 1, pos - 1)
                                        If Not uniqueScripts.ContainsKey(l_script.ToLower) Then
                                            uniqueScripts.Add(l_script.ToLower, l_script)
                                        End If
                                    End If
                                End If
                                Iacts += 1
                            End While
                        Next
                    Catch ex As Exception
                    End Try

                    t_info = New about_item
                    t_info.name = "# of unique event scripts"
                    t_info.value = uniqueScripts.Count.ToString
                    info.Add(t_info)

                    t_info = New about_item
                    t_info.name = "Connected Speaker Clients"
                    ' The row appears only when at least one remote host is registered. Hosts
                    ' marked invalid are skipped, and entries are joined with ", ". The value
                    ' contains "&nbsp;", so it is meant to be shown as HTML.
                    If gSpeech.REMSpeech.RemoteHostsListCount() > 0 Then
                        Try
						    Dim aRemoteHost As New HomeSeerAPI.RemoteHost()
						    Dim cHosts As String = ""
						    ' Walks clsREMSpeech.RemoteHostsList by index up to UBound; each valid
						    ' host adds text like "name&nbsp;(ip):instance".
						    For i As Integer = 0 To UBound(clsREMSpeech.RemoteHostsList)
							    aRemoteHost = clsREMSpeech.RemoteHostsList(i)
							    If aRemoteHost.valid = False Then Continue For
							    If cHosts.Length > 0 Then cHosts &= ", "
							    cHosts &= aRemoteHost.hostname & "&nbsp;(" & aRemoteHost.ipaddr & "):" & aRemoteHost.instance
						    Next
						    t_info.value = cHosts
                            info.Add(t_info)
                        Catch ex As Exception
                        End Try
                    End If
                End If

                t_info = New about_item
                t_info.name = "Plugins Enabled"
                ui_items = PluginUtil.pluginSetting.GetList()
                ' The row is omitted when GetList returns only whitespace.
                If Len(ui_items.Trim) > 0 Then
                    t_info.value = ui_items
                    info.Add(t_info)
                End If

                t_info = New about_item
                t_info.name = "Modules/Threads"
                Try
                    Dim myProcess As System.Diagnostics.Process
                    myProcess = Process.GetCurrentProcess
                    t_info.value = myProcess.Modules.Count.ToString & " Modules, " & myProcess.Threads.Count.ToString & " Threads"
                    info.Add(t_info)
                Catch ex As Exception
                End Try
                Dim workerThreads, completionPortThreads As Integer
                ' Only the available worker thread count is shown; the completion port count is
                ' read but not displayed.
                Threading.ThreadPool.GetAvailableThreads(workerThreads, completionPortThreads)
                t_info = New about_item
                t_info.name = "Available Threads"
                t_info.value = workerThreads.ToString()
                info.Add(t_info)

                t_info = New about_item
                t_info.name = "HomeSeer Memory Used"
                Try
                    Dim myProcess As System.Diagnostics.Process
                    myProcess = Process.GetCurrentProcess

                    ' WorkingSet64 is the physical memory of this process, formatted by MakeKMG
                    ' with "bytes" appended.
                    t_info.value = MakeKMG(myProcess.WorkingSet64) & "bytes"
                    info.Add(t_info)
                Catch ex As Exception
                End Try

                t_info = New about_item
                t_info.name = "Plugin Memory Used"
                Try
                    Dim processList() As System.Diagnostics.Process
                    processList = Process.GetProcesses()
                    Dim tmpStr As String
                    Dim ProcTotal As Int64 = 0, ProcCount As Int16 = 0
                    Dim ProcTotalInternal As Int16 = 0
                    Dim ProcCountInternal As Int64 = 0
                    Dim ProcTotalExternal As Int64 = 0
                    For y As Int16 = 0 To UBound(processList)
                        ' Counts every running process whose trimmed, upper-cased name starts with
                        ' "HSPI_" or "HSPI#", summing their working sets. The row appears only
                        ' when at least one matches, and the text is singular for exactly one.
                        If processList(y).ProcessName.Trim.ToUpper.StartsWith("HSPI_") Or processList(y).ProcessName.Trim.ToUpper.StartsWith("HSPI#") Then
                            ProcTotalExternal += processList(y).WorkingSet64
                            ProcCount += 1
                        End If
                    Next
                    If ProcCount > 0 Then
                        tmpStr = ""
                        If ProcCount = 1 Then
                            tmpStr = ProcCount.ToString & " EXE Plug-In using "
                        Else
                            tmpStr = ProcCount.ToString & " EXE Plug-Ins using "
                        End If
                        t_info.value = tmpStr
                        t_info.value &= MakeKMG(ProcTotalExternal) & "bytes"
                        info.Add(t_info)
                    End If
                Catch ex As Exception
                End Try
                Try
                    Dim l_plugin_installed As New Text.StringBuilder
                    Dim l_installed As List(Of plug_item) = plugins_installed()

                    If Not l_installed Is Nothing Then

                        For Each plugin As plug_item In l_installed
                            ' Each entry is "Name Version" followed by a comma; the trailing comma
                            ' is trimmed afterward, so two entries give "A 1.0,B 2.0". The row is
                            ' added even when nothing is installed, with an empty value.
                            l_plugin_installed.Append(plugin.Name & " " & plugin.Version)
                            l_plugin_installed.Append(",")
                        Next
                    End If

                    Dim installed As String = l_plugin_installed.ToString
                    installed = installed.TrimEnd(","c)

                    t_info = New about_item
                    t_info.name = "Plugins Installed"
                    t_info.value = installed
                    info.Add(t_info)

                Catch ex As Exception
                End Try

                Try
                    t_info = New about_item
                    t_info.name = "Disk Size"
                    ' Divides a byte count by 2^30 and formats to two decimals, so 53687091200
                    ' gives "50.00GB".
                    t_info.value = (gLinuxDiskSize / 1073741824).ToString("N2") & "GB"
                    info.Add(t_info)
                Catch ex As Exception
                End Try

            Catch ex As Exception
            End Try

            Return info

        End Function

		''' <summary>
		''' Returns bare file names, not paths, from the scripts folder under gExePath. If the
		''' folder cannot be read, the inner Catch leaves the list empty; only an outer failure
		''' would return Nothing.
		''' </summary>
		Public Shared Function list_script_files() As List(Of String)

			Try
				Dim l_script_files As New List(Of String)

				Try

					Dim di As New IO.DirectoryInfo(FixPath(gExePath & "\scripts"))
					Dim aryFi As IO.FileInfo() = di.GetFiles("*")
					Dim fi As IO.FileInfo

					For Each fi In aryFi
						l_script_files.Add(fi.Name)
					Next


				Catch ex As Exception

				End Try


				Return l_script_files
			Catch ex As Exception
			End Try
		End Function

		''' <summary>
		''' Shared, so one StateObject is seen by every caller; about_info, locations and locations2
		''' read UserName and remoteip from it.
		''' </summary>
		Public Shared Property state As Scheduler.StateObject


		''' <summary>
		''' Returns a script's contents, or "" when the name ends in ".vben" (any case), resolves
		''' outside the scripts folder, the file does not exist, or reading fails.
		''' </summary>
		Public Shared Function script_text(ByVal filename As String) As String

			Try

                If filename.ToLower.EndsWith(".vben") Then Return ""

				Dim file As String
				Dim baseDir As String = System.IO.Path.GetFullPath(FixPath(gExePath & "\scripts"))
				' The trailing separator keeps a sibling folder such as "scripts2" from matching
				' the prefix test.
				If Not baseDir.EndsWith(System.IO.Path.DirectorySeparatorChar) Then baseDir &= System.IO.Path.DirectorySeparatorChar
				' GetFullPath resolves ".." segments first, so a name like "..\x" ends up outside
				' baseDir and is rejected by the ordinal prefix check.
				file = System.IO.Path.GetFullPath(FixPath(gExePath & "\scripts\" & filename))
				If Not file.StartsWith(baseDir, StringComparison.Ordinal) Then Return ""
				If System.IO.File.Exists(file) = True Then
					Return System.IO.File.ReadAllText(file)
				End If

			Catch ex As Exception

			End Try
			Return ""

		End Function

        ''' <summary>
        ''' Same as list_script_files for the Media folder, but the list is created outside the Try,
        ''' so it is never Nothing; a missing folder gives an empty list.
        ''' </summary>
        Public Shared Function list_audio_files() As List(Of String)
            Dim l_audio_files As New List(Of String)

            Try
                Dim di As New IO.DirectoryInfo(FixPath(gExePath & "\Media"))
                Dim aryFi As IO.FileInfo() = di.GetFiles("*")
                Dim fi As IO.FileInfo

                For Each fi In aryFi
                    l_audio_files.Add(fi.Name)
                Next

            Catch ex As Exception

            End Try

            Return l_audio_files
        End Function


        ''' <summary>
        ''' If reading the count throws, the function falls through and returns 0, the Integer
        ''' default.
        ''' </summary>
        Public Shared Function device_count_unfiltered() As Integer

            Try
                Return DeviceListSync.Count

            Catch ex As Exception
            End Try
        End Function


        ''' <summary>
        ''' The getter asks clsRegister on every read; the setter discards the value, so assignments
        ''' have no effect.
        ''' </summary>
        Public Shared Property system_type As clsRegister.editions
            Get
                Return clsRegister.GetHSEdition()
            End Get
            Set(value As clsRegister.editions)
            End Set
        End Property

        Public Shared Property user_agent As String

        Public Shared Property setup_tab_selected_id As String

        Public Shared Property Initialized As Boolean


        Public Shared Function location1_display_first() As Boolean
            Return bLocationFirst
        End Function

        Public Shared Function use_location2() As Boolean
            Return bUseLocation2
        End Function

        Public Shared Function location_name() As String
            Return gLocLabel
        End Function
        Public Shared Function location2_name() As String
            Return gLocLabel2
        End Function
        ''' <summary>
        ''' SetLocationsList fills three sorted lists for the current user; this returns the first
        ''' list's values in key order. An empty list gives a zero-length array through ReDim(-1),
        ''' and an exception gives Nothing.
        ''' </summary>
        Public Shared Function locations() As String()
            Try
                Dim tmpList As New SortedList, tmpList2 As New SortedList, tmpList3 As New SortedList, l_list() As String
                SetLocationsList(tmpList, tmpList2, tmpList3, state.UserName, False)
                ReDim l_list(tmpList.Count - 1)
                tmpList.Values.CopyTo(l_list, 0)
                Return l_list
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Same call as locations, but returns the values of the second list.
        ''' </summary>
        Public Shared Function locations2() As String()
            Try
                Dim tmpList As New SortedList, tmpList2 As New SortedList, tmpList3 As New SortedList, l_list() As String
                SetLocationsList(tmpList, tmpList2, tmpList3, state.UserName, False)
                ReDim l_list(tmpList2.Count - 1)
                tmpList2.Values.CopyTo(l_list, 0)
                Return l_list
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' A missing filter entry for the user throws inside Try and yields a new empty list
        ''' instead.
        ''' </summary>
        Public Shared Function selected_location2() As List(Of String)
            Try
                Return FiltersList.Item(user).selected_location2
            Catch
            End Try
            Return New List(Of String)
        End Function
        Public Shared Function selected_location() As List(Of String)
            Try
                Return FiltersList.Item(user).selected_location
            Catch
            End Try
            Return New List(Of String)
        End Function

        ''' <summary>
        ''' A missing session key throws and the function returns 0.
        ''' </summary>
        Public Shared Function total_devices_features(session as string) As Integer
            Try
                Return SessionsList(session).TotalDevicesFeatures
            Catch
            End Try
        End Function

        Public Shared Function selected_group_filter() As List(Of String)
            Try
                Return FiltersList.Item(user).selected_group_filter
            Catch
            End Try
            Return New List(Of String)
        End Function

        ''' <summary>
        ''' True only when the user has a filter entry and its group list contains groupid; any
        ''' lookup failure gives False.
        ''' </summary>
        Public Shared Function check_group_in_filter(groupid As String) As Boolean
            Try
                If FiltersList(user).selected_group_filter.Contains(groupid) Then Return True
            Catch
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Same pattern as check_group_in_filter, applied to the referencing-device selection.
        ''' </summary>
        Public Shared Function check_device_ref_in_filter(ref As String) As Boolean
            Try
                If FiltersList(user).selected_referencing_devices.Contains(ref) Then Return True
            Catch
            End Try
            Return False
        End Function

        Public Shared Function selected_referencing_devices() As List(Of String)
            Try
                Return FiltersList.item(user).selected_referencing_devices
            Catch
            End Try
            Return New List(Of String)
        End Function

    End Class

End Module
End Namespace
