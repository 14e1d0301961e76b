' Renders the HTML for an event group's global actions and global conditions. Each public builder
' fetches the group from the shared event manager by reference and creates an empty action or
' condition collection if the group has none. It then walks the items, giving every element ID a
' suffix made from the group ref and the item index, such as "_L5_A2" or "_L5_G0_T1". Items are
' wrapped in draggable jQuery divs, with empty drop-target divs between the middle items. Failures
' come back as message text inside the returned string instead of being thrown.
Imports System.Text
Imports Scheduler
Imports Scheduler.PageBuilderAndMenu

Namespace SyvoNia
Partial Public Class eventsPageBuilder
	Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

	Friend Shared colPlugTNUI As New List(Of structTNUI)
	Friend Shared NewEventRef As Integer = -1
	Friend Shared TopGroupRef As Integer = -1

	''' <summary>
	''' Passes the page name straight to the clsPageBuilder base constructor.
	''' </summary>
	Public Sub New(ByVal pagename As String)
		MyBase.New(pagename)
	End Sub

	''' <summary>
	''' Renders and returns a string containing the UI section for global actions in this group
	''' </summary>
	Public Shared Function Content_Global_Actions(ByVal GroupRef As Integer, ByVal AdvancedMode As Boolean) As String

		' A ref below 1 means there is no group, so the caller gets an empty string rather than an
		' error message.
		If (GroupRef < 1) Then Return ""
		Dim EVG As Scheduler.Classes.EventGroup = Nothing

		Dim stb As New Text.StringBuilder

		Dim sRowBackColorClass As String = ""

		Try

			'get the event group object from the event manager.
			Try
				' Any exception from the lookup is treated the same as a missing group, so the
				' caller sees the "no longer exists" message.
				EVG = Scheduler.Global_Vars2.EventManager.GetEvGroup(GroupRef)
			Catch ex As Exception
				EVG = Nothing
			End Try

			If (IsNothing(EVG)) Then
				Return "Error, the events group with reference ID " & GroupRef.ToString & " no longer exists or was not found."
			End If

			If StringIsNullOrEmpty(EVG.Group) Then EVG.Group = ""

			' Initial suffix for the form ID; group 7 gives "_L7" and the form ID
			' "EventGlobalActForm_L7". The per-row branches below overwrite it using EVG.Ref.
			Dim sUnique As String = "_L" & GroupRef.ToString

			' Ensures Count and GetOne below have a collection to work on, even for a group that
			' never had global actions.
			If EVG.GlobalActions Is Nothing Then EVG.GlobalActions = New Scheduler.Classes.clsActionsInEvent(-1)

			Dim ActionCount As Integer = EVG.GlobalActions.Count
			If (ActionCount = 0) Then
				'no actions.
			Else
				' Renumbering runs only when actions exist, and it happens before the loop so that
				' indexes used in IDs match the collection order.
				EVG.GlobalActions.RenumberActions(-1)
			End If

			Dim evAct As Scheduler.Classes.EvAct_BASE = Nothing
			Dim AIDX As Integer = -1

			stb.Append(clsPageBuilder.FormStart("EventGlobalActForm" & sUnique, "EGAF" & sUnique, "post", "") & vbCrLf)

			stb.Append(HTML_StartTable(0, 0, 100, "", "", Scheduler.Classes.HTML_TableAlign.Left, -1, -1) & vbCrLf)

			Dim FirstLast As Boolean
			Dim ForceEdit As Boolean

			' With no actions, one placeholder row is built with a Nothing action and index -1,
			' giving suffix "_L7_A-1". ForceEdit makes that row show the action picker.
			If ActionCount = 0 Then
				' no actions yet, dummy row and ignore FirstLast, force edit.
				sUnique = "_L" & EVG.Ref.ToString & "_A-1"
				FirstLast = True
				ForceEdit = True
				stb.Append(Content_Global_Actions_SingleActionRow(EVG, Nothing, sUnique, AIDX, FirstLast, ForceEdit, AdvancedMode))
			Else
				For AIDX = 0 To ActionCount - 1
					sRowBackColorClass = IIf((AIDX Mod 2) = 0, "event_Actions_0", "event_Actions_1")

					Try
						' If GetOne fails, evAct stays Nothing and that action's divs are skipped.
						' A drop div may still have been emitted for that index.
						evAct = EVG.GlobalActions.GetOne(AIDX)
					Catch ex As Exception
						evAct = Nothing
					End Try

					sUnique = "_L" & EVG.Ref.ToString & "_A" & AIDX.ToString

					' Drop targets go only before middle items. With four actions (0..3), drop
					' divs precede indexes 1 and 2.
					If AIDX > 0 And AIDX <> ActionCount - 1 Then
						'add empty drop row ahead of all but the first and last action.
						stb.Append(clsJQuery.DivStart("DivGActDragAccept" & sUnique, "DivGActDragClass", False, True, ".DivGActDragClass", "", "Events"))
						stb.Append(clsJQuery.DivEnd)
					End If

					If Not (evAct Is Nothing) Then

						' Audio-file actions are flagged as global on every render, before their
						' row is built.
						If evAct.Action_Type = Scheduler.Classes.ACTION_TYPE.play_a_audiofile Then
							'this is a playwav object
							Dim evAW As Scheduler.Classes.EvACT_PLAYAUDIOFILE = Nothing
							Try
								evAW = CType(evAct, Scheduler.Classes.EvACT_PLAYAUDIOFILE)
							Catch ex As Exception
								evAW = Nothing
							End Try

							If Not (evAW Is Nothing) Then evAW.GlobalAction = True

						End If

						' The outer div is the draggable item. The inner "DivGlobalAction" div is
						' the target ID passed to the action list in the row builder.
						stb.Append(clsJQuery.DivStart("DivGActDrag" & sUnique, "DivGActDragClass", True, True, ".DivGActDragClass", "", "Events"))

						stb.Append(DivStart("DivGlobalAction" & sUnique, "") & vbCrLf)
						' Only the final index is marked LastOne. ForceEdit is still False here,
						' because it is set only in the empty-group branch.
						FirstLast = IIf(AIDX = ActionCount - 1, True, False)
						stb.Append(Content_Global_Actions_SingleActionRow(EVG, evAct, sUnique, AIDX, FirstLast, ForceEdit, AdvancedMode))
						stb.Append(DivEnd() & vbCrLf)

						stb.Append(clsJQuery.DivEnd())
					End If
				Next
			End If
			stb.Append("</table>" & vbCrLf & vbCrLf)

			stb.Append("</form>" & vbCrLf)

			Return stb.ToString

		Catch ex As Exception
			Return "Exception building global actions content: " & ex.Message
		End Try

	End Function

	''' <summary>
	''' Returns HTML content for a single action described by ByVal Act As Scheduler.Classes.EvAct_BASE
	''' </summary>
	''' <param name="sUnique">a _L1_AX string for the parent global actino group.</param>
	Private Shared Function Content_Global_Actions_SingleActionRow(ByRef EVG As Scheduler.Classes.EventGroup, ByRef Act As Scheduler.Classes.EvAct_BASE, ByRef sUnique As String, ByRef iAct As Integer, ByVal LastOne As Boolean, ByVal ForceEdit As Boolean, ByVal AdvancedMode As Boolean) As String

		' Guard results are returned as text so the page still renders something for this row.
		If (EVG Is Nothing) Then Return "Error rendering global action row (Action Index=" & iAct.ToString & "): The group reference passed is NOTHING."
		If StringIsNullOrEmpty(sUnique) Then Return "Error rendering global action row (Action Index=" & iAct.ToString & "): The unique ID string is NOTHING."
		Dim stb As New Text.StringBuilder
		Dim AllowEdit As Boolean = False
		Dim InputEnabled As Boolean
		Dim ActionConfigured As Boolean
		Dim TestOnly As Boolean
		Dim ActionTrue As Boolean
		' Row shading alternates by index, so index 0 gives "event_Actions_0" and index 1 gives
		' "event_Actions_1". The placeholder index -1 yields (-1 Mod 2) = -1, so it takes
		' "event_Actions_1".
		Dim sRowBackColorClass As String = IIf((iAct Mod 2) = 0, "event_Actions_0", "event_Actions_1")
		Dim AppendUI As Boolean = False
		Try
			' A missing action is treated as unconfigured, which always leads to edit mode below.
			If (Act Is Nothing) Then
				ActionConfigured = False
				TestOnly = False
				ActionTrue = True
				InputEnabled = False
			Else
				ActionConfigured = Act.ActionConfigured
				' TestOnly selects Never over Then, the evActMISC.False flag feeds ActionTrue, and
				' the Disabled flag feeds InputEnabled.
				TestOnly = Act.MiscCheck((Scheduler.Classes.evActMISC.TestOnly))
				ActionTrue = Act.MiscCheck((Scheduler.Classes.evActMISC.False))
				InputEnabled = Act.MiscCheck((Scheduler.Classes.evActMISC.Disabled))
				Act.ActionAdvancedMode = AdvancedMode
			End If

			' For a configured action, a set False flag is cleared on the action object itself, so
			' it does not force editing. Edit mode then follows only from being unconfigured or
			' from the Disabled flag.
			If ForceEdit = True Then
				AllowEdit = True
			Else
				If ActionConfigured = True Then
					If ActionTrue = True Then
						If Not (Act Is Nothing) Then
							Act.Misc_Clear(Scheduler.Classes.evActMISC.[False])
							ActionTrue = False
						End If
					End If
				End If
				If ActionConfigured = False Then AllowEdit = True
				If ActionTrue = True Then AllowEdit = True
				If InputEnabled = True Then AllowEdit = True
			End If

			'control column
			If Not (Act Is Nothing) Then
				stb.Append(HTML_StartRow("", "", Scheduler.Classes.HTML_Align.Left, "", Scheduler.Classes.HTML_VertAlign.Top) & vbCrLf)

				stb.Append(HTML_StartCell("event_Message", 20, Scheduler.Classes.HTML_Align.Right, True, 0, "", Scheduler.Classes.HTML_VertAlign.Top, 0, "") & vbCrLf)

				stb.Append(DivStart("DivGlobalActionMessage" & sUnique, "") & vbCrLf)
				stb.Append(DivEnd() & vbCrLf)

				stb.Append("</td>" & vbCrLf)
				stb.Append("</tr>" & vbCrLf & vbCrLf)
			End If

			stb.Append(HTML_StartRow(sRowBackColorClass, "", Scheduler.Classes.HTML_Align.Left, "", Scheduler.Classes.HTML_VertAlign.Top) & vbCrLf)

			stb.Append(HTML_StartCell("event_CondThen_Width", 1, Scheduler.Classes.HTML_Align.Left, True, 0, "", Scheduler.Classes.HTML_VertAlign.Top, 0, "") & vbCrLf)

			' Editable rows get a THEN/NEVER drop list preselected from TestOnly. Read-only rows
			' print the word as plain text.
			Dim ddlThenNever As New clsJQuery.jqDropList("GlobalActTHENNEVER" & sUnique, "Events", True)
			If AllowEdit = True Then
				ddlThenNever.AddItem("THEN", "then", (Not TestOnly))
				ddlThenNever.AddItem("NEVER", "never", TestOnly)
				stb.Append(ddlThenNever.Build)
			Else
				stb.Append(IIf(TestOnly, "Never", "Then") & vbCrLf)
			End If

			stb.Append("</td>" & vbCrLf)

			'end of control column

			'action column
			stb.Append(HTML_StartCell("event_Test_2_Width", 16, Scheduler.Classes.HTML_Align.Right, False, 0, "", Scheduler.Classes.HTML_VertAlign.Top, 0, "") & vbCrLf)

			If Not (Act Is Nothing) Then
				If Act.Action_Type = Scheduler.Classes.ACTION_TYPE.Comment Then
					stb.Append("")
				End If
			End If
			' With no action, the full action list is built with type -1. Editable rows get the
			' list for the current type. Otherwise the action renders itself read-only, and
			' AppendUI suppresses the options row further down.
			If (Act Is Nothing) Then
				stb.Append(Util_GetFullActionList(-1, Act, "GlobalAct" & sUnique, "DivGlobalAction" & sUnique, False).Build)
			Else
				If AllowEdit = True Then
					stb.Append(Util_GetFullActionList(Act.Action_Type, Act, "GlobalAct" & sUnique, "DivGlobalAction" & sUnique, False).Build)
				Else

					stb.Append(Act.FormatUI)
					AppendUI = True

				End If
			End If

			stb.Append("</td>" & vbCrLf)

			'Add edit buttons column
			stb.Append(HTML_StartCell("", 3, Scheduler.Classes.HTML_Align.Center, True, 0, "", Scheduler.Classes.HTML_VertAlign.Top, 0, "") & vbCrLf)
			' Button mode is NoEdit when the Disabled flag is set and Edit otherwise. The boolean
			' after the three False values is True only when a real action exists, and LastOne is
			' passed through.
			stb.Append(Util_Add_Event_End_Buttons(sUnique, "EventGlobalActForm_" & EVG.Ref.ToString, EVG.Ref, IIf(InputEnabled, enumEditButtonMode.NoEdit, enumEditButtonMode.Edit), False, False, False, IIf((Act Is Nothing), False, True), LastOne, enumAddButtonsType.GlobalActions, False))

			stb.Append(vbCrLf & AddNBSP(2) & vbCrLf)

			stb.Append("</td>" & vbCrLf)

			stb.Append("</tr>" & vbCrLf & vbCrLf)

			'action tips
			Dim ThisTip As String = ""
			' The extra options row appears only for an editable real action whose BuildUI returns
			' non-empty markup. It is laid out as a 1-column spacer beside a 19-column cell.
			If Not (Act Is Nothing) Then
				If AppendUI = False Then
					If AllowEdit = True Then
						ThisTip = Act.BuildUI(sUnique)
						If Not StringIsNullOrEmpty(ThisTip) Then
							stb.Append(HTML_StartRow(sRowBackColorClass, "", Scheduler.Classes.HTML_Align.Left, "", Scheduler.Classes.HTML_VertAlign.Top) & vbCrLf)

							stb.Append(HTML_StartCell("", 1, Scheduler.Classes.HTML_Align.Center, True, 0, "", Scheduler.Classes.HTML_VertAlign.Top, 0, "") & vbCrLf)
							stb.Append(AddNBSP(1) & vbCrLf)

							stb.Append("</td>" & vbCrLf)

							stb.Append(HTML_StartCell("", 19, Scheduler.Classes.HTML_Align.Right, True, 0, "", Scheduler.Classes.HTML_VertAlign.Top, 0, "") & vbCrLf)

							stb.Append(ThisTip)

							stb.Append("</td>" & vbCrLf)

							stb.Append("</tr>" & vbCrLf & vbCrLf)
						End If
					End If
				End If
			End If

			Return stb.ToString
		Catch ex As Exception
			' Any exception replaces the whole row with a message, discarding the markup built so
			' far.
			Return "Exception rendering Global Action Row: " & ex.Message
		End Try
	End Function


	''' <summary>
	''' Builds the global-conditions form for a group, iterating trigger groups and the triggers
	''' within each. Returns "" for refs below 1.
	''' </summary>
	Public Shared Function Content_Global_Conditions(ByVal GroupRef As Integer) As String
		If (GroupRef < 1) Then Return ""

		Dim EVG As Scheduler.Classes.EventGroup = Nothing

		Dim stb As New Text.StringBuilder

		'get the event group object from the event manager.
		Try
			EVG = Scheduler.Global_Vars2.EventManager.GetEvGroup(GroupRef)
		Catch ex As Exception
			EVG = Nothing
		End Try

		If (IsNothing(EVG)) Then
			Return "Error, the events group with reference ID " & GroupRef.ToString & " no longer exists or was not found."
		End If

		If StringIsNullOrEmpty(EVG.Group) Then EVG.Group = ""

		Dim sUnique As String

		Dim evT As Scheduler.Classes.EvTrig_BASE
		Dim iGroup As Integer
		Dim iTrig As Integer

		Try

			' Creating an empty collection lets GroupCount and Count below work for groups with no
			' conditions.
			If EVG.GlobalConditions Is Nothing Then EVG.GlobalConditions = New Scheduler.Classes.clsTriggersInEvent(-1, True)

			sUnique = ""
			Dim ngroups As Integer = EVG.GlobalConditions.GroupCount
			' At least one group is iterated even when the collection reports none.
			If ngroups = 0 Then ngroups = 1
			Dim ntrigs As Integer = EVG.GlobalConditions.Count
			Dim SetAll As Boolean = EVG.EditAll
			' With no triggers, a single placeholder row uses suffix "_L7_G0_T0" and a Nothing
			' trigger, and it is marked as the last one.
			If ntrigs < 1 Then
				sUnique = "_L" & EVG.Ref.ToString & "_G0_T0"
				Dim LastOne As Boolean = True

				stb.Append(clsPageBuilder.FormStart("EventGlobalCondForm" & sUnique, "EGCF" & sUnique, "post", "") & vbCrLf)
				stb.Append(HTML_StartTable(0, 0, 100, "", "", Scheduler.Classes.HTML_TableAlign.Left, -1, -1) & vbCrLf)

				stb.Append(clsPageBuilder.DivStart("DivGlobalConditions" & sUnique, "") & vbCrLf)
				stb.Append(Content_Global_Conditions_SingleConditionRow(EVG, Nothing, sUnique, 0, 0, LastOne, SetAll))
				stb.Append(clsPageBuilder.DivEnd & vbCrLf)
				stb.Append("</table>" & vbCrLf)

				stb.Append(clsPageBuilder.FormEnd & vbCrLf)
			Else

				' sUnique is still "" at this point, so the form ID here is just
				' "EventGlobalCondForm".
				stb.Append(clsPageBuilder.FormStart("EventGlobalCondForm" & sUnique, "EGCF" & sUnique, "post", "") & vbCrLf)

				stb.Append(HTML_StartTable(0, 0, 100, "", "", Scheduler.Classes.HTML_TableAlign.Left, -1, -1) & vbCrLf)

				For iGroup = 0 To ngroups - 1

					' An empty group is forced to one pass. GetOne may then throw, leaving evT
					' Nothing and skipping the row.
					Dim n As Short = EVG.GlobalConditions.CountInGroup(iGroup)
					If n = 0 Then n = 1
					Dim LastOne As Boolean
					For iTrig = 0 To n - 1
						Try
							evT = EVG.GlobalConditions.GetOne(iTrig, iGroup)
						Catch ex As Exception
							evT = Nothing
						End Try

						sUnique = "_L" & EVG.Ref.ToString & "_G" & iGroup.ToString & "_T" & iTrig.ToString
						' Drop targets follow the same middle-only rule as the actions, counted
						' within each group.
						If iTrig > 0 And iTrig <> (n - 1) Then
							'add empty drop row 
							stb.Append(clsJQuery.DivStart("DivGCondDragAccept" & sUnique, "DivGCondDragClass", False, True, ".DivGCondDragClass", "", "Events"))
							stb.Append(clsJQuery.DivEnd)
						End If

						If Not (evT Is Nothing) Then

							LastOne = IIf(iTrig = (n - 1), True, False)

							' The first trigger of each group is emitted with both drag flags
							' False, while the later ones pass True.
							stb.Append(clsJQuery.DivStart("DivGCondDrag" & sUnique, "DivGCondDragClass", (IIf(iTrig = 0, False, True)), (IIf(iTrig = 0, False, True)), ".DivGCondDragClass", "", "Events"))

							stb.Append(clsPageBuilder.DivStart("DivGlobalConditions" & sUnique, "") & vbCrLf)

							stb.Append(Content_Global_Conditions_SingleConditionRow(EVG, evT, sUnique, iTrig, iGroup, LastOne, SetAll))

							stb.Append(clsPageBuilder.DivEnd & vbCrLf)

							stb.Append(clsJQuery.DivEnd())

						End If
					Next
				Next

				stb.Append("</table>" & vbCrLf & vbCrLf)
				stb.Append(clsPageBuilder.FormEnd & vbCrLf)

			End If

		Catch ex As Exception
			' The error is logged to the monitor and appended after whatever markup was already
			' built. The returned string can therefore hold partial HTML followed by the message.
			If Not (EVG Is Nothing) Then
				Global_Utils.WriteMon("Error", "Exception rendering global conditions for group " & EVG.Group & " (" & EVG.Ref.ToString & ") : " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
				stb.Append("<br>" & vbCrLf & "Exception rendering global conditions for group " & EVG.Group & " (" & EVG.Ref.ToString & ") : " & ex.Message)
			Else
				Global_Utils.WriteMon("Error", "Exception rendering global conditions for group because it is potentially 'Nothing': " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
				stb.Append("<br>" & vbCrLf & "Exception rendering global conditions for group because it is potentially 'Nothing': " & ex.Message)
			End If
		End Try
		Return stb.ToString

	End Function

End Class
End Namespace
