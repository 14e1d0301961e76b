' Handles post-backs from the events page and turns each posted form key into edits on stored
' events. A first pass over the keys only looks for an event-level "Delete" request. A second pass
' decodes every key into an event reference and a control name, then applies the change: note
' editing, confirmed deletion, copying, renaming, moving to another group or type, running,
' enabling, disabling or toggling option flags. Each change is written through
' Database_Utils.DoDBConfigItem, and the client is told what to redraw by adding HTML fragments to
' divToUpdate and instructions to pageCommands. A delete request only opens a confirmation dialog;
' its hidden Yes_Delete_ field comes back in a later post-back, and the second pass handles it.
#Region "Imports"
Imports System.Text
Imports System.Web

Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.Classes.clsEventTriggerEval_MANUAL
Imports HomeSeerAPI
Imports SyvoNia.AlvoTra

#End Region

Namespace SyvoNia
Partial Public Class eventsPageBuilder
	Inherits PageBuilderAndMenu.clsPageBuilder

#Region "Methods"

		''' <summary>
		''' Returns True only when a delete confirmation dialog was queued or a confirmed delete
		''' finished; every other path leaves ReturnValue at its default False. state.UserName is
		''' used whenever group content is re-rendered.
		''' </summary>
		Private Function postBackProc_Events(ByRef Parts As Collections.Specialized.NameValueCollection, ByRef Data As String, ByRef state As StateObject) As Boolean
			Dim ReturnValue As Boolean
			Dim delete As Boolean
			Dim evRef As Integer
			Dim bAdvanced As Boolean

			' A null or empty collection returns False before any dialog or page command is
			' queued.
			If Parts Is Nothing Then Return False
			If Parts.Count < 1 Then Return False

			' key and value are shared by both passes and are overwritten for each posted field.
			Dim key As String = "" ' Process any requests
			Dim value As String = ""
			Dim trigGroupNum As Integer = -1
			Dim trigNum As Integer = -1
			Dim actGroupNum As Integer = -1
			Dim actNum As Integer = -1
			Dim Flag As Integer = -1
			' count_old_name counts renames that produced a duplicate. sl_dup_name keeps each
			' duplicated name once, because SortedList.Add throws on an existing key and that
			' exception is swallowed below.
			Dim count_old_name As Integer = 0
			Dim sl_dup_name As New SortedList

			If Not Parts Is Nothing Then
				If Parts.Count > 0 Then

					' processes all delete requests first
					For IDX2 = 0 To Parts.Count - 1
						key = Parts.GetKey(IDX2)
						value = Parts(key).Trim

						If StringIsNullOrEmpty(key) Then Continue For
						Try
							' this will process any control requests
							If key.Trim = "id" Then Continue For

							' Util_Get_Control_Info splits the control key into a control name and
							' IDs; when Decoded is false, the key is not an event control and is
							' ignored.
							Dim EWCI As EventWebControlInfo = Util_Get_Control_Info(key.Trim)

							If EWCI.Decoded = True Then
								Select Case EWCI.Name_or_ID
									Case "Delete"
										' Both IDs below zero mean the Delete button belongs to
										' the whole event, not to a trigger or action inside it,
										' so only the event itself is marked for deletion.
										If EWCI.EventTriggerGroupID < 0 And EWCI.TriggerORActionID < 0 Then
											delete = True
											evRef = EWCI.EvRef
										End If
								End Select
							End If
						Catch ex As Exception
						End Try
					Next

					' Second pass: each key is processed on its own, and an exception in one key
					' is logged at the end of the loop body so the remaining keys still run.
					For IDX = 0 To Parts.Count - 1
						key = Parts.GetKey(IDX)
						' get the next key
						If StringIsNullOrEmpty(key) Then Continue For

						value = Parts(key).Trim

						Dim EWCI As EventWebControlInfo
						Try
							value = Parts(key).Trim
							If key.Trim = "id" Then Continue For
							EWCI = Util_Get_Control_Info(key.Trim)

							' Only positive event references are handled in this pass; any other
							' reference skips the key.
							If EWCI.Decoded = True Then		'if EWCI.EvRef = -2 then it's a new event
								If EWCI.EvRef > 0 Then
									Dim E As EventClass = Nothing
									' A lookup that throws is treated like a missing event, and
									' the key is skipped.
									Try
										E = EventManager.GetEvent(EWCI.EvRef)
									Catch ex As Exception
										E = Nothing
									End Try

									If Not E Is Nothing Then
										'html5 note
										If EWCI.Name_or_ID = "note" Then
											' Builds an edit-note dialog whose form posts a hidden
											' action_<ref> field set to editnote plus a notetext
											' area; that post-back is handled by the "action"
											' branch just below.
											Dim sb_note As New StringBuilder
											sb_note.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("eventnote", "controlform", "post"))
											sb_note.Append(AddHidden("action_" & E.evRef.ToString, "editnote"))
											sb_note.Append(FormTextArea("", "notetext", E.UserNote, 8, 40, False))

											sb_note.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, "Events", "", "Edit Note", "Submit"))
											sb_note.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd())
											divToUpdate.Add("dyndialog", sb_note.ToString)
											pageCommands.Add("opendialog", "dyndialog")
										End If

										If EWCI.Name_or_ID = "action" Then
											If value.Trim.ToLower = "editnote" Then
												' notetext is read straight from the same post-back,
												' so the note and the action arrive together in one
												' request.
												E.UserNote = Parts("notetext")
												Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
												divToUpdate.Add("noteimage_" & E.evRef.ToString, Util_BuildUserNoteSpan(E))

											End If
										End If

										' Confirmation from the dialog built at the end of this
										' function. The group ref and name are captured before the
										' event is removed, because they are needed afterward to
										' decide what to redraw.
										If key.StartsWith("Yes_Delete_") Then
											Dim delGrpRef As Integer = -1
											Dim delGrpGroup As String = ""
											If Not E Is Nothing Then
												If Not E.EvGroup Is Nothing Then
													delGrpRef = E.EvGroup.Ref
													delGrpGroup = E.EvGroup.Group
												End If
											End If

											' An empty fragment for Event_<ref> clears that
											' event's markup on the client.
											divToUpdate.Add("Event_" & EWCI.EvRef.ToString, "")
											' The database row is deleted first, then the
											' in-memory event, so both stores drop the event in
											' the same request.
											Database_Utils.DoDBConfigItem(DBDoWhat.Delete, E, EWCI.EvRef)
											EventManager.RemoveEvent(EWCI.EvRef)

											If String.IsNullOrEmpty(delGrpGroup) = False Then
												' The former group name is passed with no event, so
												' EventManager can re-check that group now that the
												' event is gone.
												EventManager.EvGroupChangeCheck(Nothing, delGrpGroup)
											End If
											DIV_Refresh_SingleEvent(E)

											' If the former group still has events, only that
											' group's slider is redrawn; if it is empty, unknown
											' or has no ref, the whole page is refreshed instead.
											If delGrpRef > 0 Then
												Dim tmp_events As List(Of Classes.EventClass) = Nothing
												tmp_events = EventManager.GetEvents(delGrpRef, "All Types")
												If Not tmp_events Is Nothing Then
													If tmp_events.Count > 0 Then
														DIV_Refresh_Group_Events_Slider(delGrpRef, state.UserName)
													Else
														pageCommands.Add("REFRESH", "TRUE")
													End If
												Else
													pageCommands.Add("REFRESH", "TRUE")
												End If
											Else
												pageCommands.Add("REFRESH", "TRUE")
											End If

											' Returns at once, so later keys in this post are not
											' processed and no delete dialog is built at the end.
											Return True
										End If


										' Cancelling the delete redraws the event in the user's
										' advanced or basic action mode. A failed lookup falls
										' back to basic mode.
										If key.StartsWith("NoDoNotDelete_") Then
											If WebUserInformation Is Nothing = False Then
												Try
													bAdvanced = WebUserInformation.Data(PageUserName).ActionModeAdvanced
												Catch ex As Exception
													bAdvanced = False
												End Try
											End If
											divToUpdate.Add("EntireEvent_" & EWCI.EvRef.ToString, Content_SingleEvent(E, bAdvanced))
										End If

										Select Case EWCI.Name_or_ID
											Case "Copy"
												' The copy is added to EventManager before it is
												' written, and newEvent.evRef is read only after
												' AddEvent. The copy's whole group is then
												' re-rendered.
												Dim newEvent As New EventClass
												CopyEventClass(newEvent, E)

												EventManager.AddEvent(newEvent, True)
												Database_Utils.DoDBConfigItem(DBDoWhat.Write, newEvent, newEvent.evRef)
												Dim bAdvanced3 As Boolean
												If WebUserInformation Is Nothing = False Then
													Try
														bAdvanced3 = WebUserInformation.Data(PageUserName).ActionModeAdvanced
													Catch ex As Exception
														bAdvanced3 = False
													End Try
												End If
												' A copy without an EvGroup throws here; the
												' exception is logged by the outer handler and the
												' copy stays added and saved.
												divToUpdate.Add("EventsFor_" & newEvent.EvGroup.Ref.ToString & "_content", Content_Group_All_Events(newEvent.EvGroup.Ref, bAdvanced3, state.UserName))


											Case "EditAll"
												' EditAll flips the StatusOnly flag and only redraws
												' the event; this branch writes nothing to the
												' database.
												If E.MiscCheck(evMISC.StatusOnly) Then
													E.Misc_Clear(evMISC.StatusOnly)
												Else
													E.Misc_Set(evMISC.StatusOnly)
												End If
												DIV_Refresh_SingleEvent_Slider_Selected(E)
												DIV_Refresh_SingleEvent(E)
											Case "EventName"
												' An empty name is ignored, so a name can't be
												' cleared. The duplicate check below runs even when
												' the name did not change.
												If StringIsNullOrEmpty(value) = False Then
													If E.Name.Trim <> value.Trim Then
														EventManager.RenameName(E.evRef, E.Name, value.Trim)
														Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
														divToUpdate.Add("EventTab_" & E.evRef.ToString & "_unsel", Content_Tab_UnSelected_SingleEvent(E))
														DIV_Refresh_SingleEvent_Slider_Selected(E)
													End If

													' Counts the events in the renamed event's group
													' whose name exactly equals the posted value,
													' case-sensitive.
													Dim L As List(Of EventClass) = EventManager.GetEvents(E.EvGroup.Ref, "All Types")
													Dim cont_old_name As Integer = 0
													If Not L Is Nothing Then
														If L.Count > 0 Then
															' E is reused as the loop variable, so after this
															' loop it points to the last event in the group, not
															' the renamed one.
															For Each E In L
																If E Is Nothing Then Continue For
																If E.Name = value Then
																	cont_old_name += 1
																End If
															Next
														End If
													End If

													' A count above one means at least two events in the
													' group share the name. Example: renaming to "Porch"
													' while one other "Porch" exists gives 2, so the
													' name is recorded for the popup.
													If cont_old_name > 1 Then ' name is duplicate
														Try
															count_old_name += 1
															sl_dup_name.Add(value, value)
														Catch ex As Exception

														End Try
													End If
												End If
											Case "VoiceCommand"
												' An empty value is ignored, so this branch can't
												' clear a voice command.
												If Not StringIsNullOrEmpty(value) Then
													If E.VoiceCommand.Trim <> value.Trim Then
														E.VoiceCommand = value.Trim
														Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
														divToUpdate.Add("EventTab_" & E.evRef.ToString & "_unsel", Content_Tab_UnSelected_SingleEvent(E))
														DIV_Refresh_SingleEvent_Slider_Selected(E)
													End If
												End If

											Case "EventGroupName"
												If Not StringIsNullOrEmpty(value) Then
													' "-1-1" is the dropdown's marker for typing a new
													' group. It puts the event in text-box mode, redraws
													' it, and has the client click the
													' EventGroupNameText_<ref> box; the typed name then
													' posts back as EventGroupNameText.
													If value.Trim = "-1-1" Then
														E.ReassignGroupTextBoxMode = True
														DIV_Refresh_SingleEvent_Slider_Selected(E)
														pageCommands.Add("executefunction", "$('#EventGroupNameText_" & EWCI.EvRef.ToString & "_ID598385').click();")
													Else
														' The posted value is a group name. An existing
														' group is reused, otherwise a new group is created
														' with that name.
														If E.EvGroup.Group.Trim <> value.Trim Then  'value should be a target group
															Dim oldGRP As String = E.EvGroup.Group.Trim
															Dim oldGRPREF As Integer = E.EvGroup.Ref
															Dim g As EventGroup = Nothing
															Try
																g = EventManager.GetEvGroup(value.Trim)
															Catch ex As Exception
																g = Nothing
															End Try

															If Not g Is Nothing Then
																E.SetEvGroup = g.Ref
																If Not EventManager Is Nothing Then
																	EventManager.EvGroupChangeCheck(E, oldGRP)
																End If

																' If the old group still has events, both groups'
																' contents are re-rendered and the new group's
																' slider is selected; otherwise the emptied group
																' needs a full page refresh.
																If EventManager.EvGroupInUse(oldGRP) Then

																	divToUpdate.Add("EventsFor_" & oldGRPREF.ToString & "_content", Content_Group_All_Events(oldGRPREF, False, state.UserName))
																	divToUpdate.Add("EventsFor_" & g.Ref.ToString & "_content", Content_Group_All_Events(g.Ref, False, state.UserName))
																	DIV_Refresh_Events_Slider_Selected(g.Group, g.Ref)
																	Try
																		divToUpdate.Add("EventPageSelectors", GetPage_Selectors())
																	Catch ex As Exception
																	End Try
																	pageCommands.Add("slidingtabopen", "EventsFor_" & oldGRPREF.ToString)
																Else
																	'no longer used group
																	pageCommands.Add("REFRESH", "TRUE")

																	pageCommands.Add("slidingtabopen", "EventsFor_" & g.Ref.ToString)
																End If

															Else 'add group here
																' The new group's Ref is read only after AddGroup,
																' because the event and the sliding-tab id below
																' both use it.
																g = New EventGroup

																g.Group = value.Trim
																EventManager.AddGroup(g)

																E.SetEvGroup = g.Ref
																If Not EventManager Is Nothing Then
																	EventManager.EvGroupChangeCheck(E, oldGRP)
																End If

																' TopGroupRef is class state shared with the rest of
																' the page builder, set here to the new group.
																TopGroupRef = g.Ref
																Util_AddToGroupSelector(g.Group)
																pageCommands.Add("REFRESH", "TRUE")
																pageCommands.Add("slidingtabopen", "EventsFor_" & g.Ref.ToString)
															End If

															' Saves the event after any group change, whether
															' the target group existed or was just created.
															Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
														End If
													End If
												End If
											' Submission from the group text box. It follows the
											' dropdown path but closes the old group's tab instead
											' of re-rendering both groups.
											Case "EventGroupNameText"
												If Not StringIsNullOrEmpty(value) Then
													If E.EvGroup.Group.Trim <> value.Trim Then
														Dim oldGRP As String = E.EvGroup.Group.Trim
														Dim oldGRPRef As Integer = E.EvGroup.Ref
														Dim g As EventGroup = Nothing
														Try
															g = EventManager.GetEvGroup(value.Trim)
														Catch ex As Exception
															g = Nothing
														End Try

														If Not g Is Nothing Then
															E.SetEvGroup = g.Ref
															If Not EventManager Is Nothing Then
																EventManager.EvGroupChangeCheck(E, oldGRP)
															End If

															If EventManager.EvGroupInUse(oldGRP) Then
																pageCommands.Add("slidingtabclose", "EventsFor_" & oldGRPRef.ToString)

																DIV_Refresh_Events_Slider_Selected(g.Group, g.Ref)

																Util_AddToGroupSelector(g.Group)

																Try
																	divToUpdate.Add("EventPageSelectors", GetPage_Selectors())
																Catch ex As Exception
																End Try

																pageCommands.Add("slidingtabopen", "EventsFor_" & g.Ref.ToString)
															Else
																pageCommands.Add("REFRESH", "TRUE")
																pageCommands.Add("slidingtabopen", "EventsFor_" & g.Ref.ToString)

															End If


														Else '3/4/18  no group of value.trimexists
															'we need to add group
															g = New EventGroup
															g.Group = value.Trim
															EventManager.AddGroup(g)

															E.SetEvGroup = g.Ref
															If Not EventManager Is Nothing Then
																EventManager.EvGroupChangeCheck(E, oldGRP)
															End If
															TopGroupRef = g.Ref
															Util_AddToGroupSelector(g.Group)
															pageCommands.Add("REFRESH", "TRUE")
															pageCommands.Add("slidingtabopen", "EventsFor_" & g.Ref.ToString)

														End If

														Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
													End If

												End If

											Case "TypeSelect"
												' A null type is normalised to an empty string so
												' the Trim and ToLower calls below can't throw.
												If E.sType Is Nothing = True Then
													E.sType = ""
												End If
												' "-1-1-1" is the type dropdown's marker for typing
												' a new type; the event switches to text-box mode
												' and the client clicks the NewType_<ref> box, whose
												' value posts back as NewType.
												If value.Trim = "-1-1-1" Then
													E.ReassignTypeTextBoxMode = True
													DIV_Refresh_SingleEvent_Slider_Selected(E)
													pageCommands.Add("executefunction", "$('#NewType_" & EWCI.EvRef.ToString & "_ID598385').click();")

												Else
													' An empty selection on an event that has a type
													' clears the type, saves, and leaves the Select so
													' no type lookup runs.
													If String.IsNullOrEmpty(value.Trim) And String.IsNullOrEmpty(E.sType.Trim) = False Then
														E.sType = ""
														Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
														DIV_Refresh_SingleEvent_Slider_Selected(E)
														Util_AddToTypeSelector(E.sType)
														Try
															divToUpdate.Add("EventPageSelectors", GetPage_Selectors())
														Catch ex As Exception
														End Try
														Exit Select
													End If
													' The event stores a type's Name, but the dropdown
													' posts the pair's Value. The posted value is
													' matched exactly against each Value in
													' EventManager.TypeList, and the first match's Name
													' is stored; with no match, nothing changes.
													If E.sType.Trim.ToLower <> value.Trim.ToLower Then 'value should be a type
														Dim s As Scheduler.Classes.Pair() = EventManager.TypeList
														For Each p1 As Scheduler.Classes.Pair In s
															If StringIsNullOrEmpty(p1.Name) = True Then
																Continue For
															Else
																If StringIsNullOrEmpty(p1.Value) = True Then
																	Continue For
																Else
																	If p1.Value.Trim = value Then
																		E.sType = p1.Name.Trim
																		Util_AddToTypeSelector(E.sType)
																		Try
																			divToUpdate.Add("EventPageSelectors", GetPage_Selectors())
																		Catch ex As Exception
																		End Try
																		Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
																		DIV_Refresh_SingleEvent_Slider_Selected(E)
																		Exit For
																	End If
																End If
															End If
														Next
													End If
												End If

											Case "NewType"
												' A typed type leaves text-box mode, is stored as
												' entered, is added to the type selector, and the
												' whole group is re-rendered.
												If StringIsNullOrEmpty(value) = False Then
													E.ReassignTypeTextBoxMode = False
													If E.sType.Trim <> value.Trim Then
														E.sType = value.Trim
														Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
														Util_AddToTypeSelector(E.sType)
														Try
															divToUpdate.Add("EventPageSelectors", GetPage_Selectors())
														Catch ex As Exception
														End Try
														Dim bAdvanced2 As Boolean
														If WebUserInformation Is Nothing = False Then
															Try
																bAdvanced2 = WebUserInformation.Data(PageUserName).ActionModeAdvanced
															Catch ex As Exception
																bAdvanced2 = False
															End Try
														End If
														divToUpdate.Add("EventsFor_" & E.EvGroup.Ref.ToString & "_content", Content_Group_All_Events(E.EvGroup.Ref, bAdvanced2, state.UserName))

														' Clicking the event's tab span on the client
														' reopens the event after its group content is
														' replaced.
														pageCommands.Add("executefunction", "$('#EventTab_" & EWCI.EvRef.ToString & "_span').click();")
													End If
												End If

											Case "Run"
												' Run does not change or save the event; it logs to
												' the monitor and queues a manual trigger evaluation
												' stamped with the current time.
												WriteMon("Event", "Event " & Scheduler.Global_Utils.EventName(EWCI.EvRef) & " triggered by the event page 'Run' button.")
												Dim ManualEvent As New Classes.clsEventTriggerEval_MANUAL
												ManualEvent.evRef = EWCI.EvRef
												ManualEvent.TimeVal = Now
												Trigger.TriggerEvalEnqueue(ManualEvent, False)

											Case "Disable"

												' Disable and Enable set or clear the Disabled flag,
												' save, and redraw only the selected event in the
												' slider.
												E.Misc_Set(evMISC.Disabled)

												Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
												DIV_Refresh_SingleEvent_Slider_Selected(E)

											Case "Enable"

												E.Misc_Clear(evMISC.Disabled)


												Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)

												DIV_Refresh_SingleEvent_Slider_Selected(E)

											Case "OptionDelayRetrigger"
												' The posted delay is parsed as a TimeSpan and
												' stored as whole seconds, e.g. "00:01:30" gives 90.
												' Unparseable text leaves the delay unchanged, but
												' the event is still saved.
												Try
													Dim val As TimeSpan
													If TimeSpan.TryParse(value, val) = True Then
														E.Retrigger_Delay = Convert.ToInt32(val.TotalSeconds)
													End If
													Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
												Catch ex As Exception
												End Try

											Case "OptionPriorityEvent"
												' Checkbox options accept only "checked" or
												' "unchecked"; any other value neither changes the
												' flag nor writes. The option branches below follow
												' the same rule with their own flags.
												If value.Trim = "checked" Then
													E.Misc_Set(evMISC.GroupIgnore)
													Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
												ElseIf value.Trim = "unchecked" Then
													E.Misc_Clear(evMISC.GroupIgnore)
													Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
												End If
											Case "OptionIncludePF"
												If value.Trim = "checked" Then
													E.Misc_Set(evMISC.RunAtStartUP)
													Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
												ElseIf value.Trim = "unchecked" Then
													E.Misc_Clear(evMISC.RunAtStartUP)
													Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
												End If
											Case "OptionVoiceCommand"
												If value.Trim = "checked" Then
													E.Misc_Set(evMISC.ExecVoiceCommand)
													Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
												ElseIf value.Trim = "unchecked" Then
													E.Misc_Clear(evMISC.ExecVoiceCommand)
													Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
												End If
											Case "OptionDeleteAfterTrigger"
												If value.Trim = "checked" Then
													E.Misc_Set(evMISC.ExecuteOnce)
													Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
												ElseIf value.Trim = "unchecked" Then
													E.Misc_Clear(evMISC.ExecuteOnce)
													Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
												End If

											Case "OptionNoLog"
												If value.Trim = "checked" Then
													E.Misc_Set(evMISC.NotLogged)
													Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
												ElseIf value.Trim = "unchecked" Then
													E.Misc_Clear(evMISC.NotLogged)
													Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)

												End If
											Case "OptionSecurity"
												If value.Trim = "checked" Then
													E.Misc_Set(evMISC.RespectSecurity)
													Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
												ElseIf value.Trim = "unchecked" Then
													E.Misc_Clear(evMISC.RespectSecurity)
													Database_Utils.DoDBConfigItem(DBDoWhat.Write, E, E.evRef)
												End If
											Case "EventTab"
												' When a tab opens for an event whose name starts
												' with "New Event", the client clicks its name box
												' so the default name is edited first.
												If value = "tab_open" Then
													Dim E1 As EventClass = EventManager.GetEvent(EWCI.EvRef)
													If E1 Is Nothing = False Then
														If E1.Name.StartsWith("New Event") Then
															pageCommands.Add("executefunction", "$('#EventName_" & EWCI.EvRef.ToString & "_ID598385').click();")
														End If
													End If
												End If
										End Select
									End If
								End If
							End If
						Catch ex As Exception
							' Global_Utils.Erl() is included in the log message to help locate
							' where in the events handling the exception was raised.
							WriteMon("Error", "Exception in post processing (Events-" & Global_Utils.Erl().ToString & ") of the Events page: " & ex.Message)
						End Try
					Next

					' After all keys are processed, one popup lists each distinct duplicate name
					' in sorted order, each followed by a line break.
					If count_old_name > 0 Then
						Dim dup_py_msg As String = ""
						For Each objEntry As DictionaryEntry In sl_dup_name
							dup_py_msg = dup_py_msg & objEntry.Value & vbCrLf
						Next
						pageCommands.Add("popmessage", "A duplicate event name was detected, event names should be unique. Name(s): " & dup_py_msg)
					End If

					' The dialog is built only after the second pass, so a delete request never
					' removes anything directly. Its hidden Yes_Delete_<ref> field comes back when
					' Ok is submitted and is handled by the Yes_Delete_ branch above.
					If delete = True And evRef > 0 Then
						Dim sb_deleContent As New StringBuilder
						sb_deleContent.Append(PageBuilderAndMenu.clsPageBuilder.FormStart("eventdelate", "controlform", "post"))
						sb_deleContent.Append(clsJQuery.AddDialog("dyndialog", "", 0, True, PageName, "", "Delete Event", "Ok", -1, -1, True))
						sb_deleContent.Append("<input  name='Yes_Delete_" & evRef.ToString & "' value='Yes' type='hidden'>")
						sb_deleContent.Append("Do you wish to permanently delete this event?")
						sb_deleContent.Append(PageBuilderAndMenu.clsPageBuilder.FormEnd())
						divToUpdate.Add("dyndialog", sb_deleContent.ToString)
						pageCommands.Add("opendialog", "dyndialog")
						ReturnValue = True
					End If
				End If
			End If
			' Stays False unless the delete dialog was queued above.
			Return ReturnValue
		End Function

#End Region

End Class
End Namespace
