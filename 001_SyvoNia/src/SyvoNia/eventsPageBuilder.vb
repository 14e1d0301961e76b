' Builds the HTML for the events page's group view: one table per event group with sliding tabs
' for its events, group conditions and group actions, plus the row for a single group condition
' and the controls for moving an event to another group or type. Content_Group is the entry point
' for a group. It calls Content_Group_All_Events, which builds one sliding tab per event the
' user's selectors allow. GlobalConditionsInUse and GlobalActionsInUse scan the group's events so
' that the "Group Conditions" and "Group Actions" tab labels can carry an in-use or caution
' tooltip. UpdateGroupActionsConditionsUnselectedTabStatus recomputes those same labels and queues
' them in divToUpdate under the same tab IDs, so they can be refreshed without rebuilding the
' page.
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits clsPageBuilder


#Region "Content_Windows"

    ' ReSharper disable once UnusedMember.Local
    Private Shared Function Content_Global_Conditions_SingleConditionRow(ByRef EVG As Scheduler.Classes.EventGroup, ByRef Trig As Scheduler.Classes.EvTrig_BASE, ByRef sUnique As String, ByRef iTrig As Integer, ByRef TrigGroup As Integer, ByVal LastOne As Boolean, Optional ForceEdit As Boolean = False) As String

        ' Both guards return a readable error string instead of throwing, so a bad call shows up
        ' as text inside the rendered page.
        If EVG Is Nothing Then Return "Error rendering global conditions row (TrigGroup=" & TrigGroup.ToString & ", TrigIndex=" & iTrig.ToString & "): The group reference passed is NOTHING."
        If Scheduler.Global_Utils.StringIsNullOrEmpty(sUnique) Then Return "Error rendering global conditions row (TrigGroup=" & TrigGroup.ToString & ", TrigIndex=" & iTrig.ToString & "): The unique ID string is NOTHING."
        Dim DropListIFANDIFOR As Scheduler.clsJQuery.jqDropList

        Dim sb As New Text.StringBuilder
        Dim AllowEdit As Boolean = False
        Dim DisplayOnly As Boolean = False
        Dim EditingActive As Boolean = False
        ' Rows alternate their style by trigger index parity: iTrig 0 and 2 use
        ' event_Conditions_0, iTrig 1 and 3 use event_Conditions_1.
        Dim CssClass As String = CStr(IIf(iTrig Mod 2 = 0, "event_Conditions_0", "event_Conditions_1"))
        Try
            ' Works out whether the row renders edit controls. ForceEdit always allows editing.
            ' Otherwise editing is allowed when there is no trigger yet, the trigger is not
            ' configured, the user chose to edit it, or the force-edit flag is still set.
            If ForceEdit Then
                AllowEdit = True
                If Trig IsNot Nothing Then
                    If Trig.TriggerConfigured Then
                        ' Once a trigger is configured, the force-edit-after-saving flag is
                        ' cleared here, before the flag is read again further down this method.
                        If Trig.Misc(Scheduler.Classes.evTrigMISC.ForceEditToSelectNewTriggerAfterSaving) Then
                            Trig.Misc_Clear(Scheduler.Classes.evTrigMISC.ForceEditToSelectNewTriggerAfterSaving)
                        End If
                    End If
                End If
            Else
                If Trig IsNot Nothing Then
                    EditingActive = Trig.Misc(Scheduler.Classes.evTrigMISC.UserSelectedTriggerToEdit)
                    If Trig.TriggerConfigured Then
                        If Trig.Misc(Scheduler.Classes.evTrigMISC.ForceEditToSelectNewTriggerAfterSaving) Then
                            Trig.Misc_Clear(Scheduler.Classes.evTrigMISC.ForceEditToSelectNewTriggerAfterSaving)
                        End If
                    Else
                        AllowEdit = True
                    End If
                    If EditingActive Then AllowEdit = True
                    If Trig.Misc(Scheduler.Classes.evTrigMISC.ForceEditToSelectNewTriggerAfterSaving) Then AllowEdit = True
                Else
                    AllowEdit = True
                End If
            End If

            Dim iandorif As enumAndOr = Nothing
            ' Picks the connective from the row's position. The first trigger of the first group
            ' is "IF", the first trigger of any later group is "OR IF", and every other trigger is
            ' "AND IF". For example, TrigGroup=2 with iTrig=0 gives OR.
            If iTrig = 0 And TrigGroup = 0 Then
                iandorif = enumAndOr._If
            ElseIf iTrig = 0 Then
                iandorif = enumAndOr._Or
            Else
                iandorif = enumAndOr._And
            End If

            ' An OR IF starts a new condition group, so a blank full-width spacer row goes in
            ' first to separate it from the previous group.
            If iandorif = enumAndOr._Or Then
                sb.Append(Web_UI_Util.HTML_StartRow(CssClass) & vbCrLf)
                sb.Append(Web_UI_Util.HTML_StartCell("event_CondThen_Width", 20, , True, 6) & vbCrLf)
                sb.Append(Web_UI_Util.AddNBSP(1))
                sb.Append("</td>" & vbCrLf)
                sb.Append("</tr>" & vbCrLf & vbCrLf)
            End If

            ' output the AND, IF or OR IF        
            sb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
            ' Empty placeholder div, keyed by sUnique, that sits above the condition row.
            sb.Append(Web_UI_Util.HTML_StartCell("event_Message", 20, Scheduler.Classes.HTML_Align.Left, True) & vbCrLf)
            sb.Append(clsPageBuilder.DivStart("DivGlobalConditionMessage" & sUnique) & vbCrLf)
            sb.Append(clsPageBuilder.DivEnd & vbCrLf)
            sb.Append("</td>" & vbCrLf)
            sb.Append("</tr>" & vbCrLf & vbCrLf)

            sb.Append(Web_UI_Util.HTML_StartRow(CssClass) & vbCrLf)
            ' Cell spans in this row are 1 + 16 + 3 = 20, which matches the 20 used by the
            ' full-width spacer and message rows.
            sb.Append(Web_UI_Util.HTML_StartCell("event_CondThen_Width", 1, , True) & vbCrLf)
            DropListIFANDIFOR = New Scheduler.clsJQuery.jqDropList("GlobalCondTrigIFANDIFORIF" & sUnique, "Events", True)
            If iandorif = enumAndOr._And Then sb.Append(Web_UI_Util.AddNBSP(2) & vbCrLf)

            ' When editable, the connective is a drop list. Its options depend on position: only
            ' IF for the very first row, only OR IF for the first row of a later group, and AND IF
            ' or OR IF for any other row, with the computed connective preselected.
            If AllowEdit Then
                If iTrig = 0 And TrigGroup = 0 Then
                    DropListIFANDIFOR.AddItem("IF", "if", CBool(IIf(iandorif = enumAndOr._If, True, False)))
                ElseIf iTrig = 0 And TrigGroup > 0 Then
                    DropListIFANDIFOR.AddItem("OR IF", "or if", CBool(IIf(iandorif = enumAndOr._Or, True, False)))
                Else
                    DropListIFANDIFOR.AddItem("AND IF", "and if", CBool(IIf(iandorif = enumAndOr._And, True, False)))
                    DropListIFANDIFOR.AddItem("OR IF", "or if", CBool(IIf(iandorif = enumAndOr._Or, True, False)))
                End If

                sb.Append(DropListIFANDIFOR.Build)
            Else
                ' Read-only rows print the connective as plain text. iandorif is always set to one
                ' of the three connectives above, so the "(Error)" case is never reached from this
                ' method.
                Select Case iandorif
                    Case enumAndOr._And
                        sb.Append("AND IF" & vbCrLf)
                    Case enumAndOr._If
                        sb.Append("IF" & vbCrLf)
                    Case enumAndOr._Or
                        sb.Append("OR IF" & vbCrLf)
                    Case enumAndOr._Undefined
                        sb.Append("(Error)" & vbCrLf)
                End Select

            End If

            sb.Append("</td>" & vbCrLf)
            sb.Append(Web_UI_Util.HTML_StartCell("event_Test_2_Width", 16, Scheduler.Classes.HTML_Align.Left, False) & vbCrLf)
            ' output the trigger, sub-trigger or the drop list to select a trigger
            Dim TriggerNameStructure As structTNUI()
            If Trig IsNot Nothing Then
                ' The trigger is marked as a condition before its sub-trigger names are built from
                ' it.
                Trig.Condition = True
                TriggerNameStructure = Util_SubTriggerNames(Trig, True)
                If TriggerNameStructure Is Nothing Then
                    sb.Append("Error.")
                Else
                    ' After a save with the force-edit flag still set, the trigger-type list is
                    ' shown again. In an AND position a Calendar_Rules trigger builds its list as
                    ' Deactivated_Trigger instead of its own type.
                    If Trig.Misc(Scheduler.Classes.evTrigMISC.ForceEditToSelectNewTriggerAfterSaving) Then
                        If iandorif = enumAndOr._And And Trig.TriggerType = Scheduler.Classes.TRIGGER_TYPE.Calendar_Rules Then
                            sb.Append(Util_GetFullTriggerList(Scheduler.Classes.TRIGGER_TYPE.Deactivated_Trigger, Trig, "GlobalCond" & sUnique, "DivGlobalCondition" & sUnique).Build)
                        Else
                            sb.Append(Util_GetFullTriggerList(Trig.TriggerType, Trig, "GlobalCond" & sUnique, "DivGlobalCondition" & sUnique).Build)
                        End If
                        If Trig.SubTriggerCount > 0 Then sb.Append(Util_SubTNUI_To_DropList(TriggerNameStructure, "SubGlobalCond" & sUnique, Trig, Trig.TriggerSubType, "DivGlobalCondition" & sUnique).Build)
                    ElseIf AllowEdit Then
                        ' edting an existing trigger
                        If Trig.SubTriggerCount > 0 Then
                            ' When a trigger has sub-triggers but none chosen yet (sub-type below
                            ' zero), both the trigger-type list and the sub-trigger list are
                            ' shown. Once a sub-type is set, only the sub-trigger list appears.
                            If Trig.TriggerSubType < 0 Then
                                sb.Append(Util_GetFullTriggerList(Trig.TriggerType, Trig, "GlobalCond" & sUnique, "DivGlobalCondition" & sUnique).Build)
                            End If
                            sb.Append(Util_SubTNUI_To_DropList(TriggerNameStructure, "SubGlobalCond" & sUnique, Trig, Trig.TriggerSubType, "DivGlobalCondition" & sUnique).Build)
                        Else
                            sb.Append(Util_GetFullTriggerList(Trig.TriggerType, Trig, "GlobalCond" & sUnique, "DivGlobalCondition" & sUnique).Build)
                        End If

                    Else
                        ' Neither editing nor force-edit applies, so the trigger's formatted text
                        ' is shown. DisplayOnly also stops the trigger's own edit UI from being
                        ' appended below.
                        sb.Append(Trig.FormatUI())
                        DisplayOnly = True
                    End If
                End If

            Else
                ' With no trigger, an unselected type list (type -1) is rendered, together with a
                ' hidden NewGlobalCondition field set to "-1" that goes back with the form.
                sb.Append(Util_GetFullTriggerList(-1, Trig, "GlobalCond" & sUnique, "DivGlobalCondition" & sUnique).Build)
                sb.Append(Web_UI_Util.AddHidden("NewGlobalCondition" & sUnique, "-1"))
            End If
            sb.Append("</td>" & vbCrLf)

            ' now output the add trigger button (uses jQuery to pop up edit screen)
            sb.Append(Web_UI_Util.HTML_StartCell("", 3, Scheduler.Classes.HTML_Align.Center, True) & vbCrLf)
            ' The end buttons get NoEdit mode while the user is already editing this trigger, and
            ' Edit mode otherwise. The boolean before LastOne tells them whether a trigger exists.
            sb.Append(Util_Add_Event_End_Buttons(sUnique, "EventGlobalCondForm" & sUnique, EVG.Ref, CType(IIf(EditingActive, enumEditButtonMode.NoEdit, enumEditButtonMode.Edit), enumEditButtonMode), False, False, False, CBool(IIf(Trig Is Nothing, False, True)), LastOne, enumAddButtonsType.GlobalConditions))
            sb.Append(vbCrLf & Web_UI_Util.AddNBSP(2) & vbCrLf)
            sb.Append("</td>" & vbCrLf)
            sb.Append("</tr>" & vbCrLf & vbCrLf)

            Dim sHoldCheckTriggers As String = ""

            ' now, if there is a trigger and a sub-trigger, format its UI
            If Trig IsNot Nothing Then
                ' The trigger's own configuration UI is built only for editable, non-display rows.
                ' If BuildUI returns an empty string, no extra row is emitted.
                If Not DisplayOnly Then
                    If Trig.Misc(Scheduler.Classes.evTrigMISC.ForceEditToSelectNewTriggerAfterSaving) Or AllowEdit Then
                        sHoldCheckTriggers = Trig.BuildUI(sUnique)
                        If Not Scheduler.Global_Utils.StringIsNullOrEmpty(sHoldCheckTriggers) Then
                            sb.Append(Web_UI_Util.HTML_StartRow(CssClass) & vbCrLf)
                            sb.Append(Web_UI_Util.HTML_StartCell("", 1, Scheduler.Classes.HTML_Align.Center, False) & vbCrLf)
                            sb.Append(Web_UI_Util.AddNBSP(1) & vbCrLf)
                            sb.Append("</td>" & vbCrLf)
                            sb.Append(Web_UI_Util.HTML_StartCell("", 19, Scheduler.Classes.HTML_Align.Left, False) & vbCrLf)
                            sb.Append(sHoldCheckTriggers)
                            sb.Append("</td>" & vbCrLf)
                            sb.Append("</tr>" & vbCrLf & vbCrLf)
                        End If
                    End If
                End If
            End If
            Return sb.ToString
        Catch ex As Exception
            ' Any failure while building collapses into a message string, so the caller still gets
            ' HTML text back.
            Return "Exception rendering Group Conditions Row: " & ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Determines if a GLOBAL action/set of actions is assigned to any event
    ''' </summary>
    ''' <param name="GroupRef">Group reference to check</param>
    ''' <returns>True if in use, else False</returns>
    Private Shared Function GlobalActionsInUse(ByVal GroupRef As Integer) As Boolean


        ' Returns True as soon as any event returned for GroupRef (all types) has an action of
        ' type Global_Action_Or_Condition. Null action slots are skipped.
        Dim EvList As List(Of Scheduler.Classes.EventClass) = Nothing
        EvList = EventManager.GetEvents(GroupRef, "All Types")
        For Each ev As Scheduler.Classes.EventClass In EvList
            Dim Acts() As Scheduler.Classes.EvAct_BASE = ev.GetEventActions
            For Each Act As Scheduler.Classes.EvAct_BASE In Acts
                If Act Is Nothing Then Continue For
                If Act.Action_Type = Scheduler.Classes.ACTION_TYPE.Global_Action_Or_Condition Then Return True
            Next
        Next

        Return False
    End Function
    ''' <summary>
    ''' Determines if a GLOBAL condition/set of conditions is assigned to any event
    ''' </summary>
    ''' <param name="GroupRef">Group reference to check</param>
    ''' <returns>True if in use, else False</returns>
    Private Shared Function GlobalConditionsInUse(ByVal GroupRef As Integer) As Boolean


        ' Same scan as GlobalActionsInUse, but over each event's triggers, looking for a
        ' Global_Condition_Or_Action_Ref trigger.
        Dim EvList As List(Of Scheduler.Classes.EventClass) = Nothing
        EvList = EventManager.GetEvents(GroupRef, "All Types")
        For Each ev As Scheduler.Classes.EventClass In EvList
            Dim Trigs() As Scheduler.Classes.EvTrig_BASE = ev.Triggers.GetAll
            For Each trig As Scheduler.Classes.EvTrig_BASE In Trigs
                If trig Is Nothing Then Continue For
                If trig.TriggerType = Scheduler.Classes.TRIGGER_TYPE.Global_Condition_Or_Action_Ref Then Return True
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Refreshes only the collapsed ("_unsel") labels of a group's conditions and actions tabs. The
    ''' keys match the "ConditionsFor_" and "ActionsFor_" tab IDs built in Content_Group, and the
    ''' label logic mirrors Content_Group so both paths produce the same text.
    ''' </summary>
    Private Sub UpdateGroupActionsConditionsUnselectedTabStatus(ByVal GroupRef As Integer)
        Dim TabText As String = ""
        Dim Grp As Scheduler.Classes.EventGroup = Nothing

        Try
            ' A lookup failure is treated the same as a missing group: nothing is queued.
            Grp = Scheduler.EventManager.GetEvGroup(GroupRef)
        Catch
            Grp = Nothing
        End Try

        If Grp Is Nothing Then Exit Sub

        TabText = "Group Conditions >"
        ' The tooltip icon is added only when the group has at least one global condition. A group
        ' with none keeps the bare label.
        If Grp IsNot Nothing AndAlso Grp.GlobalConditions.Count > 0 Then
            Dim tt As New Scheduler.clsJQuery.jqToolTip("")
            If GlobalConditionsInUse(Grp.Ref) Then
                tt.image = "\images\HomeSeer\ui\active.png"
                tt.toolTip = "Group conditions are used in at least one event"
            Else
                tt.image = "\images\HomeSeer\ui\Caution-yellow.png"
                tt.toolTip = "Group conditions are not assigned to any event."
            End If
            TabText &= tt.build
        End If
        divToUpdate.Add("ConditionsFor_" & GroupRef.ToString & "_unsel", TabText)

        TabText = "Group Actions >"
        If Grp IsNot Nothing AndAlso Grp.GlobalActions.Count > 0 Then
            Dim tt As New Scheduler.clsJQuery.jqToolTip("")
            If GlobalActionsInUse(Grp.Ref) Then
                tt.image = "\images\HomeSeer\ui\active.png"
                tt.toolTip = "Group actions are used in at least one event"
            Else
                tt.image = "\images\HomeSeer\ui\Caution-yellow.png"
                tt.toolTip = "Group actions are not assigned to any event."
            End If
            TabText &= tt.build
        End If
        divToUpdate.Add("ActionsFor_" & GroupRef.ToString & "_unsel", TabText)
    End Sub
    Private Shared Function Content_Group(ByRef GroupRef As Integer, ByVal UserName As String) As String

        ' A missing or blank user name yields an error string, while a non-positive GroupRef or a
        ' group that cannot be loaded yields an empty string.
        If UserName Is Nothing Then Return "ERROR: Content Group Slider, UserName is NOTHING"
        If String.IsNullOrEmpty(UserName.Trim) Then Return "ERROR: Content Group Slider, UserName is an empty value."
        If GroupRef < 1 Then Return ""


        Dim Grp As Scheduler.Classes.EventGroup = Nothing
        Try
            Grp = EventManager.GetEvGroup(GroupRef)
        Catch
            Grp = Nothing
        End Try
        If Grp Is Nothing Then Return ""


        Dim Groupnm As String = Grp.Group.Trim
        Dim sGroupRef As String = GroupRef.ToString
        Dim TabText As String = ""
        Dim mySlidingTab As Scheduler.clsJQuery.jqSlidingTab

        Dim SlidingTab_Actions As Scheduler.clsJQuery.jqSlidingTab
        Dim tabactions As Scheduler.clsJQuery.tabContent
        Dim SlidingTab_Conditions As Scheduler.clsJQuery.jqSlidingTab
        Dim tabconditions As Scheduler.clsJQuery.tabContent
        Dim sb As New Text.StringBuilder

        mySlidingTab = Nothing
        tabactions = Nothing
        tabconditions = Nothing


        Dim isAdvanced As Boolean
        ' Advanced action mode is read from the user's web data. It stays False when that data is
        ' absent or the lookup throws.
        If Not WebUserInformation Is Nothing Then

            Try
                isAdvanced = WebUserInformation.Data(UserName).ActionModeAdvanced

            Catch ex As Exception
                isAdvanced = False

            End Try

        End If
        sb.Append(Web_UI_Util.HTML_StartTable(0, 0, 100, "min-width:817px;", "event_Width") & vbCrLf)
        sb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
        sb.Append(Web_UI_Util.HTML_StartCell("", 20) & vbCrLf)

        ' The events tab is built open, with all of the group's event tabs as its content. The
        ' conditions and actions tabs below are built with empty content.
        mySlidingTab = New Scheduler.clsJQuery.jqSlidingTab("EventsFor_" & sGroupRef, "Events", False)
        With mySlidingTab.tab
            .tabName.Selected = Content_Tab_Selected_Group_Events(Groupnm, sGroupRef, UserName)
            .tabName.Unselected = "Events >"
            .tabContent = Content_Group_All_Events(GroupRef, isAdvanced, UserName)
        End With
        mySlidingTab.initiallyOpen = True

        sb.Append(mySlidingTab.Build)

        sb.Append("</td>" & vbCrLf)

        sb.Append("</tr>" & vbCrLf & vbCrLf)

        sb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
        sb.Append(Web_UI_Util.HTML_StartCell("", 20) & vbCrLf)

        ' ---------------------------------------------  conditions tab

        SlidingTab_Conditions = New Scheduler.clsJQuery.jqSlidingTab("ConditionsFor_" & sGroupRef, "Events", False)
        ' Same tooltip rule as UpdateGroupActionsConditionsUnselectedTabStatus: an in-use icon
        ' when any event references the group's conditions, and a caution icon when the group has
        ' conditions that no event uses.
        SlidingTab_Conditions.callGetOnOpenClose = True
        tabconditions = SlidingTab_Conditions.tab
        tabconditions.tabName.Unselected = "Group Conditions >"
        tabconditions.tabName.Selected = "Group Conditions:"

        If Grp IsNot Nothing AndAlso Grp.GlobalConditions.Count > 0 Then

            Dim tt As New Scheduler.clsJQuery.jqToolTip("")

            If GlobalConditionsInUse(Grp.Ref) Then
                tt.image = "\images\HomeSeer\ui\active.png"
                tt.toolTip = "Group conditions are used in at least one event"
            Else
                tt.image = "\images\HomeSeer\ui\Caution-yellow.png"
                tt.toolTip = "Group conditions are not assigned to any event."
            End If

            tabconditions.tabName.Unselected &= tt.build
            tabconditions.tabContent = ""
            SlidingTab_Conditions.initiallyOpen = False
        Else
            tabconditions.tabContent = ""
        End If

        sb.Append(SlidingTab_Conditions.Build)

        sb.Append("</td>" & vbCrLf)

        sb.Append("</tr>" & vbCrLf & vbCrLf)


        sb.Append(Web_UI_Util.HTML_StartRow() & vbCrLf)
        sb.Append(Web_UI_Util.HTML_StartCell("", 20) & vbCrLf)

        ' ---------------------------------------------  actions tab

        SlidingTab_Actions = New Scheduler.clsJQuery.jqSlidingTab("ActionsFor_" & sGroupRef, "Events", False)
        ' The actions tab repeats the conditions-tab pattern, using GlobalActions and
        ' GlobalActionsInUse.
        SlidingTab_Actions.callGetOnOpenClose = True
        tabactions = SlidingTab_Actions.tab
        tabactions.tabName.Selected = "Group Actions:"
        tabactions.tabName.Unselected = "Group Actions >"

        If Grp IsNot Nothing AndAlso Grp.GlobalActions.Count > 0 Then

            Dim tt As New Scheduler.clsJQuery.jqToolTip("")
            If GlobalActionsInUse(Grp.Ref) Then
                tt.image = "\images\HomeSeer\ui\active.png"
                tt.toolTip = "Group actions are used in at least one event"
            Else
                tt.image = "\images\HomeSeer\ui\Caution-yellow.png"
                tt.toolTip = "Group actions are not assigned to any event."
            End If

            tabactions.tabName.Unselected &= tt.build
            tabactions.tabContent = ""
            SlidingTab_Actions.initiallyOpen = False
        Else
            tabactions.tabContent = ""
        End If

        sb.Append(SlidingTab_Actions.Build)

        sb.Append("</td>" & vbCrLf)

        sb.Append("</tr>" & vbCrLf & vbCrLf)

        sb.Append("</table>" & vbCrLf & vbCrLf)

        Return sb.ToString


    End Function

    Private Shared Function Content_Group_All_Events(ByVal GroupRef As Integer, ByVal AdvancedMode As Boolean, ByVal User As String) As String
        ' Non-positive group refs and groups that cannot be loaded produce no markup. An empty or
        ' missing event list produces a "No Events" message instead.
        If GroupRef < 1 Then Return ""

        Dim EvList As List(Of Scheduler.Classes.EventClass)
        Dim sb As New text.StringBuilder
        Dim mySlidingTab As Scheduler.clsJQuery.jqSlidingTab = Nothing
        Dim TabText As String = ""
        Dim sb2 As New text.StringBuilder
        Dim myTab As Scheduler.clsJQuery.tabContent = Nothing

        Dim Grp As Scheduler.Classes.EventGroup = Nothing
        Dim sb3 As New text.StringBuilder

        Try

            Try
                Grp = EventManager.GetEvGroup(GroupRef)
            Catch
                Grp = Nothing
            End Try
            If Grp Is Nothing Then Return ""


            ' A null group name is normalized to an empty string before it is used in the messages
            ' below.
            If Scheduler.Global_Utils.StringIsNullOrEmpty(Grp.Group) Then Grp.Group = ""
            EvList = EventManager.GetEvents(GroupRef, "All Types")
            If EvList Is Nothing Then Return "No Events for group " & Grp.Group
            If EvList.Count < 1 Then Return "No Events for group " & Grp.Group


            Dim sHoldTab As String = ""

            For Each ev As Scheduler.Classes.EventClass In EvList
                If ev Is Nothing Then Continue For
                ' Events that do not match the user's selectors are left out entirely.
                If gSelectors.MatchesSelectors(ev, User) Then
                    sb2.Length = 0
                    sb3.Length = 0

                    sHoldTab = "_" & ev.evRef.ToString

                    ' Each event gets its own sliding tab, keyed by its evRef, with separate
                    ' selected and unselected headers.
                    mySlidingTab = New Scheduler.clsJQuery.jqSlidingTab("EventTab_" & ev.evRef.ToString, "Events", False)
                    mySlidingTab.callGetOnOpenClose = True
                    TabText = Content_Tab_Selected_SingleEvent(ev)


                    myTab = mySlidingTab.tab
                    myTab.tabName.Selected = TabText
                    myTab.tabName.Unselected = Content_Tab_UnSelected_SingleEvent(ev)

                    ' restore the last known state (A sliding tab can have internal states/elements like a permanently open trigger upload chooser)
                    If ev.UIExpanded Then
                        myTab.tabContent = DivStart("EntireEvent_" & ev.evRef.ToString) & vbCrLf
                        myTab.tabContent &= Content_SingleEvent(ev, AdvancedMode) & vbCrLf
                        myTab.tabContent &= DivEnd() & vbCrLf
                        mySlidingTab.initiallyOpen = True
                    End If
                    ' The expanded flag is reset after every render, so an event stays expanded
                    ' only if something sets the flag again before the next build.
                    ev.UIExpanded = False
                    sb.Append(mySlidingTab.Build)

                End If

            Next

            Return sb.ToString
        Catch ex As Exception
            Return "Exception building this content: " & ex.Message
        End Try
    End Function

    Private Shared Function Content_Group_Reassign_DropList(ByRef ev As Scheduler.Classes.EventClass) As String
        Dim DL As Scheduler.clsJQuery.jqDropList
        Dim sb As New Text.StringBuilder
        Dim GroupList As List(Of Scheduler.Classes.EventGroup)
        Dim TextBox As Scheduler.clsJQuery.jqTextBox
        If ev Is Nothing Then Return ""

        Try
            ' Errors while removing orphan groups are ignored, so the group list below is still
            ' built.
            EventManager.RemoveOrphanGroups()
        Catch
        End Try

        GroupList = EventManager.GetAllEvGroups
        ' With no groups to choose from, the control falls back to text-box mode so a group name
        ' can be typed in.
        If Not ev.ReassignGroupTextBoxMode Then
            If GroupList Is Nothing OrElse GroupList.Count < 1 Then ev.ReassignGroupTextBoxMode = True
        End If
        If Not ev.ReassignGroupTextBoxMode Then
            DL = New Scheduler.clsJQuery.jqDropList("EventGroupName_" & ev.evRef.ToString, "Events", False)
            DL.style = "width: 150px"
            ' The first entry, "(Create A New Group)", has the value "-1-1" and is added as
            ' selected. Group entries use the group name as both text and value.
            DL.AddItem("(Create A New Group)", "-1-1", True)

            Dim grp As Scheduler.Classes.EventGroup

            ' An event with no group is first given the "Ungrouped" group, which is created and
            ' added if the lookup fails or returns nothing, so that ev.EvGroup can be read in the
            ' loop below.
            If ev.EvGroup Is Nothing Then
                grp = Nothing

                Try
                    grp = EventManager.GetEvGroup("Ungrouped")
                Catch
                    grp = Nothing
                End Try

                If grp Is Nothing Then
                    grp = New Scheduler.Classes.EventGroup
                    grp.Group = "Ungrouped"
                    EventManager.AddGroup(grp)
                End If

                ev.SetEvGroup = grp.Ref
            End If

            For Each grp In GroupList
                If grp Is Nothing Then Continue For
                ' A null group name is replaced with a single space before it is used as the item
                ' text and value.
                If grp.Group Is Nothing Then grp.Group = " "
                DL.AddItem(grp.Group, grp.Group, CBool(IIf(ev.EvGroup.Ref = grp.Ref, True, False)))
            Next
            sb.Append(DL.Build & vbCrLf)
        End If

        ' Text-box mode applies for one render only: the flag is cleared here, so the next build
        ' shows the drop list again unless there are still no groups.
        If ev.ReassignGroupTextBoxMode Then
            ev.ReassignGroupTextBoxMode = False
            TextBox = New Scheduler.clsJQuery.jqTextBox("EventGroupNameText_" & ev.evRef.ToString, "text", If(ev.EvGroup Is Nothing, "", ev.EvGroup.Group), "Events", 20, False)
            sb.Append(TextBox.Build)
        End If

        Return sb.ToString
    End Function

    Private Shared Function Content_Group_Type_Reassign_DropList(ByRef ev As Scheduler.Classes.EventClass) As String
        Dim tb As Scheduler.clsJQuery.jqTextBox
        If ev Is Nothing Then Return ""
        Dim sb As New System.Text.StringBuilder

        ' Unlike the group control, the type text-box flag is not cleared here. Otherwise the
        ' event's type list is shown with ev.sType preselected.
        If ev.ReassignTypeTextBoxMode Then

            tb = New Scheduler.clsJQuery.jqTextBox("NewType_" & ev.evRef.ToString, "text", "", "Events", 20, True)
            tb.dialogCaption = "Type Name"
            sb.Append(tb.Build)
        Else
            sb.Append(Util_GetTypeListTypeSelected(ev.sType, "TypeSelect_" & ev.evRef.ToString, True).Build & vbCrLf)
        End If

        Return sb.ToString
    End Function

#End Region

End Class
End Namespace
