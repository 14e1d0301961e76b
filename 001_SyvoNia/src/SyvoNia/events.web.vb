' Builds the HTML for a single event's editing page: empty result placeholders, the trigger and
' action sections, a sliding options tab, and a separate delete confirmation block.
' Content_SingleEvent is the entry point. It calls the trigger and action renderers, then
' Content_SingleEvent_Options, and uses OptionsSet to decide the tab label's icon. The action
' renderer walks only the first conditional action group, giving each action its own form, and
' delegates each row to Content_SingleEvent_Actions_SingleActionRow, which picks between an
' editable and a read-only layout. Rendering changes state: an empty action group may be added to
' the event, and an action's UIMessage and SL flag are cleared once shown.
Imports System.Text
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia
Partial Public Class eventsPageBuilder
    Inherits clsPageBuilder

    ''' <summary>
    ''' Returns an empty string for a missing event. Every element id carries the event's evRef, so
    ''' the divs, forms and tabs of different events stay distinct when several appear on one page.
    ''' </summary>
    Private Shared Function Content_SingleEvent(ByRef ev As EventClass, ByVal AdvancedMode As Boolean) As String
        If ev Is Nothing Then
            Return ""
        End If

        Dim objStringBuilder As New StringBuilder
        Dim sUnique As String = ""
        ' Empty placeholder div whose id is keyed by evRef (for example evRef 42 gives
        ' "EventResult_42"). Nothing is written inside it here.
        objStringBuilder.Append(DivStart("EventResult_" & ev.evRef.ToString, ""))
        objStringBuilder.Append(DivEnd & vbCrLf)
        sUnique = "_" & ev.evRef.ToString

        objStringBuilder.Append("<br>" & vbCrLf & vbCrLf)
        ' A second empty placeholder, "EventTrigResult_" plus evRef, comes before the trigger and
        ' action sections, which sit in their own evRef-keyed divs.
        objStringBuilder.Append(DivStart("EventTrigResult_" & ev.evRef.ToString, ""))
        objStringBuilder.Append(DivEnd & vbCrLf)
        objStringBuilder.Append(DivStart("EventTriggers_" & ev.evRef.ToString, ""))
        objStringBuilder.Append(Content_SingleEvent_Triggers(ev))
        objStringBuilder.Append(DivEnd & vbCrLf)
        objStringBuilder.Append(DivStart("EventActions_" & ev.evRef.ToString, ""))
        objStringBuilder.Append(Content_SingleEvent_Actions(ev, AdvancedMode))
        objStringBuilder.Append(DivEnd & vbCrLf)

        objStringBuilder.Append("<br>" & vbCrLf & vbCrLf)

        ' The options panel is a sliding tab whose id is keyed by evRef and whose page name is
        ' "Events", the same page name passed to every control in this file.
        Dim Tab1 As New clsJQuery.jqSlidingTab("EventOptionsTab_" & ev.evRef.ToString, "Events", False)
        Tab1.callGetOnOpenClose = True
        Dim myTab As clsJQuery.tabContent = Nothing

        myTab = Tab1.tab
        myTab.tabName.Selected = "Set the Desired Event Options Here:"
        Dim myIcon As New clsJQuery.jqToolTip("")
        ' The closed tab label gets the active icon and tooltip only when OptionsSet reports at
        ' least one option in effect. Otherwise the icon is built with an empty image.
        If OptionsSet(ev) Then
            myIcon.image = "\images\HomeSeer\ui\active.png"
            myIcon.toolTip = "At least one option is set."
        Else
            myIcon.image = ""
        End If
        myTab.tabName.Unselected = "Options >" & myIcon.build
        myTab.tabContent = Content_SingleEvent_Options(ev)

        objStringBuilder.Append(Tab1.Build & vbCrLf)
        objStringBuilder.Append("<hr>" & vbCrLf)
        objStringBuilder.Append(FormEnd)

        Return objStringBuilder.ToString
    End Function

    ''' <summary>
    ''' Renders the actions of conditional group 0 only. When the event has no groups, it first adds
    ''' an empty clsActionsInEvent to the event itself, so calling this method can change the event.
    ''' </summary>
    Private Shared Function Content_SingleEvent_Actions(ByRef ev As EventClass, ByVal AdvancedMode As Boolean) As String
        If ev Is Nothing Then
            Return ""
        End If

        Dim objStringBuilder As New StringBuilder

        Try
            If ev.ConditionalActions.Count < 1 Then
                ev.ConditionalActions.Add(New clsActionsInEvent(ev.evRef))
            End If
            Dim sBgColor As String = ""
            Dim sUnique As String = ""

            ' RenumberActions(-1) is called only when group 0 already holds at least one action.
            ' The count is read after that call.
            If ev.ConditionalActions(0).Count = 0 Then
            Else
                ev.ConditionalActions(0).RenumberActions(-1)
            End If

            Dim numTrigs As Integer = ev.ConditionalActions(0).Count

            Dim LastOne As Boolean
            Dim ForceEdit As Boolean
            Dim oClass As EvAct_BASE

            ' The event's CON flag, when set, forces every action row into edit mode.
            ForceEdit = ev.MiscCheck(evMISC.CON)

            ' With no actions, one placeholder row is drawn with the suffix "_A-1" (for example
            ' "_42_A-1"). Both LastOne and ForceEdit are set, so the row opens in edit mode with
            ' the full action list.
            If numTrigs = 0 Then
                sUnique = "_" & ev.evRef.ToString & "_A-1"
                LastOne = True
                ForceEdit = True
                objStringBuilder.Append(FormStart("EventActForm" & sUnique, "EAF_" & ev.evRef.ToString, "post") & vbCrLf)
                objStringBuilder.Append(HTML_StartTable() & vbCrLf)
                objStringBuilder.Append(HTML_StartRow & HTML_StartCell("event_Actions_0", 20, 2, False) & vbCrLf)
                Dim dummyInt As Integer = 0
                objStringBuilder.Append(Content_SingleEvent_Actions_SingleActionRow(ev, Nothing, sUnique, dummyInt, LastOne, ForceEdit, AdvancedMode))
                objStringBuilder.Append("</td></tr>" & vbCrLf & vbCrLf)
                objStringBuilder.Append("</table>" & vbCrLf & vbCrLf)
                objStringBuilder.Append(FormEnd & vbCrLf)
            Else
                ' Each action gets its own form and suffix, for example "_42_A3" for index 3 of
                ' event 42. Together with the evRef, that suffix keys every control in the row.
                For indx = 0 To numTrigs - 1
                    Try
                        ' If fetching an action fails, the error is swallowed. The form is still
                        ' written, but it has no row content.
                        oClass = ev.ConditionalActions(0).GetOne(indx)
                    Catch ex As Exception
                        oClass = Nothing
                    End Try
                    ' Row classes alternate: even indexes use event_Actions_0 and odd indexes use
                    ' event_Actions_1.
                    sBgColor = IIf(indx Mod 2 = 0, "event_Actions_0", "event_Actions_1")

                    sUnique = "_" & ev.evRef.ToString & "_A" & indx.ToString
                    objStringBuilder.Append(FormStart("EventActForm" & sUnique, "EAF_" & ev.evRef.ToString, "post") & vbCrLf)
                    ' A drop-target div is written only for rows that are neither first nor last.
                    ' With 4 actions, indexes 1 and 2 get one and indexes 0 and 3 do not.
                    If indx > 0 And indx <> numTrigs - 1 Then
                        'this will NOT be the last one: allow drag/drop onto this guy
                        objStringBuilder.Append(clsJQuery.DivStart("DivEvActDragAccept" & sUnique, "DivEvActDragClass", False, True, ".DivEvActDragClass", "",
                                                     "Events"))
                        objStringBuilder.Append(clsJQuery.DivEnd)
                    End If
                    If oClass Is Nothing Then
                        'Nothing to draw right now
                    Else
                        ' Each existing action is wrapped in a draggable div that shares the
                        ' DivEvActDragClass class with the drop targets.
                        objStringBuilder.Append(clsJQuery.DivStart("DivEvActDrag" & sUnique, "DivEvActDragClass", True, True, ".DivEvActDragClass", "",
                                                     "Events"))
                        objStringBuilder.Append(HTML_StartTable() & vbCrLf)
                        objStringBuilder.Append(DivStart("DivAction" & sUnique, "") & vbCrLf)
                        ' LastOne is true only for the final index and is passed on to the
                        ' end-button builder.
                        LastOne = IIf(indx = numTrigs - 1, True, False)

                        objStringBuilder.Append(HTML_StartRow & HTML_StartCell(sBgColor, 20, 2, False) & vbCrLf)
                        objStringBuilder.Append(Content_SingleEvent_Actions_SingleActionRow(ev,
                                                                                        oClass,
                                                                                        sUnique,
                                                                                        indx, LastOne, ForceEdit,
                                                                                        AdvancedMode))
                        objStringBuilder.Append("</td></tr>" & vbCrLf & vbCrLf)
                        objStringBuilder.Append(DivEnd & vbCrLf)

                        objStringBuilder.Append("</table>" & vbCrLf & vbCrLf)
                        objStringBuilder.Append(clsJQuery.DivEnd)
                    End If

                    objStringBuilder.Append(FormEnd & vbCrLf)
                Next
            End If

        Catch ex As Exception
            ' Any failure while building the section is logged through WriteMon and also written
            ' into the returned HTML. The output therefore holds whatever markup was built before
            ' the failure, followed by the message.
            If ev IsNot Nothing Then
                WriteMon("Error", "Exception rendering triggers for event " & EventName(ev) & " (" & ev.evRef.ToString & ") : " & ex.Message)
                objStringBuilder.Append("<br>" & vbCrLf & "Exception rendering triggers for event " & EventName(ev) & " (" & ev.evRef.ToString & ") : " & ex.Message)
            Else
                WriteMon("Error", "Exception rendering triggers for event because it is potentially 'Nothing': " & ex.Message)
                objStringBuilder.Append("<br>" & vbCrLf & "Exception rendering triggers for event because it is potentially 'Nothing': " & ex.Message)
            End If
        End Try

        Return objStringBuilder.ToString

    End Function

    ''' <summary>
    ''' Produces the HTML rows for one action. A missing event or an empty sUnique returns a plain
    ''' error string instead of markup, and any exception is returned as text rather than thrown. A
    ''' Nothing Act stands for a new, unpicked action.
    ''' </summary>
    Private Shared Function Content_SingleEvent_Actions_SingleActionRow(ByRef ev As EventClass,
                                                          ByRef Act As EvAct_BASE,
                                                          ByRef sUnique As String,
                                                          ByRef iAct As Integer,
                                                          ByVal LastOne As Boolean,
                                                          ByVal ForceEdit As Boolean,
                                                          ByVal AdvancedMode As Boolean) As String

        If ev Is Nothing Then
            Return "Error rendering action row (Action Index=" & iAct.ToString & "): The event reference passed is NOTHING."
        End If

        If StringIsNullOrEmpty(sUnique) Then
            Return "Error rendering action row (Action Index=" & iAct.ToString & "): The unique ID string is NOTHING."
        End If

        Dim objStringBuilder As New StringBuilder
        Dim IsEditing As Boolean = False

        ' The row class comes from iAct, so index 3 gives event_Actions_1. The placeholder row
        ' passes 0 and gets event_Actions_0.
        Dim sBgColor As String = IIf(iAct Mod 2 = 0, "event_Actions_0", "event_Actions_1")
        Dim ActConfigured As Boolean
        Dim ThenNeverSet As Boolean
        Dim ShowList As Boolean
        Dim IsClone As Boolean
        Dim UI_Built As Boolean = False
        Try

            ' For a new action, the flags are fixed so that the row is unconfigured and shows the
            ' action-type list.
            If Act Is Nothing Then
                'this is a new action being added
                ActConfigured = False
                ThenNeverSet = False
                ShowList = True
                IsClone = False
            Else
                ActConfigured = Act.ActionConfigured
                ThenNeverSet = Act.MiscCheck(evActMISC.NEVER)
                ShowList = Act.MiscCheck(evActMISC.SL)
                IsClone = Act.MiscCheck(evActMISC.IsClone)
                ' The advanced-mode setting is pushed onto the action before FormatUI or BuildUI
                ' is called below.
                Act.ActionAdvancedMode = AdvancedMode
            End If
            ' IsEditing is true when ForceEdit is set. Otherwise it is true when the action is
            ' unconfigured, still has SL set, or is a clone. Example: a configured action with SL
            ' set has SL cleared here, so it shows read-only unless it is a clone.
            If ForceEdit Then
                'force edit
                IsEditing = True
            Else
                'normal functionality: 
                If ActConfigured Then
                    If ShowList Then
                        'clear the show list flag
                        If Act IsNot Nothing Then
                            ' This clears the flag on the stored action, so the next render of
                            ' this action no longer treats it as just added.
                            Act.Misc_Clear(evActMISC.SL)
                            ShowList = False
                        End If
                    End If
                End If
                If ActConfigured = False Then
                    'is edit the entire row
                    IsEditing = True
                End If
                If ShowList Then
                    'the action has just been added, so allow them to select the new action type, ignore all checks of IsEditing
                    IsEditing = True
                End If
                If IsClone Then
                    IsEditing = True
                End If
            End If

            If Act IsNot Nothing Then
                ' A pending UIMessage is shown once in its own row above the action, then emptied
                ' so it does not appear again on the next render.
                If Not String.IsNullOrEmpty(Act.UIMessage.Trim) Then
                    'append this before the action
                    objStringBuilder.Append(HTML_StartRow() & vbCrLf)
                    objStringBuilder.Append(HTML_StartCell("event_Message", 20, 2, True) & vbCrLf)
                    objStringBuilder.Append(Act.UIMessage)
                    Act.UIMessage = ""
                    objStringBuilder.Append("</td>" & vbCrLf)
                    objStringBuilder.Append("</tr>" & vbCrLf & vbCrLf)
                End If
            End If

            objStringBuilder.Append(HTML_StartRow(sBgColor) & vbCrLf)
            objStringBuilder.Append(HTML_StartCell("event_CondThen_Width", 1, 0, True) & vbCrLf)
            ' The THEN/NEVER choice is a drop list while editing, with the option matching the
            ' NEVER flag preselected. It is plain text otherwise.
            Dim dl As New clsJQuery.jqDropList("ActTHENNEVER" & sUnique, "Events", True)
            If IsEditing Then
                dl.AddItem("THEN", "then", Not ThenNeverSet)
                dl.AddItem("NEVER", "never", ThenNeverSet)
                objStringBuilder.Append(dl.Build)
            Else
                objStringBuilder.Append(IIf(ThenNeverSet, "Never", "Then") & vbCrLf)
            End If
            objStringBuilder.Append("</td>" & vbCrLf)
            objStringBuilder.Append(HTML_StartCell("event_if_then_text", 16, 2, False) & vbCrLf)

            If Act IsNot Nothing Then
                If Act.Action_Type = ACTION_TYPE.Text_To_Speech Then
                    objStringBuilder.Append("")
                End If
            End If

            ' A new action gets the full action list with type -1, and an action being edited gets
            ' the list with its current type. A read-only action is drawn through FormatUI, which
            ' sets UI_Built so the extra detail row below is skipped.
            If Act Is Nothing Then
                objStringBuilder.Append(Util_GetFullActionList(-1, Act, "Act" & sUnique, "DivAction" & sUnique,
                                                           True).Build)

            Else
                If IsEditing Then
                    objStringBuilder.Append(Util_GetFullActionList(Act.Action_Type, Act, "Act" & sUnique, "DivAction" & sUnique,
                                                           True).Build)

                Else
                    'show only the action in terms of words and not inputs
                    objStringBuilder.Append(Act.FormatUI())
                    UI_Built = True
                End If
            End If
            objStringBuilder.Append("</td>" & vbCrLf)
            objStringBuilder.Append(HTML_StartCell("", 3, 1, True) & vbCrLf)
            ' The end buttons are keyed by sUnique. IsEditing is converted to enumEditButtonMode,
            ' and by VB conversion rules True becomes -1 and False becomes 0. The Boolean built
            ' from Act Is Nothing is True only for an existing action.
            objStringBuilder.Append(Util_Add_Event_End_Buttons(sUnique, "EventActForm_" & ev.evRef.ToString,
                                                               ev.evRef, CType(IsEditing, enumEditButtonMode), False,
                                                               False, False, IIf(Act Is Nothing, False, True), LastOne, enumAddButtonsType.Action, False))
            objStringBuilder.Append("</td>" & vbCrLf)
            objStringBuilder.Append("</tr>" & vbCrLf & vbCrLf)
            'the above code covers the 2 left hand cells
            'the next row is the end of the action UI

            Dim UIText As String = ""

            If Act Is Nothing Then
                'nothing to do
            Else
                ' A second row with the action's input controls is added only for an existing
                ' action being edited, and only when BuildUI returns text. It holds a one-wide
                ' spacer cell followed by a 19-wide content cell.
                If UI_Built = False Then
                    If IsEditing Then
                        'editing or adding an action so display it, otherwise
                        'skip the code that draws the human language version of the action
                        UIText = Act.BuildUI(sUnique)
                        If StringIsNullOrEmpty(UIText) Then
                            'no end to draw
                        Else
                            objStringBuilder.Append(HTML_StartRow(sBgColor) & vbCrLf)
                            objStringBuilder.Append(HTML_StartCell("", 1, 1, True) & vbCrLf)
                            objStringBuilder.Append(AddNBSP(1) & vbCrLf)
                            objStringBuilder.Append("</td>" & vbCrLf)
                            objStringBuilder.Append(HTML_StartCell("", 19, 2, False) & vbCrLf)
                            objStringBuilder.Append(UIText)
                            objStringBuilder.Append("</td>" & vbCrLf)
                            objStringBuilder.Append("</tr>" & vbCrLf & vbCrLf)
                        End If
                    End If
                End If
            End If

            Return objStringBuilder.ToString
        Catch ex As Exception
            ' Exceptions become a short text message in place of the row, so the surrounding table
            ' and form in the caller are still closed.
            Return "Exception rendering Action Row: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds the delete confirmation for one event. Any evRef below 1 returns "Error". A lookup
    ''' that throws is treated the same as an event that does not exist, giving an error paragraph.
    ''' </summary>
    Private Shared Function Content_SingleEvent_Delete_Confirm(ByVal evRef As Integer) As String
        Dim objStringBuilder As New StringBuilder

        If evRef < 1 Then
            Return "Error"
        End If
        Dim ev As EventClass = Nothing

        Try
            ev = EventManager.GetEvent(evRef)
        Catch ex As Exception
            ev = Nothing
        End Try

        If ev Is Nothing Then
            objStringBuilder.Length = 0
            objStringBuilder.Append("<br>" & vbCrLf & vbCrLf)
            objStringBuilder.Append(HTML_Font(, , "event_Txt_Error") & "<b>" & vbCrLf)
            objStringBuilder.Append("ERROR: " & vbCrLf)
            objStringBuilder.Append("</b></font>" & vbCrLf)
            objStringBuilder.Append("The event using reference number " & evRef.ToString & " does not exist or was already confirmed to be deleted.")
            objStringBuilder.Append("<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)


            Return objStringBuilder.ToString
        End If

        objStringBuilder.Length = 0
        objStringBuilder.Append("<br>" & vbCrLf & vbCrLf)
        objStringBuilder.Append(HTML_Font(, , "event_Txt_Selection") & "<b>" & vbCrLf)
        objStringBuilder.Append("PLEASE CONFIRM: " & vbCrLf)
        objStringBuilder.Append("</b></font>" & vbCrLf)
        objStringBuilder.Append("Do you wish to permanently delete this event?")
        objStringBuilder.Append("<br>" & vbCrLf & "<br>" & vbCrLf & vbCrLf)
        objStringBuilder.Append(AddNBSP(8) & vbCrLf)
        Dim myButton As clsJQuery.jqButton = Nothing
        ' Button ids carry the evRef, for example "Yes_Delete_42" and "NoDoNotDelete_42", and both
        ' use the "Events" page name.
        myButton = New clsJQuery.jqButton("Yes_Delete_" & evRef.ToString, "Yes", "Events", False)

        objStringBuilder.Append(myButton.Build() & vbCrLf)
        objStringBuilder.Append(AddNBSP(8) & vbCrLf)
        myButton = New clsJQuery.jqButton("NoDoNotDelete_" & evRef.ToString, "NO", "Events", False)

        objStringBuilder.Append(myButton.Build() & vbCrLf)

        Return objStringBuilder.ToString
    End Function


    ''' <summary>
    ''' Returns true when any of five flags is set (Priority, CanPowerFail, Security,
    ''' DeleteAfterTrigger, NoLog) or when Retrigger_Delay is positive. VoiceCommand, which the
    ''' options tab also shows, is not among them. Because Or does not short-circuit, every check
    ''' runs.
    ''' </summary>
    Private Shared Function OptionsSet(ByRef ev As EventClass) As Boolean
        If ev.MiscCheck(evMISC.Priority) Or ev.MiscCheck(evMISC.CanPowerFail) Or ev.MiscCheck(evMISC.Security) Or _
            ev.MiscCheck(evMISC.DeleteAfterTrigger) Or ev.MiscCheck(evMISC.NoLog) Or ev.Retrigger_Delay > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Builds the options form as a three-row table. Rows alternate the event_Options_0 and
    ''' event_Options_1 classes, and each control id ends in "_" plus the evRef, for example
    ''' "OptionPriorityEvent_42".
    ''' </summary>
    Private Shared Function Content_SingleEvent_Options(ByRef ev As EventClass) As String

        Dim ctrlIdent As String = ""
        Dim check As clsJQuery.jqCheckBox = Nothing
        Dim objStringBuilder As New StringBuilder

        Try
            If ev Is Nothing Then
                Return ""
            End If

            ctrlIdent = "_" & ev.evRef.ToString
            'start new table
            objStringBuilder.Append(FormStart("EventOptionsForm_" & ev.evRef.ToString, "EOF_" & ev.evRef.ToString, "post") & vbCrLf)
            objStringBuilder.Append(HTML_StartTable() & vbCrLf)

            ''''FIRST ROW
            objStringBuilder.Append(HTML_StartRow & vbCrLf)
            objStringBuilder.Append(HTML_StartCell("event_Options_0", 1, 2, False) & vbCrLf)
            ' Each checkbox's initial state mirrors one evMISC flag on the event.
            check = New clsJQuery.jqCheckBox("OptionPriorityEvent" & ctrlIdent, "Priority Event", "Events", True, True)
            check.checked = ev.MiscCheck(evMISC.Priority)
            objStringBuilder.Append(check.Build())
            objStringBuilder.Append("</td>" & vbCrLf)

            objStringBuilder.Append(HTML_StartCell("event_Options_0", 1, 2, False) & vbCrLf)
            check = New clsJQuery.jqCheckBox("OptionIncludePF" & ctrlIdent, "Include in Powerfailure Recovery", "Events", True, True)
            check.checked = ev.MiscCheck(evMISC.CanPowerFail)
            objStringBuilder.Append(check.Build())
            objStringBuilder.Append("</td>" & vbCrLf)

            objStringBuilder.Append(HTML_StartCell("event_Options_0", 1, 2, False) & vbCrLf)
            check = New clsJQuery.jqCheckBox("OptionVoiceCommand" & ctrlIdent, "Include as Voice Command", "Events", True, True)
            check.checked = ev.MiscCheck(evMISC.VoiceCommand)
            objStringBuilder.Append(check.Build())
            objStringBuilder.Append("</td>" & vbCrLf)
            objStringBuilder.Append("</tr>" & vbCrLf & vbCrLf)

            ''''SECOND ROW
            objStringBuilder.Append(HTML_StartRow() & vbCrLf)

            objStringBuilder.Append(HTML_StartCell("event_Options_1", 1, 2, False) & vbCrLf)
            check = New clsJQuery.jqCheckBox("OptionSecurity" & ctrlIdent, "Security (Randomize Time Triggers)", "Events", True, True)
            check.checked = ev.MiscCheck(evMISC.Security)
            objStringBuilder.Append(check.Build())
            objStringBuilder.Append("</td>" & vbCrLf)

            objStringBuilder.Append(HTML_StartCell("event_Options_1", 1, 2, False) & vbCrLf)
            check = New clsJQuery.jqCheckBox("OptionDeleteAfterTrigger" & ctrlIdent, "Remove This Event After Triggering", "Events", True, True)
            check.checked = ev.MiscCheck(evMISC.DeleteAfterTrigger)
            objStringBuilder.Append(check.Build())
            objStringBuilder.Append("</td>" & vbCrLf)

            objStringBuilder.Append(HTML_StartCell("event_Options_1", 1, 2, False) & vbCrLf)
            check = New clsJQuery.jqCheckBox("OptionNoLog" & ctrlIdent, "Do Not Log This Event", "Events", True, True)
            check.checked = ev.MiscCheck(evMISC.NoLog)
            objStringBuilder.Append(check.Build())
            objStringBuilder.Append("</td>" & vbCrLf)
            objStringBuilder.Append("</tr>" & vbCrLf & vbCrLf)


            ''''THIRD ROW
            objStringBuilder.Append(HTML_StartRow() & vbCrLf)
            objStringBuilder.Append(HTML_StartCell("event_Options_0", 1, 1, False) & vbCrLf)
            objStringBuilder.Append("Cannot Re-Run For:")
            objStringBuilder.Append("</td>" & vbCrLf)
            objStringBuilder.Append(HTML_StartCell("event_Options_0", 1, 2, False) & vbCrLf)
            Dim ts As New clsJQuery.jqTimeSpanPicker("OptionDelayRetrigger" & ctrlIdent, "", "Events", True)
            ' Retrigger_Delay is read as whole seconds, and TimeSpan normalizes it. For example,
            ' 3700 becomes 1 hour, 1 minute and 40 seconds, which the picker shows as its default.
            Dim defaultTime As New TimeSpan(0, 0, ev.Retrigger_Delay)
            ts.defaultTimeSpan = defaultTime
            objStringBuilder.Append(ts.Build())
            objStringBuilder.Append("</td>" & vbCrLf)
            objStringBuilder.Append(HTML_StartCell("event_Options_0", 1, 2, False) & vbCrLf)
            objStringBuilder.Append(" ")
            objStringBuilder.Append("</td>" & vbCrLf)
            objStringBuilder.Append("</tr>" & vbCrLf & vbCrLf)

            objStringBuilder.Append("</table>" & vbCrLf & vbCrLf)
            objStringBuilder.Append(FormEnd() & vbCrLf)

        Catch ex As Exception
            ' On failure, the message is appended after whatever markup was already built, so the
            ' returned HTML can end inside an unclosed table or form.
            objStringBuilder.Append("<br>" & vbCrLf _
            & "Exception generating event options for event " & EventName(ev) & ": " & ex.Message & "<br>" & vbCrLf)
            ' The same message also goes to fDEBUG_EVENTS so it is recorded outside the page.
            fDEBUG_EVENTS("Exception generating event options for event " & EventName(ev) & ": " & ex.Message)
        End Try

        Return objStringBuilder.ToString

    End Function


End Class
End Namespace
