' Supplies the event editor page with data about triggers and actions: trigger and condition
' dropdown choices, action choice lists, per-action flags, selected speaker clients, device
' command lists and an action's own UI string. GetFullTriggerList walks every TRIGGER_TYPE value
' and asks Util_TriggerNameUIStart for the entries each one contributes. Plug-in triggers expand
' into one entry per plug-in trigger number. The action helpers each find one action through
' Scheduler.Global_Vars2.EventManager, either in an event group's GlobalActions or in an event's
' ConditionalActions for groupIndex, and then read it. The public helpers catch their exceptions
' and return a neutral value (False, Nothing, an empty string, an empty list or a placeholder
' list) instead of an error.
Imports HomeSeerAPI
Imports Scheduler

Namespace SyvoNia
Partial Module Global_UtilsHS4
    Partial Public Class functions

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        ''' <summary>
        ''' Builds the dropdown choices for a trigger or condition selector, with eTT as the
        ''' currently chosen type. When eTT is not a defined TRIGGER_TYPE, a placeholder entry with
        ''' value "-1" leads the list. Each entry's Value is the trigger type as an integer, or
        ''' "PlugIn:Instance_Number" for plug-in triggers. For example, plug-in id "abc" with an
        ''' empty instance and trigger number 2 gives "abc:_2". Trig is read only to decide which
        ''' plug-in trigger to pre-select.
        ''' </summary>
        Private Shared Function GetFullTriggerList(eTT As Classes.TRIGGER_TYPE, ByRef Trig As Classes.EvTrig_BASE, ConditionsOnly As Boolean, AllowGlobalCond As Boolean) As List(Of NameValue)
            Dim bActuallySelected As Boolean = False
            Dim blnRepeat As Boolean = False

            ' blnRepeat decides whether eTT is honoured for pre-selection. A status-condition type
            ' counts only when global conditions are allowed, any other defined type counts, and
            ' an undefined value never does.
            If eTT = Classes.TRIGGER_TYPE.tt_statcond Then
                If AllowGlobalCond Then
                    blnRepeat = True
                Else
                    blnRepeat = False
                End If
            Else
                If [Enum].IsDefined(GetType(Classes.TRIGGER_TYPE), eTT) Then
                    blnRepeat = True
                Else
                    blnRepeat = False
                End If
            End If

            GetFullTriggerList = New List(Of NameValue)
            If Not [Enum].IsDefined(GetType(Classes.TRIGGER_TYPE), eTT) Then
                Dim fc As New NameValue()
                If ConditionsOnly Then
                    fc.Name = "(Choose a Condition)"
                Else
                    fc.Name = "(Choose a Trigger)"
                End If
                fc.Value = "-1"
                GetFullTriggerList.Add(fc)
            End If
            ' GetValues yields one element per enum name, so Distinct makes sure each numeric
            ' value is queried and listed only once, even if several names share it.
            For Each eVal As Classes.TRIGGER_TYPE In [Enum].GetValues(GetType(Classes.TRIGGER_TYPE)).Cast(Of Classes.TRIGGER_TYPE).Distinct()

                Dim TrigUI() As eventsPageBuilder.structTNUI = Util_TriggerNameUIStart(eVal, ConditionsOnly, AllowGlobalCond)
                ' Types that cannot be created, are excluded in this mode, or offer no triggers or
                ' conditions return no entries and add nothing.
                If TrigUI Is Nothing Then Continue For
                If TrigUI.Length < 1 Then Continue For

                For Each TNUI As eventsPageBuilder.structTNUI In TrigUI
                    bActuallySelected = False
                    ' Entries whose text is blank are dropped, so the dropdown never shows an
                    ' empty option.
                    If TNUI.Text Is Nothing Then Continue For
                    If String.IsNullOrEmpty(TNUI.Text.Trim) Then Continue For
                    Dim fc As New NameValue()
                    fc.Name = TNUI.Text
                    If StringIsNullOrEmpty(fc.Name) Then Continue For
                    If TNUI.Trigger = Classes.TRIGGER_TYPE.trig_plug Then
                        ' A null plug-in id or instance is treated as empty, so the concatenated
                        ' key can still be built.
                        If TNUI.PlugIn Is Nothing Then TNUI.PlugIn = ""
                        If TNUI.PlugInInst Is Nothing Then TNUI.PlugInInst = ""
                        fc.Value = TNUI.PlugIn.Trim & ":" & TNUI.PlugInInst.Trim & "_" & TNUI.Plug_Trigger.ToString
                    Else
                        fc.Value = Convert.ToInt32(TNUI.Trigger).ToString
                    End If
                    'look for pre-selection
                    If blnRepeat Then
                        ' For non-plug-in types the match is by type number, and each such type
                        ' yields a single entry, so only that type's entry is marked.
                        If eTT <> Classes.TRIGGER_TYPE.trig_plug Then
                            If eTT = TNUI.Trigger Then bActuallySelected = True
                        Else
                            ' For plug-in types, each entry's trimmed, lower-cased name is
                            ' compared with the name of the trigger number stored in Trig. Trig
                            ' must actually be a plug-in trigger, or nothing is selected.
                            If Trig IsNot Nothing AndAlso Trig.TriggerType = Classes.TRIGGER_TYPE.trig_plug Then
                                Dim Enum_IO As Classes.EvTrig_PLUGIN = CType(Trig, Classes.EvTrig_PLUGIN)
                                If Enum_IO.PlugTriggerName(Enum_IO.mvarTI.TANumber).Trim.ToLower = fc.Name.Trim.ToLower Then
                                    bActuallySelected = True
                                End If
                            End If
                        End If
                    Else
                        ' When eTT is not honoured, only an entry whose trigger number is -1 is
                        ' marked.
                        If CInt(TNUI.Trigger) = -1 Then bActuallySelected = True
                    End If
                    If bActuallySelected Then fc.Selected = True
                    GetFullTriggerList.Add(fc)
                Next
            Next
        End Function
        ''' <summary>
        ''' Returns the dropdown entries that one trigger type contributes. A throwaway instance
        ''' from EventManager.CreateTrigger is used only to ask for the type's name and whether it
        ''' offers triggers or conditions. A plug-in type expands into one entry per trigger number
        ''' of each plug-in holder that has an interface; every other type gives at most one entry,
        ''' with SubTrigger 0. Undefined types, status conditions without GlobalCond, and creation
        ''' failures give an empty array.
        ''' </summary>
        Private Shared Function Util_TriggerNameUIStart(ByVal TT As Classes.TRIGGER_TYPE, ConditionsOnly As Boolean, GlobalCond As Boolean) As eventsPageBuilder.structTNUI()
            'return the name and UI control name (if any) to show
            Dim TrigBase As Classes.EvTrig_BASE = Nothing
            Dim colTNUIS As New List(Of eventsPageBuilder.structTNUI)
            Dim TrigNameUI As eventsPageBuilder.structTNUI
            If Not [Enum].IsDefined(GetType(Classes.TRIGGER_TYPE), TT) Then Return colTNUIS.ToArray
            ' A status-condition type is offered only when global conditions are allowed.
            If TT = Classes.TRIGGER_TYPE.tt_statcond And Not GlobalCond Then Return colTNUIS.ToArray()

            'get the type of trigger
            Try
                ' A creation failure is treated the same as an unsupported type: the empty array
                ' is returned below.
                TrigBase = Scheduler.Global_Vars2.EventManager.CreateTrigger(TT)
            Catch ex As Exception
                TrigBase = Nothing
            End Try
            If TrigBase Is Nothing Then Return colTNUIS.ToArray()
            If TT = Classes.TRIGGER_TYPE.trig_plug Then
                'plugin.  We want to list all plugins that have triggers
                If gHSPI Is Nothing Then Return colTNUIS.ToArray()
                Dim iPlugIns As Integer = 0
                Dim HSPI As AbstractPluginHolder = Nothing
                ' With no registered plug-in holders in IOobjs there is nothing to list.
                If IOobjs Is Nothing Then Return colTNUIS.ToArray()
                If IOobjs.Count < 1 Then Return colTNUIS.ToArray()
                ' IOobjs is walked by position through its Values, so the entries follow that
                ' collection's order.
                For i = 0 To IOobjs.Count - 1
                    HSPI = IOobjs.Values(i)
                    If HSPI Is Nothing Then Continue For
                    If HSPI.HasNoInterface Then
                        'don't care about PI's with no GUI
                    Else
                        iPlugIns += 1
                        Try
                            ' In condition mode a plug-in is not filtered by HasTriggers. Instead,
                            ' each of its trigger numbers is checked with HasConditions below.
                            If ConditionsOnly Then
                                'doesn't matter if it has triggers... look for conditions below
                            Else
                                'if it has no triggers defined, just skip it
                                If Not HSPI.HasTriggers Then Continue For
                            End If
                            Try
                                Dim iTC As Integer = HSPI.TriggerCount
                                ' Trigger numbers are 1-based. A plug-in reporting TriggerCount 3
                                ' is asked about numbers 1, 2 and 3, and a count of 0 adds
                                ' nothing.
                                For j = 1 To iTC
                                    If ConditionsOnly Then
                                        If Not HSPI.HasConditions(j) Then Continue For
                                    End If
                                    TrigNameUI = Nothing
                                    ' An exception while reading one trigger's name or plug-in
                                    ' identity clears Text, which drops only that trigger. The
                                    ' outer Try blocks likewise keep one failing plug-in from
                                    ' stopping the others.
                                    Try
                                        TrigNameUI.Text = HSPI.TriggerName(j)

                                        ' An empty PluginId falls back to PluginName. This value
                                        ' becomes the part before the colon in
                                        ' GetFullTriggerList's key.
                                        If HSPI.PluginId <> "" Then
                                            TrigNameUI.PlugIn = HSPI.PluginId
                                        Else
                                            TrigNameUI.PlugIn = HSPI.PluginName
                                        End If
                                        ' A null InstanceName is replaced with an empty string on
                                        ' the holder itself, not only in the entry.
                                        If HSPI.InstanceName Is Nothing Then HSPI.InstanceName = ""
                                        TrigNameUI.PlugInInst = HSPI.InstanceName
                                        TrigNameUI.Trigger = Convert.ToInt32(TT)
                                        TrigNameUI.Plug_Trigger = j
                                        TrigNameUI.SubTrigger = 0
                                    Catch
                                        TrigNameUI.Text = Nothing
                                    End Try
                                    If TrigNameUI.Text IsNot Nothing Then
                                        If Not String.IsNullOrEmpty(TrigNameUI.Text.Trim) Then colTNUIS.Add(TrigNameUI)
                                    End If
                                Next
                            Catch
                                'this plugin does not appear to have triggers
                            End Try
                        Catch
                        End Try
                    End If
                Next
                Return colTNUIS.ToArray()
            Else
                'something other than plugin trigger
                If ConditionsOnly Then
                    ' Non-plug-in types are asked HasConditions with number 0, since they have no
                    ' per-trigger numbering.
                    If Not TrigBase.HasConditions(0) Then Return colTNUIS.ToArray
                Else
                    If Not TrigBase.HasTriggers Then Return colTNUIS.ToArray
                End If
                TrigNameUI = Nothing
                TrigNameUI.Text = TrigBase.TriggerName
                TrigNameUI.Trigger = Convert.ToInt32(TT)
                TrigNameUI.SubTrigger = 0
                colTNUIS.Add(TrigNameUI)
                Return colTNUIS.ToArray()
            End If
        End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
        ''' <summary>
        ''' Tells the page whether to show the edit link for one action of an event. It returns True
        ''' when the action carries the always-display-edit-link flag or is not configured yet.
        ''' index is a zero-based position in the array that GetAll returns for conditional group
        ''' groupIndex. An empty group, a missing event or an out-of-range index all yield False.
        ''' </summary>
        Public Shared Function action_then_edit(ref As Integer, index As Integer, groupIndex As Integer) As Boolean
            Try
                Dim evI As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If evI IsNot Nothing Then
                    Dim EvActs() As Classes.EvAct_BASE = evI.ConditionalActions(groupIndex).GetAll()
                    If EvActs.Count > 0 Then
                        ' Or evaluates both sides, so ActionConfigured is read even when the flag
                        ' is already set.
                        If EvActs(index).MiscCheck(Classes.evActMISC.EvActMisc_Then_Blank_Always_Display_Edit_Link) Or Not EvActs(index).ActionConfigured Then Return True
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function
        ''' <summary>
        ''' A missing event, group or index yields Nothing rather than an exception.
        ''' </summary>
        Public Shared Function action_by_index(ref As Integer, index As Integer, groupIndex As Integer) As Classes.EvAct_BASE
            Try
                Dim evI As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If evI IsNot Nothing Then
                    Return evI.ConditionalActions(groupIndex).GetOne(index)
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function


        ''' <summary>
        ''' Group-level counterpart of action_then_edit that reads the event group's GlobalActions.
        ''' A missing group or action throws inside the Try and is reported as False.
        ''' </summary>
        Public Shared Function group_action_then_edit(ref As Integer, index As Integer) As Boolean
            Try
                Dim EvAct As Classes.EvAct_BASE = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref).GlobalActions.GetOne(index)
                If EvAct.MiscCheck(Classes.evActMISC.EvActMisc_Then_Blank_Always_Display_Edit_Link) Or Not EvAct.ActionConfigured Then Return True
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Any lookup failure is reported as False, so the event is then treated as not being in
        ''' advanced mode.
        ''' </summary>
        Public Shared Function advanced_mode_enabled(evref As Integer) As Boolean
            Try
                Dim EvI As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(evref)
                If EvI IsNot Nothing Then
                    If EvI.MiscCheck(Classes.evMISC.EvMisc_AdvancedMode) Then
                        Return True
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Builds the action-type choice list for one conditional action. The last argument to
        ''' GetFullActionList is True only when the group has conditions and the action is the last
        ''' in the group. For example, with 3 actions and 1 condition, index 2 passes True and index
        ''' 0 passes False. An empty group lists choices for NONE_, and that flag then depends only
        ''' on whether conditions exist.
        ''' </summary>
        Public Shared Function action_list(ref As Integer, index As Integer, groupIndex As Integer) As List(Of functions.NameValue)
            Try
                Dim evI As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
                If evI IsNot Nothing Then
                    Dim EvActs() As Classes.EvAct_BASE = evI.ConditionalActions(groupIndex).GetAll()
                    Dim Conds As Integer = evI.ConditionalActions(groupIndex).GetAllConditions.Count
                    Dim EvAct As Classes.EvAct_BASE
                    If EvActs.Count > 0 Then
                        EvAct = EvActs(index)
                        ' Set before GetFullActionList is called, so that call sees the action in
                        ' advanced mode.
                        EvAct.ActionAdvancedMode = True
                        Dim al As List(Of functions.NameValue) = GetFullActionList(EvAct.Action_Type, EvAct, True, (Conds > 0 AndAlso index = EvActs.Count - 1))

                        Return al
                    Else
                        Dim al As List(Of functions.NameValue) = GetFullActionList(Classes.ACTION_TYPE.NONE_, Nothing, True, Conds > 0)

                        Return al
                    End If

                End If
            Catch ex As Exception
            End Try
            Return New List(Of NameValue)
        End Function

        ''' <summary>
        ''' Group-action counterpart of action_list. It passes False for both trailing arguments,
        ''' where action_list passes True and the last-action flag. A null group, or an index past
        ''' the end of the array, gives an empty list.
        ''' </summary>
        Public Shared Function group_action_list(ref As Integer, index As Integer) As List(Of functions.NameValue)
            Try
                Dim evG As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref)
                If evG IsNot Nothing Then
                    Dim EvActs() As Classes.EvAct_BASE = evG.GlobalActions.GetAll()
                    Dim EvAct As Classes.EvAct_BASE
                    If EvActs.Count > 0 Then
                        EvAct = EvActs(index)
                        Dim al As List(Of functions.NameValue) = GetFullActionList(EvAct.Action_Type, EvAct, False, False)
                        Return al
                    Else
                        Dim al As List(Of functions.NameValue) = GetFullActionList(Classes.ACTION_TYPE.NONE_, Nothing, False, False)
                        Return al
                    End If
                End If
            Catch ex As Exception
            End Try
            Return New List(Of functions.NameValue)
        End Function

        ''' <summary>
        ''' Looks the action up among the group's actions when grpact is True, and otherwise in the
        ''' event's conditional group. The CType to EvACT_SPEAK throws for any other action type;
        ''' that exception is caught and reported as False, as are a missing event or group.
        ''' </summary>
        Public Shared Function action_speak_speaker_selected(ref As Integer, index As Integer, groupIndex As Integer, speaker_host As String, speaker_instance As String, grpact As Boolean) As Boolean
            Try
                Dim EvAct As Classes.EvAct_BASE
                If grpact Then EvAct = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref).GlobalActions.GetOne(index) Else EvAct = Scheduler.Global_Vars2.EventManager.GetEvent(ref).ConditionalActions(groupIndex).GetOne(index)
                If EvAct IsNot Nothing Then
                    Dim EvAct_Speak As Classes.EvACT_SPEAK = CType(EvAct, Classes.EvACT_SPEAK)
                    If EvAct_Speak IsNot Nothing Then
                        Return EvAct_Speak.IsSpeakerSelected(speaker_host, speaker_instance)
                    End If
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Uses the same lookup and cast as action_speak_speaker_selected but returns the action's
        ''' SCList. Any failure returns a new empty list rather than Nothing.
        ''' </summary>
        Public Shared Function action_speak_selected_speaker_clients(ref As Integer, index As Integer, groupIndex As Integer, grpact As Boolean) As List(Of Classes.clsSpeakerClientInfo)
            Try
                Dim EvAct As Classes.EvAct_BASE
                If grpact Then EvAct = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref).GlobalActions.GetOne(index) Else EvAct = Scheduler.Global_Vars2.EventManager.GetEvent(ref).ConditionalActions(groupIndex).GetOne(index)
                If EvAct IsNot Nothing Then
                    Dim EvAct_Speak As Classes.EvACT_SPEAK = CType(EvAct, Classes.EvACT_SPEAK)
                    If EvAct_Speak IsNot Nothing Then
                        Return EvAct_Speak.SCList
                    End If
                End If
            Catch ex As Exception
            End Try
            Return New List(Of Classes.clsSpeakerClientInfo)
        End Function

        ''' <summary>
        ''' The GetOne result is converted implicitly to EvACT_PLAYAUDIOFILE on assignment. A
        ''' different action type therefore raises a cast exception, which is caught and reported as
        ''' False.
        ''' </summary>
        Public Shared Function action_audio_speaker_selected(ref As Integer, index As Integer, groupIndex As Integer, speaker_host As String, speaker_instance As String, grpact As Boolean) As Boolean
            Try
                Dim EvAct As Classes.EvACT_PLAYAUDIOFILE
                If grpact Then EvAct = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref).GlobalActions.GetOne(index) Else EvAct = Scheduler.Global_Vars2.EventManager.GetEvent(ref).ConditionalActions(groupIndex).GetOne(index)
                If EvAct IsNot Nothing Then
                    Return EvAct.IsSpeakerSelected(speaker_host, speaker_instance)
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Uses the same lookup and implicit conversion as action_audio_speaker_selected, returning
        ''' SCList on success and a new empty list on any failure.
        ''' </summary>
        Public Shared Function action_audio_speaker_selected_list(ref As Integer, index As Integer, groupIndex As Integer, grpact As Boolean) As List(Of Classes.clsSpeakerClientInfo)
            Try
                Dim EvAct As Classes.EvACT_PLAYAUDIOFILE
                If grpact Then EvAct = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref).GlobalActions.GetOne(index) Else EvAct = Scheduler.Global_Vars2.EventManager.GetEvent(ref).ConditionalActions(groupIndex).GetOne(index)
                If EvAct IsNot Nothing Then
                    Return EvAct.SCList
                End If
            Catch ex As Exception
            End Try
            Return New List(Of Classes.clsSpeakerClientInfo)
        End Function

        ''' <summary>
        ''' Change-audio counterpart of action_audio_speaker_selected. The implicit conversion to
        ''' EvACT_CHANGE_AUDIO makes any other action type report False.
        ''' </summary>
        Public Shared Function action_changeaudio_speaker_selected(ref As Integer, index As Integer, groupIndex As Integer, speaker_host As String, speaker_instance As String, grpact As Boolean) As Boolean
            Try
                Dim EvAct As Classes.EvACT_CHANGE_AUDIO
                If grpact Then EvAct = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref).GlobalActions.GetOne(index) Else EvAct = Scheduler.Global_Vars2.EventManager.GetEvent(ref).ConditionalActions(groupIndex).GetOne(index)
                If EvAct IsNot Nothing Then
                    Return EvAct.IsSpeakerSelected(speaker_host, speaker_instance)
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function
        ''' <summary>
        ''' Returns the change-audio action's SCList, or a new empty list when the lookup or
        ''' conversion fails.
        ''' </summary>
        Public Shared Function action_changeaudio_speaker_selected_list(ref As Integer, index As Integer, groupIndex As Integer, grpact As Boolean) As List(Of Classes.clsSpeakerClientInfo)
            Try
                Dim EvAct As Classes.EvACT_CHANGE_AUDIO
                If grpact Then EvAct = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref).GlobalActions.GetOne(index) Else EvAct = Scheduler.Global_Vars2.EventManager.GetEvent(ref).ConditionalActions(groupIndex).GetOne(index)
                If EvAct IsNot Nothing Then
                    Return EvAct.SCList
                End If
            Catch ex As Exception
            End Try
            Return New List(Of Classes.clsSpeakerClientInfo)
        End Function

        ''' <summary>
        ''' Returns the control choices stored on a device action for device dvref. The result
        ''' always has at least one element. A missing event, group or action, a non-device action,
        ''' an empty control list, or a null list (which throws on Count) all give a single entry
        ''' labelled "missing" with zero numeric arguments, so the selector always has an option.
        ''' </summary>
        Public Shared Function controls_by_ref(ByVal evref As Integer, dvref As Integer, action_order As Integer, groupIndex As Integer, grpact As Boolean) As List(Of Classes.EvACT_DEVICE.ControlAction)
            Dim SC As New List(Of Classes.EvACT_DEVICE.ControlAction)
            Dim SB As New Classes.EvACT_DEVICE.ControlAction("missing", 0, 0.0, 0)
            SC.Add(SB)

            Try
                Dim EvAct As Classes.EvACT_DEVICE
                ' action_order is passed to GetOne as the action's position; the CType throws for
                ' non-device actions, and the Catch falls through to SC.
                If grpact Then EvAct = CType(Scheduler.Global_Vars2.EventManager.GetEvGroup(evref).GlobalActions.GetOne(action_order), Classes.EvACT_DEVICE) Else EvAct = CType(Scheduler.Global_Vars2.EventManager.GetEvent(evref).ConditionalActions(groupIndex).GetOne(action_order), Classes.EvACT_DEVICE)
                If EvAct IsNot Nothing Then
                    Dim MyControls As List(Of Classes.EvACT_DEVICE.ControlAction) = EvAct.controlsbyref(dvref)
                    If MyControls.Count = 0 Then
                        MyControls = New List(Of Classes.EvACT_DEVICE.ControlAction)
                        Dim jimmy As New Classes.EvACT_DEVICE.ControlAction("missing", 0, 0.0, 0)
                        MyControls.Add(jimmy)
                    End If
                    Return MyControls
                End If
            Catch ex As Exception
            End Try

            Return SC
        End Function

        ''' <summary>
        ''' Lists the commands a device offers, as ControlAction entries, for a device reference
        ''' passed as text. The device is looked up in DeviceListSL under "K" plus the reference;
        ''' for example, "42" looks up "K42". An empty reference, a non-positive reference, an
        ''' unknown device, or a device whose first capability control is a color picker all yield
        ''' an empty list.
        ''' </summary>
        Public Shared Function controlsbyref(ByVal sdvRef As String) As List(Of Classes.EvACT_DEVICE.ControlAction)
            'a new control list = SB (controlByRef) measure up SC
            Dim SB As New List(Of Classes.EvACT_DEVICE.ControlAction)
            Dim dvref As Integer

            If sdvRef = "" Then
                Return SB
            End If
            Try
                ' Non-numeric text throws here and lands in the Catch, which logs with dvref still
                ' 0 and returns the empty list.
                dvref = Convert.ToInt32(sdvRef)
                If (dvref > 0) Then
                    Dim dev As Classes.DeviceClass = Nothing
                    Try
                        dev = CType(DeviceListSL("K" & dvref.ToString()), Scheduler.Classes.DeviceClass)

                    Catch ex As Exception
                        dev = Nothing
                    End Try
                    If dev IsNot Nothing Then
                        ' This first fetch, with True, is used only to see whether the leading
                        ' control is a color picker; such devices get no command list.
                        Dim SC2 As List(Of CAPI.CAPIControl) = CAPICode.CAPIGetAllControls(dev, True)
                        Dim bMyCaps As Boolean = False
                        Dim CAPI_UsedAsCaps As CAPI.CAPIControl = Nothing
                        If SC2 IsNot Nothing AndAlso SC2.Count > 0 Then
                            CAPI_UsedAsCaps = SC2(0)
                            If CAPI_UsedAsCaps IsNot Nothing AndAlso CAPI_UsedAsCaps.ControlType = HomeSeerAPI.Enums.CAPIControlType.Color_Picker Then bMyCaps = True
                        End If
                        If Not bMyCaps Then
                            ' The controls are fetched again with False, and this second list
                            ' supplies the commands.
                            SC2 = CAPICode.CAPIGetAllControls(dev, False)
                            If SC2 Is Nothing Then Return SB
                            If SC2.Count < 1 Then Return SB
                            Dim FakeL As String = ""
                            For Each SC3 As CAPI.CAPIControl In SC2
                                ' Controls without a label are skipped, so they never appear as
                                ' commands.
                                If StringIsNullOrEmpty(SC3.Label) Then Continue For
                                ' For devices at Version 4 or above, all controls except script
                                ' buttons take their label from the device's modern feature form,
                                ' which resolves the text for the control's value. If that lookup
                                ' throws, the control's own Label is kept. And evaluates both
                                ' sides here.
                                If dev.Version >= 4 And SC3.ControlType <> Enums.CAPIControlType.Button_Script Then
                                    Dim modernFeature = Util.Devices.Converters.ToModernFeature(dev)
                                    Try
                                        FakeL = modernFeature.StatusControls(SC3.ControlValue).GetLabelForValue(SC3.ControlValue, modernFeature.AdditionalStatusData.ToArray)
                                    Catch ex As Exception
                                        FakeL = SC3.Label
                                    End Try
                                Else
                                    FakeL = SC3.Label
                                End If
                                SB.Add(New Classes.EvACT_DEVICE.ControlAction(FakeL, SC3.ControlType, SC3.ControlValue, SC3.ControlUse))
                            Next
                        End If
                    End If
                End If
                Return SB
            Catch ex As Exception
                ' Failures are written to the monitor log and to the event debug output. The
                ' caller still receives whatever entries were collected before the exception.
                WriteMon("Error", "Exception generating a list of device commands (" & dvref.ToString() & ") for the event action page: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                fDEBUG_EVENTS("Exception generating a list of devices for the event action page: " & ex.Message)
                Return SB
            End Try
        End Function

        ''' <summary>
        ''' Returns the UI string the action builds for itself, passing a suffix made from evRef,
        ''' groupIndex and Action_Order. For example, evRef 12, groupIndex 0 and Action_Order 3 give
        ''' "_12_G0_A3". For group actions, groupIndex still appears as passed. A missing action or
        ''' any exception returns an empty string.
        ''' </summary>
        Public Shared Function action_build_ui(ref As Integer, index As Integer, groupIndex As Integer, grpact As Boolean) As String
            Try
                Dim EvAct As Classes.EvAct_BASE
                If grpact Then EvAct = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref).GlobalActions.GetOne(index) Else EvAct = Scheduler.Global_Vars2.EventManager.GetEvent(ref).ConditionalActions(groupIndex).GetOne(index)
                If EvAct IsNot Nothing Then
                    Return EvAct.BuildUI("_" & EvAct.evRef.ToString() & "_G" & groupIndex & "_A" & EvAct.Action_Order.ToString())
                End If
            Catch ex As Exception
            End Try
            Return ""
        End Function
    End Class


End Module

End Namespace
