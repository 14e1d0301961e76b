Imports System.Text
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu.clsPageBuilder
Imports System.Web
Imports Scheduler.clsJQuery

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits PageBuilderAndMenu.clsPageBuilder

    ''' <summary>
    ''' Renders every trigger row of one event, group by group. An event with no trigger groups
    ''' yields an empty string, not an empty table.
    ''' </summary>
    Private Shared Function Content_SingleEvent_Triggers(ByRef ev As EventClass) As String

        If ev Is Nothing Then
            Return ""
        End If

        Dim result As StringBuilder = New StringBuilder

        Try

            If ev.Triggers Is Nothing Then
                ' ev is ByRef, so the empty trigger collection created here stays on the caller's
                ' event object.
                ev.Triggers = New clsTriggersInEvent(ev.evRef)
            End If


            Dim trig As Classes.EvTrig_BASE
            Dim iGroup As Integer
            Dim iGroupCount As Short
            Dim iTrig As Integer
            Dim sUnique As String = ""
            Dim Groups As Integer
            Dim bLastOne As Boolean
            Dim ShowTypeExamples As Boolean

            Groups = ev.Triggers.GroupCount
            If Groups = 0 Then
                Return ""
            End If

            'are we showing the trigger type examples..
            ShowTypeExamples = ev.MiscCheck(Classes.evMISC.UI_DisplayTriggerTypeExamples)

            For iGroup = 0 To Groups - 1
                iGroupCount = ev.Triggers.CountInGroup(CType(iGroup, Short))

                ' An empty group still gets one GetOne call at index 0. A row appears only if that
                ' call returns a trigger.
                If iGroupCount = 0 Then iGroupCount = 1

                For iTrig = 0 To iGroupCount - 1

                    Try
                        ' A failed lookup counts as no trigger, so only that row is skipped and
                        ' the other rows still render.
                        trig = ev.Triggers.GetOne(iTrig, CType(iGroup, Short))
                    Catch ex As Exception
                        trig = Nothing
                    End Try
                    'Check for trigger


                    If Not trig Is Nothing Then

                        ' Stamps the owning event's reference onto the trigger before any of its
                        ' UI is built.
                        trig.evRef = ev.evRef
                        ' Every element id in the row derives from this suffix. For example, event
                        ' 42, group 1, trigger 2 gives "_42_G1_T2".
                        sUnique = "_" & ev.evRef.ToString & "_G" & iGroup.ToString & "_T" & iTrig.ToString


                        'drag and drop zones
                        If iTrig > 0 And iTrig <> iGroupCount - 1 Then

                            'drag and drop zone at beginning of group
                            result.Append(clsJQuery.DivStart("DivTrigDragAccept" & sUnique, "DivTrigDragClass", False, True, ".DivTrigDragClass", , "Events"))
                            result.Append(clsJQuery.DivEnd)

                        End If


                        'Start a div for the draggable object
                        'first trigger in a group is not draggable
                        result.Append(clsJQuery.DivStart("DivTrigDrag" & sUnique, "DivTrigDragClass", CType(IIf(iTrig = 0, False, True), [Boolean]), CType(IIf(iTrig = 0, False, True), Boolean), ".DivTrigDragClass", , "Events"))

                        'or here is the form itself.
                        result.Append(FormStart("EventTrigForm" & sUnique, "ETF" & sUnique) & vbNewLine)
                        ' The elements below are closed in reverse order: DivTrigger div, table,
                        ' form, then the drag div.
                        result.Append(HTML_StartTable() & vbNewLine)

                        'Lets check to see if this is the last trigger in the LAST group...
                        bLastOne = CType(IIf(iTrig = iGroupCount - 1, True, False), Boolean)

                        ' bLastOne is true for the last trigger of every group, not only the final
                        ' group. It reaches the row as LastOne.
                        result.Append(PageBuilderAndMenu.clsPageBuilder.DivStart("DivTrigger" & sUnique) & vbNewLine)

                        'create a single row in this triggers HTML
                        result.Append(Content_SingleEvent_Triggers_SingleTriggerRow(ev, trig, sUnique, iTrig, iGroup, bLastOne, ShowTypeExamples))

                        result.Append(PageBuilderAndMenu.clsPageBuilder.DivEnd & vbNewLine)
                        result.Append("</table>" & vbNewLine & vbNewLine)
                        result.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd & vbNewLine)

                        result.Append(clsJQuery.DivEnd)
                    End If
                Next


            Next

        Catch ex As Exception

            If Not ev Is Nothing Then
                ' The error goes to the log and onto the page, so rows already built are still
                ' returned along with the message.
                WriteMon("Error", "Exception rendering triggers for event " & EventName(ev) & " (" & ev.evRef.ToString & ") : " & ex.Message)
                result.Append("<br>" & vbNewLine & "Exception rendering triggers for event " & EventName(ev) & " (" & ev.evRef.ToString & ") : " & ex.Message)
            Else
                WriteMon("Error", "Exception rendering triggers for event because it is potentially 'Nothing': " & ex.Message)
                result.Append("<br>" & vbNewLine & "Exception rendering triggers for event because it is potentially 'Nothing': " & ex.Message)
            End If


        End Try

        Return result.ToString

    End Function

    ''' <summary>
    ''' Trig may be Nothing, which renders a choose-a-trigger drop list. When ForceEdit is true,
    ''' Advanced stays False and edit mode does not depend on the trigger's flags.
    ''' </summary>
    Private Shared Function Content_SingleEvent_Triggers_SingleTriggerRow(ByRef ev As EventClass, ByRef Trig As Classes.EvTrig_BASE, ByRef sUnique As String, ByRef iTrig As Integer, ByRef TrigGroup As Integer, LastOne As Boolean, Optional ForceEdit As Boolean = False) As String

        If ev Is Nothing Then
            Return "Error rendering trigger row (Group=" & TrigGroup.ToString & ", TrigIndex=" & iTrig.ToString & "): The event reference passed is NOTHING."
        End If

        If StringIsNullOrEmpty(sUnique) Then
            Return "Error rendering trigger row (Group=" & TrigGroup.ToString & ", TrigIndex=" & iTrig.ToString & "): The unique ID string is NOTHING."
        End If

        Dim result As StringBuilder = New StringBuilder
        Dim EditMode As Boolean = False
        Dim Advanced As Boolean = False
        Dim bTriggerPrintIF As Boolean = False
        ' Row ids alternate by index within the group: index 0 and 2 give event_Triggers_0, index
        ' 1 gives event_Triggers_1. The pattern restarts in each group.
        Dim idrow As String = CType(IIf(iTrig Mod 2 = 0, "event_Triggers_0", "event_Triggers_1"), String)

        Try

            If ForceEdit Then

                EditMode = True

                If Not Trig Is Nothing Then

                    If Trig.TriggerConfigured Then

                        'trigger has been set to edit mode by default!
                        If Trig.Misc(evTrigMISC.AddItemMode) Then
                            ' Clearing the flag means a configured trigger never reaches the
                            ' add-item drop list further down.
                            Trig.Misc_Clear(evTrigMISC.AddItemMode)
                        End If

                    End If

                End If

            Else

                If Not Trig Is Nothing Then

                    Advanced = Trig.Misc(Classes.evTrigMISC.ShowingAdvancedTriggers)

                    If Trig.TriggerConfigured Then
                        'trigger has been built already
                        'Edit mode off by default

                        'trigger has been set to edit mode by default!
                        If Trig.Misc(evTrigMISC.AddItemMode) Then
                            Trig.Misc_Clear(evTrigMISC.AddItemMode)
                        End If

                    Else
                        'trigger has NOT been built yet!
                        'Edit mode ON by default
                        EditMode = True
                    End If

                    'force edit mode on if we are showing advanced triggers.
                    If Advanced Then EditMode = True

                    'Are we going to be doing an edit of this item, or adding a NEW item?
                    If Trig.Misc(evTrigMISC.AddItemMode) Then
                        ' This is only reached for unconfigured triggers, because a configured
                        ' trigger had AddItemMode cleared above.
                        EditMode = True
                    End If

                Else

                    'trigger rows with NO TRIGGER are "In Edit Mode" by default,
                    'the code down in the next region will render the choice box for this.
                    EditMode = True

                End If

            End If

            'Print the IFANDIF IF correct....
            'figure out whether to print IF, AND IF, or OR IF....
            Dim ANDIFORIF As eventsPageBuilder.enumAndOr

            ' Every branch below assigns a value, so this initial value never reaches the output.
            ANDIFORIF = 0

            ' With groups of 2 and 1 triggers, the rows read IF, AND IF, OR IF. Group 0 index 0 is
            ' the only plain IF.
            If iTrig = 0 And TrigGroup = 0 Then
                'we are the first trigger in the first group...this is a single if
                ANDIFORIF = eventsPageBuilder.enumAndOr._If
            ElseIf iTrig = 0 Then
                'this is the first trigger in a group
                ANDIFORIF = eventsPageBuilder.enumAndOr._Or
            Else
                ANDIFORIF = eventsPageBuilder.enumAndOr._And
            End If

            If ANDIFORIF = enumAndOr._Or Then
                'do this first so only 1 row shows up for the trigger AND
                'before any and or not activated triggers above it.

                result.Append(Web_UI_Util.HTML_StartRow(idrow, "") & vbNewLine)
                ' The blank spacer row is emitted before the OR row, so each later group starts
                ' after one empty line.
                result.Append(HTML_StartCell("event_CondThen_Width_Or_Spacer", 20, , , 6) & vbNewLine)
                result.Append(AddNBSP(1))
                result.Append("</td>" & vbNewLine)
                result.Append("</tr>" & vbNewLine & vbNewLine)

            End If

            'put the correct select before the trigger name, and with the correct else trigger name
            'This is in an em tag just to keep it at a smaller text size relative to the trigger list....

            If Not Trig Is Nothing Then


                ' If UIMessage is Nothing, Trim throws and the whole row is replaced by the
                ' exception text from the Catch below.
                If Not String.IsNullOrEmpty(Trig.UIMessage.Trim) Then

                    result.Append(Web_UI_Util.HTML_StartRow("", "") & vbNewLine)
                    result.Append(HTML_StartCell("event_Message", 20, HTML_Align.Left) & vbNewLine)

                    result.Append(Trig.UIMessage)
                    ' The message is cleared once shown, so it appears on one render only.
                    Trig.UIMessage = ""

                    result.Append("</td>" & vbNewLine)
                    result.Append("</tr>" & vbNewLine & vbNewLine)

                End If

            End If


            result.Append(Web_UI_Util.HTML_StartRow(idrow, "") & vbNewLine)
            result.Append(HTML_StartCell("event_CondThen_Width", 1) & vbNewLine)

            Dim ddlOptions As New jqDropList("TrigIFANDIFORIF" & sUnique, "Events", True)

            If ANDIFORIF = eventsPageBuilder.enumAndOr._And Then
                'the AND is really to be skipped, and replaced with the text 'AND IF or OR IF'
                'so put the blank spaces there for the start of that.
                'it is set in the correct drop down after the cell parsing is done elsewhere
                result.Append(AddNBSP(3) & vbNewLine)
            End If

            ' The first trigger of the first group never gets this select and is always printed as
            ' plain IF.
            If EditMode And (iTrig > 0 Or TrigGroup > 0) Then

                'show the select box to the user..
                ddlOptions.AddItem("AND IF", "and if", CType(IIf(ANDIFORIF = eventsPageBuilder.enumAndOr._And, True, False), Boolean))
                ' The current kind is preselected, so a save without changes keeps AND or OR as it
                ' is.
                ddlOptions.AddItem("OR IF", "or if", CType(IIf(ANDIFORIF = eventsPageBuilder.enumAndOr._Or, True, False), Boolean))
                result.Append(ddlOptions.Build)


            Else

                Select Case ANDIFORIF
                    Case enumAndOr._And
                        result.Append("AND IF" & vbNewLine)
                    Case enumAndOr._If
                        result.Append("IF" & vbNewLine)
                    Case enumAndOr._Or
                        result.Append("OR IF" & vbNewLine)
                    Case enumAndOr._Undefined
                        result.Append("(Error)" & vbNewLine)
                End Select

            End If

            result.Append("</td>" & vbNewLine)

            'Print the correct trigger....
            'With this row, the cell alignment is set to center.
            'However , possibly multiple controls may be used in the trigger.
            'In this case, we need to set the config text cell to the Right Alignment
            'There is code down further in this function to take care of that.
            result.Append(HTML_StartCell("event_if_then_text", 16, HTML_Align.Left, False) & vbNewLine)

            If Not Trig Is Nothing Then


                If ANDIFORIF = eventsPageBuilder.enumAndOr._And Then
                    ' Rendering writes Condition back to the trigger: true only on AND rows.
                    Trig.Condition = True
                Else
                    Trig.Condition = False
                End If

                'does this trigger have subtriggers, no...nothing is possible but to show this one..

                Dim TNUI() As structTNUI ' holds temporary values for the triggerTNUI

                'For the editing mode put up the regular trigger drop list, else 
                'just show the type of trigger
                TNUI = Util_SubTriggerNames(Trig, CType(IIf(ANDIFORIF = eventsPageBuilder.enumAndOr._And, True, False), Boolean), True)

                If TNUI Is Nothing Then
                    result.Append("Error.")
                Else

                    'are we just adding a new trigger to this row?
                    'if so display a drop list of the main trigger types.

                    If Trig.Misc(evTrigMISC.AddItemMode) Then
                        'display a drop list of the main trigger types not a prop name user interface...

                        If ANDIFORIF = eventsPageBuilder.enumAndOr._And And Trig.TriggerType = TRIGGER_TYPE.Repeat_Every_19 Then
                            'only allow the main device trigger options.
                            'If you allow repeat triggers here you can get recursion)
                            result.Append(Util_GetFullTriggerList(CType(-1, TRIGGER_TYPE), Trig, "Trig" & sUnique, "DivTrigger" & sUnique, CType(IIf(ANDIFORIF = eventsPageBuilder.enumAndOr._And, True, False), Boolean), True).Build)
                        Else
                            ' Otherwise the full list opens on the trigger's own type.
                            result.Append(Util_GetFullTriggerList(Trig.TriggerType, Trig, "Trig" & sUnique, "DivTrigger" & sUnique, CType(IIf(ANDIFORIF = eventsPageBuilder.enumAndOr._And, True, False), Boolean), True).Build)
                        End If

                        ' A sub-trigger list is added only when there is more than one sub-trigger
                        ' name to choose from.
                        If TNUI.Count > 1 Then
                            result.Append(Util_SubTNUI_To_DropList(TNUI, "SubTrig" & sUnique, Trig, Trig.TriggerSubType, "DivTrigger" & sUnique).Build)
                        End If

                    Else

                        If EditMode Then
                            'trigger in edit mode..
                            If TNUI.Count > 1 Then

                                'this code is to make sure that all triggers with subtriggers show up
                                'previously it did not show up unless the trigger type was something known...
                                If Trig.TriggerSubType < 0 Then
                                    'no subtrigger, no type... show the main trigger list
                                    result.Append(Util_GetFullTriggerList(Trig.TriggerType, Trig, "Trig" & sUnique, "DivTrigger" & sUnique, CType(IIf(ANDIFORIF = eventsPageBuilder.enumAndOr._And, True, False), Boolean), True).Build)
                                End If

                                'there are subtriggers that need to be selected..
                                'we are in edit mode. put up the drop down 'otherwise' we would not see it....
                                result.Append(Util_SubTNUI_To_DropList(TNUI, "SubTrig" & sUnique, Trig, Trig.TriggerSubType, "DivTrigger" & sUnique).Build)
                            Else

                                'just output the trigger caption right here in edit mode..
                                result.Append(Util_GetFullTriggerList(Trig.TriggerType, Trig, "Trig" & sUnique, "DivTrigger" & sUnique, CType(IIf(ANDIFORIF = eventsPageBuilder.enumAndOr._And, True, False), Boolean), True).Build)

                            End If
                        Else

                            'NOT in edit mode..
                            'get the name in the language the user expects it to be shown in..
                            result.Append(Trig.FormatUI)
                            ' This suppresses the second UI row below, since FormatUI already
                            ' printed the complete trigger text.
                            bTriggerPrintIF = True
                        End If

                    End If

                End If

            Else


                'The trigger has not been selected yet..
                'so we put up a 'null' type of trigger drop down.
                result.Append(Util_GetFullTriggerList(Classes.TRIGGER_TYPE.Repeat_Every_19, Trig, "Trig" & sUnique, "DivTrigger" & sUnique, CType(IIf(ANDIFORIF = eventsPageBuilder.enumAndOr._And, True, False), Boolean), True).Build)

            End If

            result.Append("</td>" & vbNewLine)


            ' The row spans 1 + 16 + 3 = 20 cells. VB converts True to -1 and False to 0 when
            ' EditMode is cast to enumEditButtonMode. An event with fewer than two triggers in
            ' total passes False as the eighth argument.
            result.Append(HTML_StartCell(, 3, HTML_Align.Center) & vbNewLine)

            'add an end button to this row    
            result.Append(Util_Add_Event_End_Buttons(sUnique, "EventTrigForm" & sUnique, ev.evRef, CType(EditMode, enumEditButtonMode), False, False, False, CType(IIf(ev.Triggers.Count < 2, False, True), Boolean), LastOne, enumAddButtonsType.Trigger, False))
            result.Append("</td>" & vbNewLine)

            result.Append("</tr>" & vbNewLine & vbNewLine)

            'seems to be the spot where we have to determine if we are printing part 2 of this trigger.
            'Like the 'between or not part
            Dim UI As String = ""

            If Not Trig Is Nothing Then

                If Not bTriggerPrintIF Then

                    If Trig.Misc(evTrigMISC.AddItemMode) Or EditMode Then

                        ' The second line holds the trigger's own controls. It is built only while
                        ' editing and only when FormatUI did not already print the trigger.
                        UI = Trig.BuildUI(sUnique)

                        'only show the row if there is a value to show
                        If Not StringIsNullOrEmpty(UI) Then

                            result.Append(HTML_StartRow(idrow, "") & vbNewLine)

                            ' The 1 + 19 cells keep this row at the same 20-cell width as the main
                            ' row.
                            result.Append(HTML_StartCell(, 1, HTML_Align.Center) & vbNewLine)
                            result.Append(AddNBSP(1) & vbNewLine)
                            result.Append("</td>" & vbNewLine)
                            result.Append(HTML_StartCell(, 19, HTML_Align.Left, False) & vbNewLine)

                            result.Append(UI)
                            result.Append("</td>" & vbNewLine)

                            result.Append("</tr>" & vbNewLine & vbNewLine)
                        End If
                    End If

                End If
            End If

            Return result.ToString

        Catch ex As Exception
            ' Any partial output is dropped and only the exception message is returned in place of
            ' the row.
            Return "Exception rendering Trigger Row: " & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Builds the group header and separator line. A missing or blank UName returns error text in
    ''' place of the table.
    ''' </summary>
    Private Shared Function Content_Tab_Selected_Group_Events(ByRef sGroup As String, ByRef sGroupID As String, UName As String) As String

        If UName Is Nothing Then
            Return "Error, user name is nothing."
        ElseIf String.IsNullOrEmpty(UName.Trim) Then
            Return "Error, user name is an empty value."
        End If

        Dim result As StringBuilder = New StringBuilder
        Dim ebutton As jqButton = Nothing
        Dim bAllExpanded As Boolean
        Dim bAdvanced As Boolean

        result.Append(Web_UI_Util.HTML_StartTable() & vbNewLine)

        ' row for heading/Drop button
        result.Append(Web_UI_Util.HTML_StartRow & vbNewLine)

        'Events label
        result.Append(HTML_StartCell(, 3, HTML_Align.Left) & vbNewLine)

        result.Append("Events:")
        result.Append(AddNBSP(4) & vbNewLine)

        'add an event
        ebutton = New jqButton("AddEventTo_" & sGroupID, "", "Events", False)
        ebutton.toolTip = "Add an event to the group"
        ebutton.imagePathNormal = "\images\HomeSeer\ui\Add_Below.png"
        result.Append(ebutton.Build & vbNewLine)

        'see if all of the events are un-expanded
        bAllExpanded = False

        Dim EvGroup As EventGroup = Nothing

        Try
            ' The group is looked up by name first, then by numeric id.
            EvGroup = EventManager.GetEvGroup(sGroup)
        Catch ex As Exception
            EvGroup = Nothing
        End Try

        If EvGroup Is Nothing Then
            Try
                ' Val reads leading digits only: "12ab" gives 12, and non-numeric text gives 0.
                EvGroup = EventManager.GetEvGroup(Convert.ToInt32(Val(sGroupID.Trim)))
            Catch ex2 As Exception
                EvGroup = Nothing
            End Try
        End If

        'alternative to find out expanded state..
        If Not EvGroup Is Nothing Then

            Dim Evs As List(Of EventClass) = EventManager.GetEvents(EvGroup.Ref, "All Types")

            If Not Evs Is Nothing AndAlso Evs.Count > 0 Then

                ' One expanded event is enough to show Collapse All. Expand All appears only when
                ' none are expanded.
                For Each ev As EventClass In Evs

                    If ev Is Nothing Then
                        Continue For
                    End If

                    If ev.UIExpanded = True Then
                        bAllExpanded = True
                        Exit For
                    End If
                Next
            End If
        Else
            ' An unknown group always gets the Expand All button.
            bAllExpanded = False
        End If


        If bAllExpanded Then
            'put up a collapse all button in the header
            ebutton = New jqButton("CollapseAllEventsIn_" & sGroupID, "", "Events", False)
            ebutton.imagePathNormal = "\images\HomeSeer\ui\Collapse.png"
            ebutton.toolTip = "Collapse all of the events in this event group."
        Else
            'put up an expand all button in the header
            ebutton = New jqButton("ExpandAllEventsIn_" & sGroupID, "", "Events", False)
            ebutton.imagePathNormal = "\images\HomeSeer\ui\Expand.png"
            ebutton.toolTip = "Expand all of the events in this event group."
        End If
        result.Append(ebutton.Build & vbNewLine)

        bAdvanced = False

        If WebUserInformation Is Nothing Then
            ' This fills a shared field, so every later page build reuses this instance.
            WebUserInformation = New Global_Vars2.clsWebUserInformation
        End If

        If Not StringIsNullOrEmpty(UName) Then
            Try
                ' An unknown user or failed lookup falls back to standard mode. The header reads
                ' the user's ActionModeAdvanced setting.
                bAdvanced = WebUserInformation.Data(UName).ActionModeAdvanced
            Catch ex As Exception
                bAdvanced = False
            End Try
        End If


        'put up an advanced button in the header
        result.Append(AddAdvancedButton("AdvancedMode_L", bAdvanced, sGroupID, False))

        ' This button's id and tooltip cover deleting the whole group and every event in it.
        ebutton = New jqButton("DeleteAllEventsIn_" & sGroupID, "", "Events", False)
        ebutton.imagePathNormal = "\images\HomeSeer\ui\Delete.png"
        ebutton.toolTip = "Delete this event group and all events in it."
        result.Append(ebutton.Build)

        result.Append("</td>" & vbNewLine)

        'spacer X2 cell
        result.Append(HTML_StartCell(, 14, HTML_Align.Center, False) & vbNewLine)

        result.Append(AddNBSP(4) & vbNewLine)
        result.Append("  ")
        result.Append(AddNBSP(4) & vbNewLine)
        result.Append("  ")
        result.Append(AddNBSP(4) & vbNewLine)
        result.Append("  ")
        result.Append(AddNBSP(4) & vbNewLine)
        result.Append("  ")

        result.Append("</td>" & vbNewLine)

        'event name cell
        result.Append(HTML_StartCell(, 3, HTML_Align.Left) & vbNewLine)

        result.Append(AddNBSP(8))

        result.Append("</td>" & vbNewLine)

        result.Append("</tr>" & vbNewLine & vbNewLine)


        'BEGIN A NEW ROW - A SOLID LINE ROW TO SEPARATE GROUPS.
        result.Append(HTML_StartRow("SolidLine_RowHeight"))

        'spacer X2 cell
        result.Append(HTML_StartCell("SolidLine", 17, HTML_Align.Left, False))
        result.Append(AddNBSP(2))
        result.Append("  ")
        result.Append(AddNBSP(2))
        result.Append("  ")
        result.Append(AddNBSP(2))
        result.Append("  ")
        result.Append(AddNBSP(2))
        result.Append("  ")

        result.Append("</td>" & vbNewLine)


        'event name cell
        result.Append(HTML_StartCell("SolidLine", 3, HTML_Align.Left, False))

        result.Append(AddNBSP(2))
        result.Append("  ")
        result.Append(AddNBSP(2))
        result.Append("  ")

        result.Append("</td>" & vbNewLine)


        'DiV Exp/Collapse cell
        result.Append(HTML_StartCell(, 1, HTML_Align.Center, False, , "font-size: xx-small;"))

        result.Append(AddNBSP(2))

        result.Append("</td>" & vbNewLine)


        result.Append("</tr>" & vbNewLine & vbNewLine)

        'END A NEW ROW - A SOLID LINE ROW TO SEPARATE GROUPS.

        result.Append("</table>" & vbNewLine & vbNewLine)

        Return result.ToString

    End Function


End Class
End Namespace
