' Builds the HTML fragments shown in the sliding tabs of the events page and queues them for the
' page to swap in. The two Shared Content_Tab functions render one event's tab header in one of
' two views. The selected view is an editable form with name, type, group, buttons and voice
' command; the unselected view is a read-only line with the name and last run time. The
' DIV_Refresh routines compute replacement markup for one element id and add the id and HTML pair
' to divToUpdate, or add open/close commands to pageCommands. Element ids follow one pattern, a
' prefix plus the event or group reference plus a suffix such as "_sel", "_unsel" or "_content",
' and group references below 1 are ignored.
Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia

    Partial Public Class eventsPageBuilder
        Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

#Region "Private 'Content' sub-procedures.  These 'build' the contents of a DIV element."
        ''' <summary>
        ''' Renders the selected header as a post form whose name and id carry the event reference,
        ''' so evRef 42 gives "EventSelect_42" and "EV_42". The table has three rows: a label row, a
        ''' row of editors and droplists, and a voice command row. The type and group labels switch
        ''' wording according to ReassignTypeTextBoxMode and ReassignGroupTextBoxMode.
        ''' </summary>
        Private Shared Function Content_Tab_Selected_SingleEvent(ByRef ev As Scheduler.Classes.EventClass) As String
            If ev Is Nothing Then Return ""

            Dim stb As New System.Text.StringBuilder
            Dim sEventName As String = ""
            Dim jqEventName As clsJQuery.jqTextBox
            Dim evEditTopButtonMode As enumEditButtonMode = enumEditButtonMode.EditTop_Expand
            Dim jbEditButtonDummy As clsJQuery.jqButton
            Dim jqVoiceCommand As clsJQuery.jqTextBox

            Try
                ' The "_" plus reference suffix identifies this event's buttons, so reference 42
                ' yields "_42" and a dummy button id of "EditDummyDummy_42".
                sEventName = "_" & ev.evRef.ToString
                stb.Append(clsPageBuilder.FormStart("EventSelect_" & ev.evRef.ToString, "EV_" & ev.evRef.ToString, "post") & vbCrLf)

                stb.Append(HTML_StartTable(1, , 100) & vbCrLf)
                stb.Append(HTML_StartRow() & vbCrLf)
                stb.Append(HTML_StartCell(, 2, HTML_Align.left, True) & vbCrLf)
                stb.Append("Event Name:")
                stb.Append(clsPageBuilder.SpanStart("noteimage_" & ev.evRef.ToString))
                stb.Append(Util_BuildUserNoteSpan(ev))
                stb.Append(clsPageBuilder.SpanEnd)
                stb.Append("</td>")
                stb.Append(HTML_StartCell(, 2, HTML_Align.left) & vbCrLf)
                stb.Append("      ")
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell(, 2, HTML_Align.left, True) & vbCrLf)
                If ev.ReassignTypeTextBoxMode Then
                    stb.Append("New")
                    stb.Append(AddNBSP(1))
                    stb.Append("Type:")
                Else
                    stb.Append("Type" & vbCrLf)
                End If
                stb.Append("</td>")
                stb.Append(HTML_StartCell(, 2, HTML_Align.left) & vbCrLf)
                stb.Append("      ")
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell(, 2, HTML_Align.left, True) & vbCrLf)
                If ev.ReassignGroupTextBoxMode = False Then
                    stb.Append("Group")
                    stb.Append(AddNBSP(1))
                    stb.Append("Reassign:" & vbCrLf)
                Else
                    stb.Append("New")
                    stb.Append(AddNBSP(1))
                    stb.Append("Group")
                    stb.Append(AddNBSP(1))
                    stb.Append("Name:")
                End If
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell(, 7, HTML_Align.left) & vbCrLf)
                stb.Append(AddNBSP(1))
                stb.Append("</td>")
                stb.Append(HTML_StartCell(, 3, HTML_Align.right, True) & vbCrLf)
                stb.Append(AddNBSP(1))
                stb.Append("</td>" & vbCrLf)

                stb.Append("</tr>" & vbCrLf & vbCrLf)

                'and this crap is for the name and type select
                stb.Append(HTML_StartRow() & vbCrLf)
                stb.Append(HTML_StartCell(, 2, HTML_Align.left, True) & vbCrLf)
                ' Textbox id is "EventName_" plus the reference, prefilled with the current name,
                ' on page "Events" with width 50; dialogCaption is set before Build so it appears
                ' in the generated markup.
                jqEventName = New clsJQuery.jqTextBox("EventName_" & ev.evRef.ToString(), "text", ev.Name, "Events", 50, True)
                jqEventName.dialogCaption = "Event Name"
                stb.Append(jqEventName.Build())
                stb.Append("</td>")
                stb.Append(HTML_StartCell(, 2, HTML_Align.left, False) & vbCrLf)
                stb.Append("      ")
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell(, 2, HTML_Align.left, True) & vbCrLf)
                stb.Append(Content_Group_Type_Reassign_DropList(ev))
                stb.Append("</td>")
                stb.Append(HTML_StartCell(, 2, HTML_Align.left, False) & vbCrLf)
                stb.Append("      ")
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell(, 2, HTML_Align.left, True) & vbCrLf)
                stb.Append(Content_Group_Reassign_DropList(ev))
                stb.Append("</td>" & vbCrLf)
                stb.Append(HTML_StartCell(, 4, HTML_Align.left) & vbCrLf)
                stb.Append(AddNBSP(1))
                stb.Append("</td>")
                stb.Append(HTML_StartCell(, 3, HTML_Align.right, True) & vbCrLf)
                ' The Expanded flag picks the edit-top button mode: an expanded event gets
                ' EditTop_Collapse, any other gets EditTop_Expand, so the initial value is always
                ' overwritten here.
                If ev.MiscCheck(Classes.evMISC.Expanded) Then
                    evEditTopButtonMode = enumEditButtonMode.EditTop_Collapse
                Else
                    evEditTopButtonMode = enumEditButtonMode.EditTop_Expand
                End If
                ' End buttons are keyed by the "_<ref>" suffix and target form "EventForm_<ref>";
                ' the event's Disabled flag is passed through so the buttons can reflect it.
                stb.Append(Util_Add_Event_End_Buttons(sEventName, "EventForm_" & ev.evRef.ToString, ev.evRef, evEditTopButtonMode, True, True, ev.MiscCheck(Classes.evMISC.Disabled), True, False, enumAddButtonsType.Events, True) & vbCrLf)

                ' A caption-less jqButton with a fixed image is appended after the end buttons in
                ' the same cell, with the same "_<ref>" suffix in its id.
                jbEditButtonDummy = New clsJQuery.jqButton("EditDummyDummy" & sEventName, "", "Events", False)
                jbEditButtonDummy.imagePathNormal = "\images\BravoBex\ui\20-x-20_trans.png"
                stb.Append(jbEditButtonDummy.Build())

                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)

                'add voice command as a new line, use only for the selected tab
                stb.Append(HTML_StartRow() & vbCrLf)
                stb.Append(HTML_StartCell(, 2, HTML_Align.left, True) & vbCrLf)
                stb.Append("Voice Command:<br>")
                jqVoiceCommand = New clsJQuery.jqTextBox("VoiceCommand_" & ev.evRef.ToString(), "text", ev.VoiceCommand, "Events", 50, True)
                jqVoiceCommand.dialogCaption = "Voice Command"
                jqVoiceCommand.toolTip = "Voice Command to be passed to voice services such as Amazon Alexa and Google Home. If blank, Event Name will be used"
                stb.Append(jqVoiceCommand.Build())
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf & vbCrLf)

                stb.Append("</table>" & vbCrLf & vbCrLf)

                stb.Append(clsPageBuilder.FormEnd() & vbCrLf)

            Catch ex As Exception
                If ev IsNot Nothing Then
                    WriteMon("Error", "Exception rendering details for event " & EventName(ev) & " (" & ev.evRef.ToString & ") : " & ex.Message)
                    stb.Append("<br>" & vbCrLf & "Exception rendering details for event " & System.Net.WebUtility.HtmlEncode(EventName(ev)) & " (" & ev.evRef.ToString & ") : " & System.Net.WebUtility.HtmlEncode(ex.Message))
                Else
                    WriteMon("Error", "Exception rendering details for event because it is potentially 'Nothing': " & ex.Message)
                    stb.Append("<br>" & vbCrLf & "Exception rendering details for event because it is potentially 'Nothing': " & ex.Message)
                End If
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Renders the unselected header as a one-row, borderless table: the HTML-encoded name, an
        ''' empty icon cell, and a last-ran cell. Both of the latter switch to "_Disabled" CSS
        ''' classes when the event's Disabled flag is set.
        ''' </summary>
        Private Shared Function Content_Tab_UnSelected_SingleEvent(ByRef ev As Scheduler.Classes.EventClass) As String
            If ev Is Nothing Then Return ""

            Dim stb As New System.Text.StringBuilder
            Dim sLast As String

            Try
                stb.Append(HTML_StartTable(0, , -1, "", "event_Label_Width") & vbCrLf)
                stb.Append(HTML_StartRow() & vbCrLf)
                stb.Append(HTML_StartCell("event_Name_Width", 1, HTML_Align.left, True) & vbCrLf)
                stb.Append(System.Net.WebUtility.HtmlEncode(ev.Name))
                stb.Append("</td>")

                If ev.MiscCheck(Classes.evMISC.Disabled) Then
                    stb.Append(HTML_StartCell("event_LastRan_Disabled_icon", 1, HTML_Align.left, True) & vbCrLf)
                Else
                    stb.Append(HTML_StartCell(, 1, HTML_Align.left, True) & vbCrLf)
                End If

                stb.Append("</td>")

                If ev.MiscCheck(Classes.evMISC.Disabled) Then
                    stb.Append(HTML_StartCell("event_LastRan_Disabled", 1, HTML_Align.left, True) & vbCrLf)
                Else
                    stb.Append(HTML_StartCell("event_LastRan", 1, HTML_Align.left, True) & vbCrLf)
                End If

                ' FormatDate's text is trimmed and compared case-insensitively with "unknown",
                ' which is shown as "Never"; either text is padded to 24 characters, so "Never" is
                ' followed by 19 spaces.
                sLast = FormatDate(ev.Last_Trigger_Time, True)
                stb.Append("Last Ran: ")
                If sLast.Trim.ToLower = "unknown" Then
                    stb.Append("Never".PadRight(24))
                Else
                    stb.Append(FormatDate(ev.Last_Trigger_Time, True).PadRight(24))
                End If

                stb.Append("</td>" & vbCrLf)
                stb.Append("</tr>" & vbCrLf & vbCrLf)

                stb.Append("</table>" & vbCrLf & vbCrLf)

            Catch ex As Exception
                If ev IsNot Nothing Then
                    WriteMon("Error", "Exception rendering event header for event " & EventName(ev) & " (" & ev.evRef.ToString & ") : " & ex.Message)
                    stb.Append("<br>" & vbCrLf & "Exception rendering event header for event " & System.Net.WebUtility.HtmlEncode(EventName(ev)) & " (" & ev.evRef.ToString & ") : " & System.Net.WebUtility.HtmlEncode(ex.Message))
                Else
                    WriteMon("Error", "Exception rendering event header for event because it is potentially 'Nothing': " & ex.Message)
                    stb.Append("<br>" & vbCrLf & "Exception rendering event header for event because it is potentially 'Nothing': " & ex.Message)
                End If
            End Try
            Return stb.ToString
        End Function

        ''' <summary>
        ''' Queues a fresh selected header for a group's events tab under
        ''' "EventsFor_&lt;GroupID&gt;_sel"; the ID is passed on as a string together with the page
        ''' user.
        ''' </summary>
        Private Sub DIV_Refresh_Events_Slider_Selected(ByVal sGroup As String, ByVal GroupID As Integer)
            If GroupID < 1 Then Exit Sub
            divToUpdate.Add("EventsFor_" & GroupID.ToString & "_sel", Content_Tab_Selected_Group_Events(sGroup, GroupID.ToString, PageUserName))
        End Sub

        ''' <summary>
        ''' Advanced action mode is read from the page user's data; any failure there, such as no
        ''' entry for PageUserName, yields False, and it also stays False when WebUserInformation is
        ''' Nothing.
        ''' </summary>
        Private Sub DIV_Refresh_Global_Actions_Slider(ByVal GroupRef As Integer)
            If GroupRef < 1 Then Exit Sub
            Dim UserAdvanced As Boolean
            If WebUserInformation IsNot Nothing Then
                Try
                    UserAdvanced = WebUserInformation.Data(PageUserName).ActionModeAdvanced
                Catch ex As Exception
                    UserAdvanced = False
                End Try
            End If
            divToUpdate.Add("ActionsFor_" & GroupRef.ToString & "_content", Content_Global_Actions(GroupRef, UserAdvanced))
        End Sub

        ''' <summary>
        ''' Replaces the body of the group's conditions tab under
        ''' "ConditionsFor_&lt;ref&gt;_content".
        ''' </summary>
        Private Sub DIV_Refresh_Global_Conditions_Slider(ByVal GroupRef As Integer)
            If GroupRef < 1 Then Exit Sub
            divToUpdate.Add("ConditionsFor_" & GroupRef.ToString & "_content", Content_Global_Conditions(GroupRef))
        End Sub

        ''' <summary>
        ''' The selected header of the conditions tab is fixed text, so only the group reference
        ''' affects the target id.
        ''' </summary>
        Private Sub DIV_Refresh_Global_Conditions_Slider_Selected(ByVal GroupRef As Integer)
            If GroupRef < 1 Then Exit Sub
            divToUpdate.Add("ConditionsFor_" & GroupRef.ToString & "_sel", "Group Conditions:")
        End Sub

        ''' <summary>
        ''' Refreshes the body of a group's events tab; advanced mode comes from PageUserName, while
        ''' the User argument is passed on to the content builder.
        ''' </summary>
        Private Sub DIV_Refresh_Group_Events_Slider(ByVal GroupRef As Integer, ByVal User As String)
            If GroupRef < 1 Then Exit Sub

            Dim UserAdvanced As Boolean
            If WebUserInformation IsNot Nothing Then
                Try
                    UserAdvanced = WebUserInformation.Data(PageUserName).ActionModeAdvanced
                Catch ex As Exception
                    UserAdvanced = False
                End Try
            End If

            Dim evg As EventGroup = Nothing
            Try
                ' A lookup that throws is treated the same as one that returns Nothing.
                evg = Scheduler.Global_Vars2.EventManager.GetEvGroup(GroupRef)
            Catch ex As Exception
                evg = Nothing
            End Try
            ' With no group found, no content is queued; a close and then an open command for the
            ' same tab are queued instead, in that order.
            If evg Is Nothing Then
                'bad data here
                pageCommands.Add("slidingtabclose", "EventsFor_" & GroupRef.ToString)
                pageCommands.Add("slidingtabopen", "EventsFor_" & GroupRef.ToString)
            Else
                divToUpdate.Add("EventsFor_" & GroupRef.ToString & "_content", Content_Group_All_Events(GroupRef, UserAdvanced, User))
            End If
        End Sub

        ''' <summary>
        ''' The selected group header is an editable textbox of width 60 followed by one
        ''' non-breaking space; a Nothing name skips the update, but an empty name still renders an
        ''' empty box.
        ''' </summary>
        Private Sub DIV_Refresh_Group_Name_Selected(ByVal GroupRef As Integer, ByVal GroupName As String)
            If GroupRef < 1 Then Exit Sub
            If GroupName Is Nothing Then Exit Sub
            Dim s As String
            s = New clsJQuery.jqTextBox("GroupName_" & GroupRef.ToString, "text", GroupName, "Events", 60, True).Build
            s = s & AddNBSP(1)
            divToUpdate.Add("EventTabGroup_" & GroupRef.ToString & "_sel", s)
        End Sub

        ''' <summary>
        ''' The unselected group header needs a non-blank name; the trimmed name is HTML-encoded so
        ''' it is shown as plain text.
        ''' </summary>
        Private Sub DIV_Refresh_Group_Name_Unselected(ByVal GroupRef As Integer, ByVal GroupName As String)
            If GroupRef < 1 Then Exit Sub
            If GroupName Is Nothing Then Exit Sub
            If String.IsNullOrEmpty(GroupName.Trim) Then Exit Sub
            divToUpdate.Add("EventTabGroup_" & GroupRef.ToString & "_unsel", System.Net.WebUtility.HtmlEncode(GroupName.Trim))
        End Sub

        ''' <summary>
        ''' Replaces the whole event block "EntireEvent_&lt;ref&gt;" using Content_SingleEvent with
        ''' False, then sets UIExpanded on the event after the markup has been queued.
        ''' </summary>
        Private Sub DIV_Refresh_SingleEvent(ByRef ev As Classes.EventClass)
            If ev Is Nothing Then Exit Sub
            divToUpdate.Add("EntireEvent_" & ev.evRef.ToString, Content_SingleEvent(ev, False))
            ev.UIExpanded = True
        End Sub

        ''' <summary>
        ''' Queues only the selected tab header of one event under "EventTab_&lt;ref&gt;_sel",
        ''' reusing the same builder as the full render.
        ''' </summary>
        Private Sub DIV_Refresh_SingleEvent_Slider_Selected(ByRef ev As Classes.EventClass)
            If ev Is Nothing Then Exit Sub
            divToUpdate.Add("EventTab_" & ev.evRef.ToString & "_sel", Content_Tab_Selected_SingleEvent(ev))
        End Sub
#End Region

    End Class


End Namespace
