' Wraps the event engine's lookups so that a UI layer can ask for event groups, events, triggers,
' conditions and actions by numeric ref and group index, and can get plain values, formatted HTML
' fragments or check-box state back. Almost every method fetches an event or event group from
' EventManager and then reads one collection. Any exception is swallowed, and a fixed default is
' returned in its place. The plugin helpers match against selected_plugin_id and
' selected_plugin_version from shared state, so those must be set before calling them.
' EventConfiguredCache is filled by event_group_configured and read by event_configured_cache, so
' the group check must run first for the cache to hold values.
Imports System.Data.SQLite
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes

Namespace SyvoNia
Partial Module Global_UtilsHS4
    Partial Public NotInheritable Class functions
#Region "Plugin Updater functions"
#Region "Plugin/Driver Manager"
        ''' <summary>
        ''' Returns the first installed plugin whose id or hs3ulinekey equals selected_plugin_id.
        ''' Both fields are compared, so a plugin can be found by either key. If nothing matches, or
        ''' enumerating plugins throws, the result is Nothing.
        ''' </summary>
        Public Shared Function installed_plugin_details() As plug_item
            Try
                For Each r In plugins_installed()
                    If r.id = selected_plugin_id Or r.hs3ulinekey = selected_plugin_id Then
                        Return r
                    End If
                Next
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Finds the updater package matching selected_plugin_id, by ID or hs3ulinekey, and also
        ''' matching selected_plugin_version exactly. Two versions of the same plugin are told apart
        ''' only by the version test. If no package matches, or the package query throws, the result
        ''' is Nothing.
        ''' </summary>
        Public Shared Function plugin_details() As UpdaterV2.clsUpdaterItem

            Try


                For Each r In updater_get_packages(False, False)
                    If (r.ID = selected_plugin_id Or r.hs3ulinekey = selected_plugin_id) And r.Version = selected_plugin_version Then
                        Return r
                    End If
                Next
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

#End Region

        ''' <summary>
        ''' Counts the trigger groups of an event. If the event is missing or the call throws, the
        ''' Catch falls through without a Return, so VB gives back the Integer default of 0.
        ''' </summary>
        Public Shared Function ev_trig_group_count(ref As Integer) As Integer
            Try
                Dim ev = EventManager.GetEvent(ref)
                Return ev.Triggers.GroupCount
            Catch ex As Exception

            End Try
        End Function
        ''' <summary>
        ''' Counts the conditional action groups of an event, meaning the entries in
        ''' ConditionalActions. It returns 0 when the lookup fails.
        ''' </summary>
        Public Shared Function ev_act_group_count(ref As Integer) As Integer
            Try
                Dim ev = EventManager.GetEvent(ref)
                Return ev.ConditionalActions.Count
            Catch ex As Exception
                Return 0
            End Try
        End Function


        ''' <summary>
        ''' Returns how many condition groups the event group's global conditions hold. It returns 0
        ''' when the group doesn't exist or the lookup throws.
        ''' </summary>
        Public Shared Function group_conditions_group_count(ref As Integer) As Integer
            Try
                Dim eg = EventManager.GetEvGroup(ref)
                If eg IsNot Nothing Then
                    Return eg.GlobalConditions.GroupCount
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Function
        ''' <summary>
        ''' Counts the global conditions in one group of an event group. The group id is narrowed
        ''' with CShort, so a value outside the Int16 range throws and gives 0.
        ''' </summary>
        Public Shared Function group_conditions_trigs_in_group(ref As Integer, groupid As Integer) As Integer
            Try
                Dim eg = EventManager.GetEvGroup(ref)
                If eg IsNot Nothing Then
                    Return eg.GlobalConditions.CountInGroup(CShort(groupid))
                End If
            Catch ex As Exception
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Counts an event's triggers in the given group. A missing event or an overflowing CShort
        ''' ends in the Catch with no Return, which yields the Integer default of 0.
        ''' </summary>
        Public Shared Function ev_trigs_in_group(ref As Integer, groupid As Integer) As Integer
            Try
                Dim ev = EventManager.GetEvent(ref)
                Return ev.Triggers.CountInGroup(CShort(groupid))
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Tells whether the trigger at (ref, index, groupid) watches device dvref. It matches
        ''' either the trigger's own device ref directly or one of dvref's associated devices. Any
        ''' exception, such as a missing device or a trigger that isn't a device-value trigger,
        ''' leads to False.
        ''' </summary>
        Public Shared Function trigger_device_ref(dvref As Integer, ref As Integer, index As Integer, groupid As Integer, grpcond As Boolean, actcond As Boolean) As Boolean
            Try

                ' grpcond and actcond are passed straight through, so the same lookup serves group
                ' conditions, action conditions and event triggers.
                Dim trig As EvTrig_DEVICE_VALUE = EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
                If trig.ev_trig_dvRef = dvref Then Return True

                Dim dv As DeviceClass = GetDeviceByRef(dvref)
                ' The Nothing and Count checks come before Contains, so a device with no
                ' associations simply falls through to False.
                If dv.HSAssociatedDevices IsNot Nothing AndAlso dv.HSAssociatedDevices.Count > 0 AndAlso dv.HSAssociatedDevices.Contains(trig.ev_trig_dvRef) Then Return True

            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary> gets a list of events and its series of groups: evgroupitem.id is the ref as string </summary>
        ''' <returns>empty list with no groups</returns>
        ''' <remarks>Each eventgroup listed in a list of evgroupitem with the main event group</remarks>
        Public Shared Function events() As List(Of evgroupitem)
            ' The list is created before the Try, so callers always get a list back, which stays
            ' empty when the groups can't be read.
            Dim eil As New List(Of evgroupitem)
            Try
                Dim eventgroups As List(Of EventGroup)
                Try
                    eventgroups = EventManager.GetAllEvGroups()
                Catch ex As Exception
                    ' A failure while reading the groups is treated like having no groups, and the
                    ' empty list is returned.
                    eventgroups = Nothing
                End Try

                If eventgroups Is Nothing Then Return eil
                Dim eventgroup As EventGroup = Nothing
                For Each eventgroup In eventgroups
                    ' Null entries in the group list are skipped and produce no item in the
                    ' result.
                    If eventgroup Is Nothing Then
                        Continue For
                    End If
                    Dim ei As New evgroupitem
                    ei.name = eventgroup.Group
                    ei.id = eventgroup.Ref.ToString
                    '' get the events in this group of any event type
                    Dim evts As List(Of EventClass) = EventManager.GetEvents(eventgroup.Ref, "All Types")
                    If evts IsNot Nothing Then
                        For Each ev In evts
                            ei.events.Add(ev)
                        Next
                    End If

                    eil.Add(ei)
                Next
            Catch ex As Exception

            End Try
            Return eil
        End Function

        ''' <summary>
        ''' Checks every event in a group and records each event's result in EventConfiguredCache.
        ''' It returns False if at least one event is not fully configured.
        ''' </summary>
        Public Shared Function event_group_configured(groupid As Integer) As Boolean
            Dim ret As Boolean = True
            Try
                Dim eventgroup = EventManager.GetEvGroup(groupid)
                Dim evs = EventManager.GetEvents(groupid, "All Types")
                ' The loop does not stop at the first unconfigured event, so the cache gets an
                ' entry for every event in the group. For example, events 10 and 11, configured
                ' and not configured, store True and False, and the method returns False.
                For Each ev In evs
                    If event_configured(ev.evRef) = False Then
                        Try
                            ' ContainsKey chooses between overwriting an entry and adding a new
                            ' one, so repeat calls refresh the values rather than failing on
                            ' duplicates.
                            If EventConfiguredCache.ContainsKey(ev.evRef) = True Then
                                EventConfiguredCache.Item(ev.evRef) = False
                            Else
                                EventConfiguredCache.Add(ev.evRef, False)
                            End If
                        Catch ex As Exception
                        End Try
                        ret = False
                    Else
                        Try
                            If EventConfiguredCache.ContainsKey(ev.evRef) = True Then
                                EventConfiguredCache.Item(ev.evRef) = True
                            Else
                                EventConfiguredCache.Add(ev.evRef, True)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
            Catch ex As Exception
            End Try
            Return ret
        End Function


        ''' <summary>
        ''' Reads the result that event_group_configured stored for an event. If the lookup throws,
        ''' for instance because the event was never cached, the method returns True, so uncached
        ''' events count as configured.
        ''' </summary>
        Public Shared Function event_configured_cache(ref As Integer) As Boolean

            Try
                Return EventConfiguredCache.Item(ref)
            Catch ex As Exception
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Returns False as soon as it finds an unconfigured action, action condition or trigger. A
        ''' missing event, or an exception, returns True.
        ''' </summary>
        Public Shared Function event_configured(ref As Integer) As Boolean
            Try
                Dim ev = EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim eas As EvAct_BASE() = ev.GetEventActions()
                    If eas.Count > 0 Then
                        For Each ea In eas
                            If ea.ActionConfigured = False Then Return False
                        Next
                    End If
                    Dim conds As EvTrig_BASE() = ev.GetAllActionConditions()
                    If conds.Count > 0 Then
                        For Each cond In conds
                            ' Before the configured test, each condition-operator entry among the
                            ' action conditions is forced to Condition = True.
                            If cond.TriggerType = TRIGGER_TYPE.ET_CONDOP Then
                                Try
                                    cond.Condition = True
                                Catch ex As Exception
                                End Try
                            End If
                            If cond.TriggerConfigured = False Then
                                Return False
                            End If
                        Next
                    End If
                    ' placeholder holds the group id currently being walked, and placeholder2
                    ' counts the triggers already seen in that group. The count resets each time
                    ' the group id differs from the previous trigger's group id.
                    Dim placeholder As Integer = 0
                    Dim placeholder2 As Integer = 0
                    Dim tl As EvTrig_BASE() = ev.Triggers.GetAll()
                    For Each et In tl

                        If placeholder <> et.TriggerGroupID Then
                            placeholder2 = 0
                            placeholder = et.TriggerGroupID
                        End If

                        'ignore if or operator trigger
                        If placeholder2 > 0 AndAlso et.TriggerType = TRIGGER_TYPE.ET_CONDOP Then
                            Try
                                et.Condition = True
                            Catch ex As Exception
                            End Try
                        End If

                        If et.TriggerConfigured = False Then Return False

                        placeholder2 += 1
                    Next

                End If
            Catch ex As Exception

            End Try
            Return True
        End Function

        ''' <summary>
        ''' Reports whether one action in a conditional action group is enabled, meaning the
        ''' ACT_IGNORED bit is not set. An empty group, an index out of range or any other failure
        ''' falls back to True.
        ''' </summary>
        Public Shared Function event_action_enabled(ref As Integer, index As Integer, groupIndex As Integer) As Boolean
            Try
                Dim ev = EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim eas As EvAct_BASE() = ev.ConditionalActions.Item(groupIndex).GetAll()
                    If eas.Count > 0 Then Return Not (eas(index).MiscCheck(evActMISC.ACT_IGNORED))
                End If
            Catch ex As Exception

            End Try
            Return True
        End Function
        ''' <summary>
        ''' A group counts as enabled when its Disabled flag is False. A missing event, or a
        ''' groupIndex out of range, gives True.
        ''' </summary>
        Public Shared Function event_action_group_enabled(ref As Integer, groupIndex As Integer) As Boolean
            Try
                Dim ev = EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Return Not ev.ConditionalActions.Item(groupIndex).Disabled
                End If
            Catch ex As Exception

            End Try
            Return True
        End Function

        ''' <summary>
        ''' Tests one dvMISC bit on a device, with the Integer cast straight to the enum. The first
        ''' argument to MISC_Check is passed as Nothing. A missing device, or an exception, gives
        ''' False.
        ''' </summary>
        Public Shared Function device_misc_check(ref As Integer, bit As Integer) As Boolean
            Try
                Dim d As DeviceClass = GetDeviceByRef(ref)
                If d IsNot Nothing Then
                    If d.MISC_Check(Nothing, CType(bit, Enums.dvMISC)) Then Return True
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' An event counts as enabled when the DISABLED misc bit is clear. Unlike the action
        ''' checks, a failed lookup here gives False.
        ''' </summary>
        Public Shared Function event_enabled(evref As Integer) As Boolean
            Try
                Return Not (EventManager.GetEvent(evref).MiscCheck(evMISC.DISABLED))
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' The name is in brackets because Event is a VB keyword. The method returns Nothing if the
        ''' lookup throws.
        ''' </summary>
        Public Shared Function [event](ref As Integer) As EventClass
            Dim obj As EventClass = Nothing
            Try
                obj = EventManager.GetEvent(ref)
            Catch ex As Exception
            End Try
            Return obj
        End Function

        ''' <summary>
        ''' Returns "checked" when the given evMISC bit is set, for use as a check-box attribute.
        ''' Otherwise, including on failure, it returns an empty string. The ref arrives as a
        ''' string, so a non-numeric value makes Convert.ToInt32 throw, which is logged to the
        ''' console.
        ''' </summary>
        Public Shared Function event_misc(ref As String, bit As Integer) As String
            Try
                Dim ev As EventClass = EventManager.GetEvent(Convert.ToInt32(ref))
                If ev IsNot Nothing Then
                    If ev.MiscCheck(CType(bit, evMISC)) Then Return "checked"
                End If
            Catch ex As Exception
                Console.WriteLine("Error in event_misc: " & ex.Message)
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Gives the names of all event groups in the order GetAllEvGroups returns them. If an
        ''' exception occurs partway through, the names collected so far are returned.
        ''' </summary>
        Public Shared Function event_groups() As List(Of String)
            Dim ret As New List(Of String)
            Try
                Dim gp As List(Of EventGroup) = EventManager.GetAllEvGroups()
                For Each g In gp
                    ret.Add(g.Group)
                Next
            Catch ex As Exception
            End Try
            Return ret
        End Function

        ''' <summary>
        ''' A Catch with no Return leaves the function's default, so a failure returns Nothing.
        ''' </summary>
        Public Shared Function event_group(groupref As Integer) As EventGroup
            Try
                Dim gp As EventGroup = EventManager.GetEvGroup(groupref)
                Return gp
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Returns all of an event's actions through GetEventActions, or Nothing if the event is
        ''' missing.
        ''' </summary>
        Public Shared Function event_actions(ref As Integer) As EvAct_BASE()
            Try
                Dim ev As EventClass = Nothing
                ev = EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Return ev.GetEventActions()
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the actions of one conditional action group by its zero-based index into
        ''' ConditionalActions. An out-of-range index ends in the Catch and returns Nothing.
        ''' </summary>
        Public Shared Function event_actions_for_group(ref As Integer, groupIndex As Integer) As EvAct_BASE()
            Try
                Dim ev = EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Return ev.ConditionalActions.Item(groupIndex).GetAll()
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Copies the conditions of one action group into a new List. A missing event or a bad
        ''' index gives Nothing.
        ''' </summary>
        Public Shared Function event_conditions_for_group(ref As Integer, groupIndex As Integer) As List(Of EvTrig_BASE)
            Try
                Dim ev = EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Return ev.ConditionalActions.Item(groupIndex).GetAllConditions().ToList()
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the event group's global actions. A missing group causes an exception, which
        ''' returns Nothing.
        ''' </summary>
        Public Shared Function group_actions(ref As Integer) As EvAct_BASE()
            Try
                Return EventManager.GetEvGroup(ref).GlobalActions.GetAll()
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the event group's global conditions, or Nothing if the group doesn't exist.
        ''' </summary>
        Public Shared Function group_conditions(ref As Integer) As EvTrig_BASE()
            Try
                Dim eg = EventManager.GetEvGroup(ref)
                If eg IsNot Nothing Then
                    Return eg.GlobalConditions.GetAll()
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns all of an event's triggers across every group, or Nothing if the event is
        ''' missing.
        ''' </summary>
        Public Shared Function event_triggers(ref As Integer) As EvTrig_BASE()
            Try
                Dim ev As EventClass = Nothing
                ev = EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Return ev.Triggers.GetAll()
                End If
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Picks one trigger by its position and group id. If no trigger exists at that spot, or
        ''' the event is missing, the result is Nothing.
        ''' </summary>
        Public Shared Function event_trigger_by_index_and_groupid(ref As Integer, index As Integer, groupid As Integer) As EvTrig_BASE
            Try
                Dim ev As EventClass = Nothing
                ev = EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim evt As EvTrig_BASE = ev.Triggers.GetOne(index, CShort(groupid))
                    If evt IsNot Nothing Then
                        Return evt
                    End If
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Hands the date to FormatDate with False as the second argument. It returns an empty
        ''' string if formatting throws.
        ''' </summary>
        Public Shared Function format_date(dt As Date) As String
            Try
                Return FormatDate(dt, False)
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Finds the action whose Action_Order equals order within the chosen group and returns its
        ''' FormatUIBS markup. The match is by order value, not by array position. If nothing
        ''' matches, the result is an empty string.
        ''' </summary>
        Public Shared Function event_action_format(ref As Integer, order As Integer, groupIndex As Integer) As String
            Try
                Dim ev = EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim eas = ev.ConditionalActions.Item(groupIndex).GetAll()
                    For Each ea In eas
                        If ea.Action_Order = order Then
                            Return ea.FormatUIBS()
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Here GetOne is given the order value directly. A missing group or action throws and
        ''' gives an empty string.
        ''' </summary>
        Public Shared Function group_action_format(ref As Integer, order As Integer) As String
            Try
                Return EventManager.GetEvGroup(ref).GlobalActions.GetOne(order).FormatUIBS()
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Wraps a global condition's FormatUI text in a span. A null condition causes an
        ''' exception, which returns an empty string.
        ''' </summary>
        Public Shared Function gcond_format(ref As Integer, index As Integer, groupindex As Integer) As String
            Try
                Dim ev = EventManager.GetEvGroup(ref)
                If ev IsNot Nothing Then
                    Dim trig As EvTrig_BASE = ev.GlobalConditions.GetOne(index, CShort(groupindex))
                    Return "<span>" & trig.FormatUI() & "</span>"
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Wraps the trigger's FormatUI text in a span for the page. A missing trigger or event
        ''' gives an empty string.
        ''' </summary>
        Public Shared Function event_trigger_format(ref As Integer, index As Integer, groupindex As Integer) As String
            Try
                Dim ev = EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim trig As EvTrig_BASE = ev.Triggers.GetOne(index, CShort(groupindex))
                    Return "<span>" & trig.FormatUI() & "</span>"
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Formats one condition of a conditional action group, picked by its index inside that
        ''' group, and wraps it in a span.
        ''' </summary>
        Public Shared Function action_condition_format(ref As Integer, index As Integer, groupIndex As Integer) As String
            Try
                Dim ev = EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim trig As EvTrig_BASE = ev.ConditionalActions.Item(groupIndex).GetOneCondition(index)
                    Return "<span>" & trig.FormatUI() & "</span>"
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' True only when the event group exists and has at least one global condition. Otherwise,
        ''' including on failure, it returns False.
        ''' </summary>
        Public Shared Function global_conditions_in_use(GroupRef As Integer) As Boolean
            Try
                Dim ev As EventGroup = Nothing
                ev = EventManager.GetEvGroup(GroupRef)
                If ev IsNot Nothing Then
                    If ev.GlobalConditions.Count > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function
        ''' <summary>
        ''' True only when the event group exists and has at least one global action.
        ''' </summary>
        Public Shared Function global_actions_in_use(GroupRef As Integer) As Boolean
            Try
                Dim ev As EventGroup = Nothing
                ev = EventManager.GetEvGroup(GroupRef)
                If ev IsNot Nothing Then
                    If ev.GlobalActions.Count > 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' Decides whether a trigger should be shown in edit mode. The method also changes the
        ''' trigger, because an unconfigured trigger gets ET_SELECTED set, so it opens for editing
        ''' and stays selected afterwards.
        ''' </summary>
        Public Shared Function trig_if_edit(ref As Integer, index As Integer, groupindex As Integer) As Boolean
            Try
                Dim ev = EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim trig As EvTrig_BASE = ev.Triggers.GetOne(index, CShort(groupindex))
                    If trig IsNot Nothing Then
                        ' The first trigger, at index 0, is never forced to Condition = True. This
                        ' matches the first-in-group rule used in event_configured.
                        If index > 0 AndAlso trig.TriggerType = TRIGGER_TYPE.ET_CONDOP Then
                            Try
                                trig.Condition = True
                            Catch ex As Exception

                            End Try
                        End If
                        If trig.TriggerConfigured = False Then
                            trig.Misc_Set(evTrigMISC.ET_SELECTED)
                        End If
                        If trig.Misc(evTrigMISC.ET_SELECTED) Then Return True
                    End If
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function

        ''' <summary>
        ''' Works like trig_if_edit but for action conditions. Here Condition is forced to True for
        ''' every condition, with no index test, before the configured check sets ET_SELECTED.
        ''' </summary>
        Public Shared Function cond_if_edit(ref As Integer, index As Integer, groupIndex As Integer) As Boolean
            Try
                Dim ev = EventManager.GetEvent(ref)
                If ev IsNot Nothing Then
                    Dim trig As EvTrig_BASE = ev.ConditionalActions.Item(groupIndex).GetOneCondition(index)
                    If trig IsNot Nothing Then
                        Try
                            trig.Condition = True
                        Catch ex As Exception
                        End Try
                        If trig.TriggerConfigured = False Then
                            trig.Misc_Set(evTrigMISC.ET_SELECTED)
                        End If
                        If trig.Misc(evTrigMISC.ET_SELECTED) Then Return True
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

#End Region

    End Class
End Module
End Namespace
