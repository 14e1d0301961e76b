' Keeps a cache of which devices each HomeSeer event refers to, and offers the per-user filter,
' session and text-encoding helpers the web pages use. DevicesInEventsCacheInit starts a
' background thread that polls a rebuild flag once a second; a full rebuild clears the cache and
' scans every device against every event. UpdateSingleEventCacheItem refreshes one event on its
' own thread, or asks for a full rebuild while one is running. Rebuilds and single-event updates
' both hold DevicesInEventsCacheLock. The lookup functions only read the cache and key on the
' shared user property.
#Region "Imports"
Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web
Imports HomeSeerAPI
Imports Microsoft.VisualBasic.Logging
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes

#End Region

Namespace SyvoNia
Partial Module Global_UtilsHS4

    Partial Class functions

        ''' <summary>
        ''' Reports whether any cached event in the group refers to one of the user's selected
        ''' devices. An empty selection means no filter, so every group passes, and any error also
        ''' returns True.
        ''' </summary>
        Public Shared Function check_device_referenced_in_group(groupid As String) As Boolean
            Try
                If FiltersList(user).selected_referencing_devices.Count = 0 Then Return True
                For Each kvp In DevicesInEventsCache
                    For Each it In kvp.Value
                        If it.groupid = groupid Then
                            For Each dvref In FiltersList(user).selected_referencing_devices
                                If dvref = it.device Then Return True
                            Next
                        End If
                    Next
                Next
                Return False
            Catch ex As Exception
            End Try

            Return True
        End Function

        Public Shared Function check_device_referenced_in_event(sevref As String) As Boolean
            Try
                ' A non-numeric sevref throws here and falls to the catch, so the function returns
                ' True.
                Dim evref As Integer = Convert.ToInt32(sevref)
                ' With no selected devices the event always passes; otherwise it passes only when
                ' one of its cached devices is in the selection.
                If FiltersList(user).selected_referencing_devices.Count = 0 Then Return True
                If DevicesInEventsCache.ContainsKey(sevref) Then
                    For Each it In DevicesInEventsCache(sevref)
                        For Each dvref In FiltersList(user).selected_referencing_devices
                            If dvref = it.device Then Return True
                        Next
                    Next
                Else
                    Return False
                End If

                Return False
            Catch ex As Exception
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Builds one entry for each cached event item that names the device, or any of its
        ''' associated devices when include_all_features is set. An event that matches on several of
        ''' those devices yields several entries.
        ''' </summary>
        Public Shared Function events_referenced_for_device(ref As Integer, include_all_features As Boolean) As List(Of event_name_item)
            Dim result As New List(Of event_name_item)
            Try
                ' Holds {0} unless associated devices replace it. If GetDeviceByRef fails, the
                ' outer catch returns whatever has been collected so far.
                Dim alt_features() As Integer = {0}
                If include_all_features Then
                    Dim dv = GetDeviceByRef(ref)
                    If dv.HSAssociatedDevices IsNot Nothing AndAlso dv.HSAssociatedDevices.Count > 0 Then alt_features = dv.HSAssociatedDevices
                End If

                For Each kvp In DevicesInEventsCache
                    For Each it In kvp.Value
                        If it.device = ref Or alt_features.Contains(it.device) Then
                            Dim n As New event_name_item
                            ' A failed group or event lookup is swallowed, so the entry is still
                            ' added with only the fields set before the failure.
                            Try
                                n.group_name = EventManager.GetEvGroup(it.groupid).Group
                                n.eventref = kvp.Key
                                n.name = EventManager.GetEvent(kvp.Key).Name
                            Catch
                            End Try
                            result.Add(n)
                        End If
                    Next
                Next
            Catch
            End Try

            Return result
        End Function

        Public Shared Sub DevicesInEventsCacheInit()
            Try
                Dim t As New Thread(AddressOf DevicesInEventsCacheMonitor)
                t.Start()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Runs until gInShutDown is set and checks the flag once per CONST_LOG_PAGE_SIZE
        ''' milliseconds. The loop body runs at least once.
        ''' </summary>
        Private Shared Sub DevicesInEventsCacheMonitor()
            Try
                Do
                    Thread.Sleep(CONST_LOG_PAGE_SIZE)
                    If DeviceInEventsCacheNeedsRebuild Then
                        ' The flag is cleared before the rebuild starts. A request that arrives
                        ' during the rebuild sets it again, the rebuild stops at its next device,
                        ' and the following loop starts a fresh rebuild.
                        DeviceInEventsCacheNeedsRebuild = False
                        DevicesInEventsCacheRebuild()
                    End If
                Loop While Not gInShutDown
            Catch ex As Exception
                Console.WriteLine("Error in DevicesInEventsCacheMonitor: " & ex.Message)
            End Try
        End Sub

        Private Shared Sub DevicesInEventsCacheRebuild()
            Try
                ' Set before the lock is taken, so callers see the cache as incomplete even while
                ' they wait for a single-event update to finish.
                CacheIsBuilding = True
                SyncLock DevicesInEventsCacheLock
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Starting rebuild of device references cache...")

                DevicesInEventsCache.Clear()
                Dim de As Collections.DictionaryEntry
                For Each de In DeviceListSync
                    ' Gives up part-way through when a newer rebuild has been requested. Leaving
                    ' the SyncLock by Return still releases the lock.
                    If DeviceInEventsCacheNeedsRebuild Then
                        CacheIsBuilding = False
                        Return
                    End If
                    Dim dv = CType(de.Value, DeviceClass)
                    ' Passing Nothing makes find_device_in_events_real check this device against
                    ' every event.
                    find_device_in_events_real(dv.HSRef, Nothing)
                Next
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Done rebuild of device references cache")
                End SyncLock
            Catch ex As Exception
                WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Warning, "HomeSeer", "Error rebuilding device cache: " & ex.Message)
            End Try

            CacheIsBuilding = False
        End Sub

        Public Shared Sub UpdateSingleEventCacheItem(evref As Integer)
            Try
                ' During a full rebuild the single update is dropped and a new full rebuild is
                ' requested instead, since that rebuild covers the event anyway.
                If Not CacheIsBuilding Then
                    Dim th_parms As thread_parms
                    th_parms.evref = evref
                    Dim t As New Threading.Thread(AddressOf UdpateSingleEventCacheItemTH)
                    t.Start(th_parms)
                Else
                    DeviceInEventsCacheNeedsRebuild = True
                End If
            Catch ex As Exception
            End Try
        End Sub

        Private Shared Sub UdpateSingleEventCacheItemTH(th_parms As thread_parms)
            Try
                SyncLock DevicesInEventsCacheLock
                ' An event already in the cache has its entry removed and re-derived for every
                ' device. An uncached event goes through find_device_in_events_real, which can
                ' stop early when a rebuild is requested.
                If DevicesInEventsCache.ContainsKey(th_parms.evref) Then
                    DevicesInEventsCache.Remove(th_parms.evref)

                    Dim de As Collections.DictionaryEntry
                    For Each de In DeviceListSync
                        Dim dv = CType(de.Value, DeviceClass)
                        Dim ev = EventManager.GetEvent(th_parms.evref)
                        AddDeviceToEvent(ev, dv.HSRef)
                    Next
                Else
                    Dim ev = EventManager.GetEvent(th_parms.evref)
                    If ev IsNot Nothing Then
                        For Each dv In DeviceListSync
                            If DeviceInEventsCacheNeedsRebuild Then
                                CacheIsBuilding = False
                                Return
                            End If
                            Dim dvc = CType(dv.Value, DeviceClass)
                            find_device_in_events_real(dvc.HSRef, ev)
                        Next
                    End If
                End If
                End SyncLock
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Returns True while the cache is building or on error, so callers treat a device as
        ''' referenced whenever the cache may be incomplete.
        ''' </summary>
        Public Shared Function check_device_in_any_event(devref As Integer) As Boolean
            Try
                If CacheIsBuilding Then Return True
                For Each kvp In DevicesInEventsCache
                    For Each it In kvp.Value
                        If it.device = devref Then Return True
                    Next
                Next
            Catch ex As Exception
                Return True
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Devices that no longer resolve are skipped. When ev_passed is given, only that event is
        ''' checked; otherwise every event in colEventsRaw is.
        ''' </summary>
        Private Shared Sub find_device_in_events_real(device_ref As Integer, ByRef ev_passed As EventClass)
            Try
                Dim d = GetDeviceByRef(device_ref)
                If d Is Nothing Then Return
                If ev_passed IsNot Nothing Then
                    AddDeviceToEvent(ev_passed, device_ref)
                Else
                    Dim de As Collections.DictionaryEntry
                    For Each de In EventManager.colEventsRaw
                        Dim ev = CType(de.Value, EventClass)
                        AddDeviceToEvent(ev, device_ref)
                    Next
                End If
            Catch
            End Try

        End Sub

        Private Shared Sub AddDeviceToEvent(ByRef ev As EventClass, dvref As Integer)
            Try
                Dim has_all As Boolean
                Dim has_condition_unit As Boolean
                ' The trigger loop must run before the group-condition check, and the action loop
                ' before the global-action check, because each sets the flag the later check
                ' reads.
                For Each tr In ev.Triggers.GetAll()
                    If tr.TriggerType = 24 Then has_condition_unit = True 'condition unit
                    If EventManager.CheckTriggerForDevice(tr, dvref) Then AddEventCacheItem(ev.evRef, dvref, ev.EvGroup.Ref, False)
                Next

                For Each ac In ev.GetEventActions()
                    If ac.Action_Type = 13 Then has_all = True 'all units 
                    If EventManager.CheckActionForDevice(ac, dvref) Then AddEventCacheItem(ev.evRef, dvref, ev.EvGroup.Ref, False)
                Next

                For Each ac In ev.GetEventGlobalActions()
                    ' A global action counts only when the event also has an action of type 13.
                    ' Because And does not short-circuit, CheckActionForDevice runs even when the
                    ' flag is False.
                    If EventManager.CheckActionForDevice(ac, dvref) And has_all Then AddEventCacheItem(ev.evRef, dvref, ev.EvGroup.Ref, True)
                Next

                For Each tr In ev.GetAllActionConditions()
                    If EventManager.CheckTriggerForDevice(tr, dvref) Then AddEventCacheItem(ev.evRef, dvref, ev.EvGroup.Ref, False)
                Next

                If ev.EvGroup.GlobalConditions IsNot Nothing Then
                    If ev.EvGroup.GlobalConditions.Count > 0 Then
                        For Each tr In ev.EvGroup.GlobalConditions.GetAll()
                            ' Group global conditions of trigger type 6 count only when the event
                            ' has a type-24 trigger, and they are stored with is_global True.
                            If tr.TriggerType = 6 Then
                                If EventManager.CheckTriggerForDevice(tr, dvref) And has_condition_unit Then AddEventCacheItem(ev.evRef, dvref, ev.EvGroup.Ref, True)
                            End If
                        Next
                    End If
                End If

            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Creates the list for the event on first use and keeps at most one item per device. The
        ''' first match wins, so a device first found through a trigger keeps is_global False even
        ''' if a global condition also matches it later.
        ''' </summary>
        Private Shared Sub AddEventCacheItem(evref As Integer, devref As Integer, groupref As Integer, isglobal As Boolean)
            Try
                Dim ci As New event_cache_item
                ci.device = devref
                ci.groupid = groupref
                ci.is_global = isglobal
                Dim has_it As Boolean
                If Not DevicesInEventsCache.ContainsKey(evref) Then DevicesInEventsCache.Add(evref, New List(Of event_cache_item))
                For Each it In DevicesInEventsCache(evref)
                    If it.device = devref Then has_it = True
                Next

                If Not has_it Then DevicesInEventsCache(evref).Add(ci)

            Catch ex As Exception
            End Try
        End Sub

        Public Shared Function selected_category() As List(Of String)
            Try
                Return FiltersList(user).selected_category
            Catch
            End Try

            Return New List(Of String)
        End Function

        ''' <summary>
        ''' For web use each filter is escaped for a single-quoted script string. Backslashes are
        ''' doubled first so the escapes added afterwards are not doubled; for example, a'b becomes
        ''' a\'b.
        ''' </summary>
        Public Shared Function selected_filter(Optional for_web As Boolean = False) As List(Of String)
            Try
                Dim filter = FiltersList(user).selected_filter
                If for_web Then
                    Dim f As New List(Of String), i As Integer
                    For Each s In filter
                        s = s.Replace("\", "\\")
                        s = s.Replace("'", "\'")
                        s = s.Replace("&", "\&")
                        s = s.Replace("+", "\+")
                        f.Add(s)
                        i += 1
                    Next

                    Return f
                End If

                Return filter
            Catch
            End Try

            Return New List(Of String)
        End Function

        ''' <summary>
        ''' Any failure, such as no FiltersList entry for user, is swallowed and nothing is stored.
        ''' </summary>
        Public Shared Sub set_live_filter(new_filter As String)
            Try
                FiltersList(user).live_filter = new_filter
            Catch
            End Try

        End Sub

        Public Shared Function get_live_filter() As String
            Try
                Return FiltersList(user).live_filter
            Catch
            End Try
            Return ""
        End Function

        Public Shared Sub clear_live_filter()
            Try
                If FiltersList.ContainsKey(user) Then FiltersList(user).live_filter = ""
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Turns every double quote into the HTML entity &amp;quot;. A Nothing input throws inside
        ''' the Try and comes back as Nothing.
        ''' </summary>
        Public Shared Function urlencodequotes(txt As String) As String
            Try
                If txt.Contains("""") Then
                    txt = txt.Replace("""", "&quot;")
                End If
            Catch
            End Try

            Return txt
        End Function

        ''' <summary>
        ''' Form-style UTF-8 encoding, so a space becomes "+". Nothing is returned on failure.
        ''' </summary>
        Public Shared Function urlencode(txt As String) As String
            Try
                Return HttpUtility.UrlEncode(txt, System.Text.Encoding.UTF8)
            Catch
            End Try

            Return Nothing
        End Function

        ''' <summary>
        ''' Escapes the value for use inside a script string literal without adding surrounding
        ''' quotes. An empty string is returned on failure.
        ''' </summary>
        Public Shared Function js_string_encode(value As String) As String
            Try
                Return HttpUtility.JavaScriptStringEncode(value)
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Falls back to the global gDeviceViewFormat for an unknown session, a Nothing entry or
        ''' any error.
        ''' </summary>
        Public Shared Function device_view_format(session As String) As DeviceViewFormatValues
            Try
                If SessionsList.ContainsKey(session) Then
                    If SessionsList(session) Is Nothing Then Return gDeviceViewFormat

                    Return SessionsList(session).device_view_format
                End If
            Catch
            End Try

            Return gDeviceViewFormat
        End Function

        Public Shared Function bulk_edit_enabled(session As String) As Boolean
            Try
                If SessionsList.ContainsKey(session) Then
                    If SessionsList(session) Is Nothing Then Return False

                    Return SessionsList(session).BulkEditEnabled
                End If
            Catch
            End Try

            Return False
        End Function


        ''' <summary>
        ''' Also used as the monitor thread's polling interval, in milliseconds.
        ''' </summary>
        Public Const CONST_LOG_PAGE_SIZE As Integer = 1000

        ''' <summary>
        ''' Taken only by the full rebuild and the single-event update. The check functions read
        ''' DevicesInEventsCache without it.
        ''' </summary>
        Private Shared ReadOnly DevicesInEventsCacheLock As New Object

        ''' <summary>
        ''' Key into FiltersList for every filter helper here, so it must be set before they are
        ''' called.
        ''' </summary>
        Public Shared Property user As String

        Public Shared Property sort_mode_current As Integer
            Get
                Try
                    If FiltersList.ContainsKey(user) Then Return FiltersList(user).SortDevices
                Catch
                End Try

                Return 0
            End Get
            Set(value As Integer)
                ' Unlike the getter, the setter has no ContainsKey check and no Try, so an error
                ' here reaches the caller.
                FiltersList(user).SortDevices = value
            End Set
        End Property

        Public Shared Property plugin_html As String

        Public Shared Property plugwrapper_pluginid As String

        Public Shared Sub AddDeviceToChangeQueue(ref As Integer)
            Try
                ' Queues the device ref once per session and skips sessions where it is already
                ' waiting.
                For Each session In SessionsList
                    If Not session.Value.ChangeQueue.Contains(ref) Then session.Value.ChangeQueue.Enqueue(ref)
                Next
            Catch
            End Try
        End Sub
        ''' <summary>
        ''' Persists a running counter under Settings/last_session and returns the next value. With
        ''' no stored value, or a non-numeric one, the counter starts from 100, so the first id is
        ''' 101.
        ''' </summary>
        Public Shared Function NewSession() As Integer
            Dim s As String = GetConfigSetting("", "Settings", "last_session", 100)
            Try
                _session = Convert.ToInt32(s)
            Catch
                _session = 100
            End Try
            _session += 1
            SaveConfigSetting("", "Settings", "last_session", _session.ToString)

            Return _session
        End Function

    End Class

End Module
End Namespace
