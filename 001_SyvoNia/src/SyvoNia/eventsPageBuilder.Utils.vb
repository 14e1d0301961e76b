' Helpers for the events page builder. One group keeps its events' expanded or collapsed state in
' step with the browser by flipping each event's UIExpanded flag, queuing sliding-tab commands in
' pageCommands and then redrawing the group header. Another creates a default event. Others build
' drop lists of triggers, actions and event types with the current choice marked, and one renders
' a device-reference page. The rest count filtered events, build the list heading, and decide
' whether a group can be deleted. All event and group data is read from and written to
' Scheduler.Global_Vars2.EventManager.
Imports System.Text
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports HomeSeerAPI
Imports Scheduler.clsJQuery
Imports System.Text.RegularExpressions

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits clsPageBuilder


#Region "Page Events And Utilities"


    ''' <summary>
    ''' Fetches every event in the group, of any type, and for each one queues a close command and
    ''' clears its UIExpanded flag. It then redraws the group's header. A GroupRef below 1 means no
    ''' group, so the method does nothing; an empty or failed lookup also ends it quietly.
    ''' </summary>
    Private Sub Util_Collapse_Group_Events_Slider(GroupRef As Integer, UserName As String)
        If GroupRef < 1 Then Exit Sub
        If UserName Is Nothing Then UserName = ""

        'Get the events for the group
        Dim Evs As List(Of Classes.EventClass)=Nothing

        ' A lookup exception is turned into Nothing, so a failure behaves the same as a group with
        ' no events.
        Try
            Evs	= Scheduler.Global_Vars2.EventManager.GetEvents(GroupRef, "All Types")

        Catch ex As Exception
            Evs	= Nothing
        End Try
        If Evs Is Nothing Then Exit Sub
        If Evs.Count < 1 Then Exit Sub

        Try
            For Each EV As Classes.EventClass In Evs
                'Collapse the event
                If EV Is Nothing Then Continue For
                ' The element id names the sliding tab to close; for example, event reference 42
                ' gives "EventTab_42".
                pageCommands.Add("slidingtabclose", "EventTab_"& EV.evRef.ToString)
                EV.UIExpanded = False
            Next

            'Refresh the group header
            Dim EVG As EventGroup=Nothing
            ' The group lookup has its own guard, so a failure here only skips the header redraw;
            ' the close commands already queued stay in place.
            Try
                EVG = Scheduler.Global_Vars2.EventManager.GetEvGroup(GroupRef)
            Catch ex As Exception
                EVG	= Nothing
            End Try
            If EVG IsNot Nothing Then DIV_Refresh_Events_Slider_Selected(EVG.Group, EVG.Ref)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds an event with a fresh reference and the name "New Event" and files it under the group
    ''' named "New Group". It records that group in TopGroupRef and the event in NewEventRef. Any
    ''' exception ends the method silently. If that happens before AddEvent, the event is never
    ''' registered, although a newly created group may already have been added.
    ''' </summary>
    Private Sub Util_CreateNewEvent()
        Dim EV As EventClass = Nothing
        Try
            EV	= New EventClass
            EV.evRef	= Scheduler.Global_Vars2.EventManager.GenEvRef
            EV.Name	= "New Event"

            Dim evg As EventGroup	= Nothing
            Try
                evg	= Scheduler.Global_Vars2.EventManager.GetEvGroup("New Group")
            Catch ex As Exception
                evg	= Nothing
            End Try
            ' An existing "New Group" is reused, so repeated creations gather in one group. A new
            ' group is made only when the lookup fails or finds nothing.
            If evg Is Nothing Then
                evg	= New EventGroup
                evg.Group	= "New Group"
                Scheduler.Global_Vars2.EventManager.AddGroup(evg)
            End If
            EV.SetEvGroup = evg.Ref
            TopGroupRef	= evg.Ref

            EV.sType	= ""
            ' A blank type and a cleared DisableDelete flag mean the new event starts untyped and
            ' can be deleted.
            EV.Misc_Clear(evMISC.DisableDelete)

            ' The global gNewEventDisabled setting makes new events start out disabled.
            If gNewEventDisabled Then EV.Misc_Set(evMISC.IsDISABLED)

            ' A triggers collection is created only when the new event does not already have one.
            If EV.Triggers Is Nothing Then EV.Triggers	= New clsTriggersInEvent(EV.evRef)

            'Add the default time of day trigger. (Replaces standard cron format.)
            Dim TimeTrig As New EvTrig_TIME()
            ' The trigger is marked as a time-of-day trigger and explicitly not cron-built, then
            ' appended with the position argument -1.
            TimeTrig.Misc_Set(EvTrigMISC.TimeOfDayTrigger)
            TimeTrig.Misc_Clear(EvTrigMISC.WasBuiltFromCron)
            EV.Triggers.Add(TimeTrig, -1)

            ' The event is registered only after it is fully set up, and NewEventRef is set only
            ' when registration did not throw.
            Scheduler.Global_Vars2.EventManager.AddEvent(EV, True)
            NewEventRef = EV.evRef
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Mirrors the collapse helper but sets UIExpanded to True and queues open commands. The same
    ''' guards apply: a GroupRef below 1, a failed lookup or an empty group ends the method quietly.
    ''' </summary>
    Private Sub Util_Expand_Group_Events_Slider(GroupRef As Integer, UserName As String)
        If GroupRef < 1 Then Exit Sub
        If UserName Is Nothing Then UserName = ""

        'Get the events for the group
        Dim Evs As List(Of Classes.EventClass)=Nothing

        Try
            Evs	= Scheduler.Global_Vars2.EventManager.GetEvents(GroupRef, "All Types")

        Catch ex As Exception
            Evs	= Nothing
        End Try
        If Evs Is Nothing Then Exit Sub
        If Evs.Count < 1 Then Exit Sub

        Try
            For Each EV As EventClass In Evs
                'Expand the event
                If EV Is Nothing Then Continue For
                EV.UIExpanded	= True
                pageCommands.Add("slidingtabopen", "EventTab_"& EV.evRef.ToString)
            Next

            'Refresh the group header
            Dim EVG As EventGroup	= Nothing
            Try
                EVG	= Scheduler.Global_Vars2.EventManager.GetEvGroup(GroupRef)
            Catch ex As Exception
                EVG	= Nothing
            End Try
            If EVG IsNot Nothing Then DIV_Refresh_Events_Slider_Selected(EVG.Group, EVG.Ref)
        Catch ex As Exception

        End Try


    End Sub

#End Region

#Region "Public Utils API"

    ''' <summary>
    ''' Builds the trigger drop list named sName, or "GetTriggerList" by default, with the id "ID_"
    ''' plus that name. It walks every TRIGGER_TYPE value and asks Util_TriggerNameUIStart for that
    ''' type's entries, filtered by ConditionsOnly and AllowGlobalCond. Entries with blank text are
    ''' skipped.
    ''' </summary>
    Private Shared Function Util_GetFullTriggerList(eTT As Classes.TRIGGER_TYPE, ByRef Trig As EvTrig_BASE, sName As String, DivUpdateOnChange As String, Optional ConditionsOnly As Boolean = True, Optional AllowGlobalCond As Boolean = False) As jqDropList
        If StringIsNullOrEmpty(sName) Then sName	= "GetTriggerList"

        Dim jqA As New jqDropList(sName, "Events", True)
        jqA.id	= "ID_"& sName

        Dim WriteSelect As Boolean=False

        ' IsDefined decides whether eTT can select an entry. ConditionGlobal counts only when
        ' AllowGlobalCond is set; any other defined enum value counts.
        Dim IsDefined As Boolean = False
        If eTT = Classes.TRIGGER_TYPE.ConditionGlobal Then
            IsDefined	= AllowGlobalCond
        Else
            IsDefined	= [Enum].IsDefined(GetType(Classes.TRIGGER_TYPE), eTT)
        End If

        Dim TrigList As New List(Of Scheduler.Classes.Pair)

        Dim T As Classes.TRIGGER_TYPE
        Dim tnuia As structTNUI()
        Dim PTI As EvTrig_PLUGIN=Nothing

        ' An eTT that is not a defined member means nothing is chosen yet, so a placeholder with
        ' value "-1" goes first. For example, -2 gives "(Choose a Condition)" and -1 gives
        ' "(Choose a Trigger or Condition)".
        If Not [Enum].IsDefined(GetType(Classes.TRIGGER_TYPE), eTT) Then
            Dim LoopNumber As Integer = CInt(eTT)
            Dim P As New Scheduler.Classes.Pair
            If LoopNumber < -1 Then
                P.Name = "(Choose a Condition)"
            Else
                P.Name = "(Choose a Trigger or Condition)"
            End If
            P.Value = "-1"
            TrigList.Add(P)

            jqA.AddItem(P.Name, P.Value, False)

        End If

        'Will cycle thru ALL types of triggers and test to see if matching trigger name structures are attached to the class.
        For Each T In [Enum].GetValues(GetType(Classes.TRIGGER_TYPE))
            tnuia=Util_TriggerNameUIStart(T, ConditionsOnly, AllowGlobalCond)
            If tnuia Is Nothing Then Continue For
            If tnuia.Length < 1 Then Continue For

            For Each tnUI As structTNUI In tnuia
                WriteSelect=False
                If tnUI.Text Is Nothing Then Continue For
                If String.IsNullOrEmpty(tnUI.Text.Trim) Then Continue For

                Dim P As New Scheduler.Classes.Pair
                P.Name	= tnUI.Text
                If StringIsNullOrEmpty(P.Name) Then Continue For

                If tnUI.Trigger = TRIGGER_TYPE.PlugIn Then
                    If tnUI.PlugIn Is Nothing Then tnUI.PlugIn	= ""
                    If tnUI.PlugInInst Is Nothing Then tnUI.PlugInInst	= ""
                    ' Plug-in entries are keyed by plug-in, instance and sub-trigger number, all
                    ' trimmed; for example, plug-in "PI", instance "1" and sub-trigger 3 give
                    ' "PI:1_3". Other entries use the numeric trigger type.
                    P.Value	= tnUI.PlugIn.Trim & ":"& tnUI.PlugInInst.Trim & "_"& tnUI.Plug_Trigger.ToString
                Else
                    P.Value	= CInt(tnUI.Trigger).ToString()
                End If

                ' For a non-plug-in type, the entry whose trigger type equals eTT is selected. All
                ' plug-in entries share one type, so for PlugIn the current trigger's plug-in
                ' trigger name is matched against the entry text instead, ignoring case and outer
                ' spaces.
                If IsDefined Then
                    If eTT <> TRIGGER_TYPE.PlugIn Then
                        If eTT = tnUI.Trigger Then WriteSelect	= True
                    Else
                        If Trig IsNot Nothing Then
                            If Trig.TriggerType=TRIGGER_TYPE.PlugIn Then
                                PTI	= CType(Trig, EvTrig_PLUGIN)
                                Dim s1 As String=PTI.PlugTriggerName(PTI.mvarTI.TANumber).Trim.ToLower
                                Dim s2 As String=P.Name.Trim.ToLower
                                If s1=s2 Then WriteSelect	= True
                            End If
                        End If
                    End If
                Else
                    ' With no defined type, only entries whose trigger value is -1 are marked
                    ' selected.
                    If CInt(tnUI.Trigger)= -1 Then WriteSelect	= True
                End If

                jqA.AddItem(P.Name, P.Value, WriteSelect)
            Next

        Next

        Return jqA
    End Function 'util_GetFullTriggerList

    ''' <summary>
    ''' Builds the action drop list, or "GetActionList" by default, from every ACTION_TYPE value
    ''' using Util_ActionNameUIStart. Non-plug-in entries carry the numeric action type and are
    ''' selected when their type equals Act. Plug-in entries carry "plugin:instance_sub" and are
    ''' selected when Action is a plug-in action with the same name, instance and sub-action number.
    ''' </summary>
    Private Shared Function Util_GetFullActionList(Act As Classes.ACTION_TYPE, ByRef Action As EvAct_BASE, sName As String, DivUpdateOnChange As String, IncludeGlobalAction As Boolean) As jqDropList
        If StringIsNullOrEmpty(sName) Then sName	= "GetActionList"

        Dim jqA As New jqDropList(sName, "Events", True)

        Dim WriteSelect As Boolean=False

        Dim IsDefined As Boolean =False
        If [Enum].IsDefined(GetType(Classes.ACTION_TYPE), Act) Then
            IsDefined	= True
        Else
            IsDefined	= False
        End If

        Dim ActList As New List(Of Scheduler.Classes.Pair)

        Dim A As Classes.ACTION_TYPE
        Dim anuia As structANUI()=Nothing
        Dim PAI As EvACT_PLUGIN =Nothing

        Dim foundSelected As Boolean=False

        For Each A In [Enum].GetValues(GetType(Classes.ACTION_TYPE))
            If A<>Classes.ACTION_TYPE.PlugIn Then
                ' foundSelected is set before the global-action filter and the empty-entry checks.
                ' So a matching type that is skipped or has no entries still stops the placeholder
                ' from being added.
                If A=Act Then foundSelected	= True
                WriteSelect = False
                If A=Act Then WriteSelect	= True
                ' Combo global actions are listed only when IncludeGlobalAction is set.
                If A=ACTION_TYPE.ComboGlobalAction And Not IncludeGlobalAction Then Continue For

                anuia	= Util_ActionNameUIStart(A)
                If anuia Is Nothing Then Continue For
                If anuia.Count < 1 Then Continue For
                For Each anuis As structANUI In anuia
                    If anuis.Text Is Nothing Then Continue For
                    If String.IsNullOrEmpty(anuis.Text.Trim) Then Continue For
                    jqA.AddItem(anuis.Text, CType(CInt(anuis.Action), String), WriteSelect)
                Next
            Else
                anuia	= Util_ActionNameUIStart(A)
                If anuia Is Nothing Then Continue For
                If anuia.Count < 1 Then Continue For

                For Each anuis As structANUI In anuia
                    WriteSelect	= False
                    If anuis.Text Is Nothing Then Continue For
                    If String.IsNullOrEmpty(anuis.Text.Trim) Then Continue For

                    If anuis.PlugInInst Is Nothing Then anuis.PlugInInst	= ""
                    If anuis.PlugIn Is Nothing Then anuis.PlugIn	= ""
                    If Action IsNot Nothing Then
                        If Action.Action_Type=ACTION_TYPE.PlugIn Then
                            PAI	= Nothing
                            Try
                                ' A failed cast becomes Nothing, so a mismatched action object
                                ' simply leaves no plug-in entry selected.
                                PAI	= CType(Action, EvACT_PLUGIN)
                            Catch ex As Exception
                                PAI	= Nothing
                            End Try
                            If PAI IsNot Nothing Then
                                If anuis.PlugInInst Is Nothing Then anuis.PlugInInst	= ""
                                If anuis.PlugIn Is Nothing Then anuis.PlugIn	= ""
                                ' Name and instance are compared trimmed and without case, but the
                                ' sub-action number must match exactly.
                                If PAI.pi_Name.Trim.ToLower=anuis.PlugIn.Trim.ToLower Then
                                    If PAI.pi_Instance.Trim.ToLower=anuis.PlugInInst.Trim.ToLower Then
                                        If PAI.mvarAI.TANumber=anuis.Action_Sub Then
                                            foundSelected	= True
                                            WriteSelect	= True
                                        End If
                                    End If
                                End If
                            End If
                        End If

                    End If
                    jqA.AddItem(anuis.Text, anuis.PlugIn.Trim & ":"& anuis.PlugInInst.Trim & "_"& anuis.Action_Sub.ToString, WriteSelect)
                Next
            End If

        Next

        ' When nothing matched, a "(Choose an Action)" entry with value "-1" is inserted at
        ' position 0 of the items list and made the selected index, so it appears ahead of every
        ' real action.
        If Not foundSelected Then
            Dim P As New Scheduler.Classes.Pair
            P.Name = "(Choose an Action)"
            P.Value = "-1"
            jqA.items.Insert(0, P)
            jqA.selectedItemIndex = 0

        End If


        Return jqA
    End Function 'util_GetFullActionList

    ''' <summary>
    ''' Finds a device in one of three ways, in order: a "dvRef" state pair, then "dvref" text in
    ''' strdvRef, then the global gDVRef. A device found by either of the first two ways sets
    ''' gSelectedGroupWeb to "(Device Reference)". It then returns a page with a title bar and a
    ''' body message. On Error Resume Next skips any failing statement and carries on, so bad input
    ''' gives the invalid-reference text rather than an exception.
    ''' </summary>
    Friend Shared Function Util_GetDeviceReferenceEvents(ByRef confPage As Web_Server.confPageBuilder, ByRef state As StateObject, strdvRef As String) As String
        Dim PageText As clsString
        Dim intNumStatePairs As Integer
        Dim intLoopCount As Short
        Dim s As String=""
        Dim dvRef As Integer
        Dim DevClx As DeviceClass=Nothing
        Dim GroupFoundInSlider As Boolean=False

        On Error Resume Next

        'Note: This proc properly sets the gSelectedGroupWeb variable for gaining the global setting.
        'It does not take a command to set or change the Slider Group Selection!!!

        PageText = New clsString

        If state.tPair IsNot Nothing Then
            intNumStatePairs = state.tPair.Length
            If intNumStatePairs > 0 Then
                For intLoopCount = 0 To intNumStatePairs - 1
                    If state.tPair(intLoopCount).Name = "dvRef" Then
                        ' Val reads only the leading number, so "12abc" gives 12 and text with no
                        ' leading number gives 0, which skips the lookup. Devices are keyed as "K"
                        ' plus the reference, for example "K12".
                        dvRef = CInt(Val(state.tPair(intLoopCount).Value.Trim))
                        If dvRef > 0 Then
                            DevClx = Scheduler.Global_Lists.DeviceListSL.Item("K" &  dvRef.ToString)
                            If DevClx IsNot Nothing Then gSelectedGroupWeb = "(Device Reference)"
                        End If
                    ElseIf state.tPair(intLoopCount).Name = "group" Then
                        ' Pairs are read in order, so a "group" pair after a "dvRef" pair replaces
                        ' "(Device Reference)" with the group's value.
                        gSelectedGroupWeb = state.tPair(intLoopCount).Value
                        GroupFoundInSlider = True
                    End If
                Next intLoopCount
            End If
        End If

        If DevClx Is Nothing Then
            If InStr(strdvRef.ToUpper, "DVREF") > 0 Then
                ' The offset of 6 skips "dvref" and one separator after it. For example,
                ' "x?dvref=57&y=1" gives "57&y=1", and the text is then cut at the first "&",
                ' leaving "57".
                s	= Mid(strdvRef, InStr(strdvRef.ToUpper, "DVREF") + 6)
                If InStr(s, "&") = 0 Then
                    strdvRef	= s.Trim
                Else
                    strdvRef	= Left(s, InStr(s, "&") - 1)
                End If
                ' The key uses the extracted text as it stands rather than the parsed number, so
                ' "057" would look up "K057".
                If IsNumeric(strdvRef) Then
                    If Val(strdvRef) > 0 Then
                        DevClx = Scheduler.Global_Lists.DeviceListSL.Item("K" &  strdvRef)
                        If DevClx IsNot Nothing Then gSelectedGroupWeb = "(Device Reference)"
                    End If
                End If
            End If
        End If

        If DevClx Is Nothing Then
            ' The fallback device leaves gSelectedGroupWeb unchanged.
            If gDVRef IsNot Nothing Then DevClx	= gDVRef
        End If

        PageText.Add(confPage.AddTitleBar("Events References", state.UserName, False))

        If DevClx Is Nothing Then
            'Handle error from device reference ID
            PageText.Add("<p><b>The device reference ID passed to this page was invalid.</b></p>")
        Else
            PageText.Add("Call to GetDeviceReferenceEvents has not been updated to go to the new Events page yet!")
        End If

        confPage.AddBody(PageText.value)
        Return confPage.BuildPage()

    End Function

    ''' <summary>
    ''' Adds up the sizes of the per-group lists and skips null ones; for example, lists of 3,
    ''' Nothing and 5 give 8. A null or empty outer list gives 0.
    ''' </summary>
    Private Function Util_GetPage_EventCount(ByRef colEV As List(Of List(Of Classes.EventClass))) As Integer
        If colEV Is Nothing Then Return 0
        If colEV.Count < 1 Then Return 0
        Dim TotMatch As Integer=0
        Dim GroupList As List(Of EventClass)

        For Each GroupList In colEV
            If GroupList Is Nothing Then Continue For
            TotMatch = TotMatch + GroupList.Count
        Next
        Return TotMatch


    End Function

    ''' <summary>
    ''' Builds a one-row table whose header cell spans 8 columns and ends with an "AddNewGroup"
    ''' button. If an exception occurs, its message is returned as the heading text instead of being
    ''' thrown.
    ''' </summary>
    Private Function Util_GetPage_Heading(TotMatch As Integer) As String
        Dim strHeading As New Text.StringBuilder

        Try


            strHeading.Append(HTML_StartTable(0, 0, -1, "", "full_width_table", , -1, -1) & vbCrLf)
            strHeading.Append(HTML_StartRow("", "", , "") & vbCrLf)
            strHeading.Append(HTML_StartCell("tableheader", 8, HTML_Align.Center, True, 0, "", , 0, "") & vbCrLf)

            ' The filter note appears only when the shown count differs from the manager's total,
            ' for example "Filtered, showing 8 of 20 Events."
            If TotMatch=Scheduler.Global_Vars2.EventManager.Count() Then
                strHeading.Append("Event Groups</font>" & vbCrLf)
            Else
                strHeading.Append("Event Groups</font>" & vbCrLf)
                strHeading.Append(AddNBSP(1))
                strHeading.Append(HTML_Font("", "", "HSFontB") & "Filtered, showing " & TotMatch.ToString & " of " & Scheduler.Global_Vars2.EventManager.Count().ToString & " Events.</font>" & vbCrLf)
            End If

            strHeading.Append(AddNBSP(4) & vbCrLf)
            Dim jqB As New jqButton("AddNewGroup", "", "Events", False)
            jqB.imagePathNormal	= "\images\HomeSeer\ui\Add_Below.png"
            jqB.toolTip	= "Add a new group."
            strHeading.Append(jqB.Build())
            strHeading.Append("</td>" & vbCrLf)

            strHeading.Append("</tr>" & vbCrLf & vbCrLf)

            strHeading.Append("</table>" & vbCrLf & vbCrLf)

            Return strHeading.ToString

        Catch ex As Exception
            Return "Exception generating the content heading for the events page: " & ex.Message

        End Try
    End Function



    ''' <summary>
    ''' Builds the 150-pixel-wide type list. It starts with a selected blank entry and, when MakeNew
    ''' is set, an "(Enter New Type Name)" entry with value "-1-1-1". These are followed by the
    ''' event manager's types, and the list returns early if there are none.
    ''' </summary>
    Private Shared Function Util_GetTypeListTypeSelected(sType As String, sName As String, MakeNew As Boolean) As jqDropList

        If StringIsNullOrEmpty(sName) Then sName	= "TypeListERROR"
        Dim jqA As New jqDropList(sName, "Events", True)

        jqA.style	= "width: 150px"

        jqA.AddItem("", "", True)
        If MakeNew Then jqA.AddItem("(Enter New Type Name)", "-1-1-1", False)
        Dim SelectType As Boolean = False

        Dim TypeList As Scheduler.Classes.Pair() = Scheduler.Global_Vars2.EventManager.TypeList
        If TypeList Is Nothing Then Return jqA
        If TypeList.Count < 1 Then Return jqA

        For Each p As Scheduler.Classes.Pair In TypeList
            ' A pair with neither a name nor a value is dropped; if only one is present, it fills
            ' the other.
            If String.IsNullOrEmpty(p.Name) And String.IsNullOrEmpty(p.Value) Then Continue For
            If String.IsNullOrEmpty(p.Name) Then p.Name	= p.Value
            If String.IsNullOrEmpty(p.Value) Then p.Value	= p.Name

            SelectType	= False
            ' A type is selected when its name equals sType, compared trimmed and without case.
            If sType.Trim.ToLower=p.Name.Trim.ToLower Then SelectType	= True
            jqA.AddItem(p.Name, p.Value, SelectType)
        Next

        Return jqA

    End Function

    ''' <summary>
    ''' Returns True for a missing group. Events are looked up only when the group has no global
    ''' actions or conditions, and a Nothing result counts as no events.
    ''' </summary>
    Private Shared Function Util_NukeTheGroup(ByRef EVG As EventGroup) As Boolean
        'Checks the conditions and actions added directly onto a group to see if it can be deleted.
        'This will delete subgroups automatically below groups that actually have events in them.
        'This is due to the assumption that any assigned actions to a group are critical. If there are no events in a group
        'empty subgroups to it can be automatically deleted.
        If EVG Is Nothing Then Return True

        'This means that there is no actions or conditions in the existing group 
        '(ie: like the Task group.)
        Dim DeleteGroup As Boolean = True
        If EVG.GlobalActions IsNot Nothing Then
            If EVG.GlobalActions.Count() > 0 Then DeleteGroup	= False
        End If
        If EVG.GlobalConditions IsNot Nothing Then
            If EVG.GlobalConditions.Count() > 0 Then DeleteGroup	= False
        End If

        If DeleteGroup Then
            Dim GroupEvents As List(Of EventClass)=Nothing

            ' A missing group name is replaced on the group itself by a single space before the
            ' event lookup.
            If EVG.Group Is Nothing Then EVG.Group	= " "
            GroupEvents	= Scheduler.Global_Vars2.EventManager.GetEvents(EVG.Ref, "All Types")
            If GroupEvents IsNot Nothing Then
                If GroupEvents.Count > 0 Then DeleteGroup	= False
            End If
        End If

        Return DeleteGroup
    End Function

#End Region


End Class
End Namespace
