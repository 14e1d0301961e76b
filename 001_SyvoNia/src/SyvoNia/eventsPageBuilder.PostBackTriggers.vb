Option Strict Off
Option Explicit On

Imports HomeSeerAPI
Imports Scheduler
Imports Scheduler.Classes
Imports System.Text.RegularExpressions
Imports Scheduler.clsGeneralBase
Imports HomeSeer.Web.UI.Classes
Imports System.Collections.Specialized
Imports HSCF.Communication.Scaffolding.FromClient.UserInterface
Imports HSCF.Communication.Scaffolding
Imports HSCF.Communication.Scaffolding.ServerApp
Imports Scriban.Functions
Imports System.Web

Namespace SyvoNia
Partial Public Class eventsPageBuilder
	Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder

		''' <summary>
		''' Applies one posted form from the event editor to an event's triggers. A first pass over
		''' all controls detects add, delete and drag/drop. A drag move is applied alone; otherwise
		''' a second pass applies each trigger control. The event is then saved and its panels are
		''' queued for redraw.
		''' </summary>
		Private Sub postBackProc_EventTriggers(ByRef Parts As Collections.Specialized.NameValueCollection, ByRef Data As String)
			Dim AddingNewEvent As Boolean
			Dim DeleteTrigger As Boolean
			' A missing or empty post changes nothing.
			If Parts Is Nothing Then Exit Sub
			If Parts.Count < 1 Then Exit Sub

			Dim key As String = ""
			Dim value As String = ""
			Dim intEventGroup As Integer = -1
			Dim intNewEvRef As Integer = -1
			Dim intNEwTrigGroup As Integer = -1

			Dim intDelEvRef As Integer
			Dim drag As Integer
			Dim ctrlDragInfo As EventWebControlInfo = Nothing
			Dim ctrlDropInfo As EventWebControlInfo = Nothing

			Dim MoveTrigger As Boolean = False
			Dim EventChange As Boolean = False
			Dim ItemChange As Boolean = False

			Dim ev As EventClass = Nothing
			Dim ev2 As EventClass = Nothing
			'See if we are supposed to be doing a special event action (dragging parts on the screen).
			'We can't do "normal" stuff if we are doing a drag. 

			If Not Parts Is Nothing Then
				If Parts.Count > 0 Then
					'We need to find out if we are performing a "special" action. (Doing a drag or something else that is special
					'(these special actions do not need to check other controls, that tends to lead to problems as the /other/ controls may return other actions that may conflict
					'for example, if I right click somewhere, which triggers calls to right-click menu code, the other controls (like the actual item being 
					'right-clicked) may return "other" actions (like a select/focus action or a click action) on other form elements. I can't do every form element on the page
					'as I don't want to submit everything back to the server everytime something changes
					For drag = 0 To Parts.Count - 1
						key = Parts.GetKey(drag)
						value = Parts.Item(key).Trim
						If StringIsNullOrEmpty(key) Then
							Continue For
						End If
						Try
							' The "id" field is not an event control.
							If key.Trim = "id" Then Continue For
							Dim tempEventWebControlInfo = Util_Get_Control_Info(key.Trim)
							If tempEventWebControlInfo.Decoded Then
								' Action and group controls are skipped. Only trigger controls are
								' handled here.
								If (tempEventWebControlInfo.TrigActGroup = enumTAG.Action) Or (tempEventWebControlInfo.TrigActGroup = enumTAG.Group) Then Continue For
								Select Case tempEventWebControlInfo.Name_or_ID
									Case "AddTrigger"
										AddingNewEvent = True
									Case "Delete"
										' Negative group and trigger ids mean the delete is not
										' aimed at a trigger, so DeleteTrigger stays False.
										If tempEventWebControlInfo.EventTriggerGroupID < 0 And tempEventWebControlInfo.TriggerORActionID < 0 Then

										Else
											DeleteTrigger = True
											intDelEvRef = tempEventWebControlInfo.EvRef
										End If
									Case "DivTrigDrag" 'we are moving a trigger
										If value.Trim = "dragged" Then ' event trigger being dragged
											ctrlDragInfo = tempEventWebControlInfo
											' Either half of the drag may arrive first in the
											' post. MoveTrigger is set only after both the drag
											' and drop controls have been read and both carry a
											' positive event ref. Reading the half that is still
											' Nothing throws, and the Try below swallows it.
											If ctrlDragInfo.EvRef > 0 And ctrlDropInfo.EvRef > 0 Then MoveTrigger = True
										ElseIf value.Trim = "dropped" Then
											ctrlDropInfo = tempEventWebControlInfo
											If ctrlDragInfo.EvRef > 0 And ctrlDropInfo.EvRef > 0 Then MoveTrigger = True
										End If
								End Select
							End If


						Catch ex As Exception

						End Try
					Next

					' A drag move is handled on its own. None of the other controls in this post
					' are applied.
					If MoveTrigger Then

						ev = Nothing
						Try
							ev = EventManager.GetEvent(ctrlDragInfo.EvRef)
						Catch ex As Exception
							ev = Nothing
						End Try
						ev2 = ev
						If ev Is Nothing Then 'The event doesn't exist - so we're not going to try and create it, do nothing instead
						ElseIf ctrlDragInfo.EvRef = ctrlDropInfo.EvRef AndAlso ctrlDragInfo.EventTriggerGroupID = ctrlDropInfo.EventTriggerGroupID AndAlso ctrlDragInfo.TriggerORActionID <> ctrlDropInfo.TriggerORActionID AndAlso Not ev Is Nothing Then
							Dim tTrig As EvTrig_BASE = Nothing
							tTrig = ev.Triggers.GetOne(ctrlDragInfo.TriggerORActionID, ctrlDragInfo.EventTriggerGroupID)
							If tTrig Is Nothing Then
							Else
								ev.Triggers.RemoveAt(ctrlDragInfo.TriggerORActionID, ctrlDragInfo.EventTriggerGroupID)
								ev.Triggers.Add(tTrig, ctrlDropInfo.TriggerORActionID)
							End If
						End If
						' Set even when nothing moved, so the trigger panel is still redrawn.
						ItemChange = True
					Else

						'Loop through the controls again, this time, only check the ones we want (right click, drag, plugin)
						For drag = 0 To Parts.Count - 1
							key = Parts.GetKey(drag)
							If StringIsNullOrEmpty(key) Then
								Continue For
							End If
							' Unlike the first pass, controls with an empty value are skipped
							' here.
							value = Parts.Item(key).Trim
							If StringIsNullOrEmpty(value) Then
								Continue For
							End If
							Try
								value = Parts.Item(key).Trim
								If key.Trim = "id" Then Continue For

								Dim ctrlInfo = Util_Get_Control_Info(key.Trim)
								If Not ctrlInfo.Decoded Then

								Else
									If (ctrlInfo.TrigActGroup = enumTAG.Action) Or (ctrlInfo.TrigActGroup = enumTAG.Group) Then Continue For

									If ctrlInfo.EvRef > 0 Then
										ev = Nothing
										Try
											ev = EventManager.GetEvent(ctrlInfo.EvRef)
										Catch ex As Exception
											ev = Nothing
										End Try
										Dim iTrigID As Integer
										Dim iTrigGroup As Integer
										If Not ev Is Nothing Then
											iTrigID = ctrlInfo.TriggerORActionID
											iTrigGroup = ctrlInfo.EventTriggerGroupID

											Select Case ctrlInfo.Name_or_ID
												Case "TrigIFANDIFORIF"
													ev2 = ev

													' A pending delete in the same post suppresses all
													' regrouping.
													If Not DeleteTrigger Then
														Select Case value.Trim
															Case "if"
																'get the trigger and change the group
																Dim tTrig As EvTrig_BASE = Nothing
																' Group 0 with trigger 0 is the delimiter for a new,
																' empty group. Nothing is moved.
																If ctrlInfo.EventTriggerGroupID = 0 And ctrlInfo.TriggerORActionID = 0 Then
																	'a special delimiter for a new, empty, group is being dropped.
																Else
																	tTrig = ev.Triggers.GetOne(ctrlInfo.TriggerORActionID, ctrlInfo.EventTriggerGroupID)

																	If Not tTrig Is Nothing Then
																		ev.Triggers.RemoveAt(ctrlInfo.TriggerORActionID, ctrlInfo.EventTriggerGroupID)
																		tTrig.TriggerGroupID = 0
																		ev.Triggers.Add(tTrig, 0)
																		EventChange = True
																	End If
																End If
															Case "or if"
																ev2 = ev
																'get the trigger and change the group
																Dim tTrig As EvTrig_BASE = Nothing
																If ctrlInfo.EventTriggerGroupID = 0 And ctrlInfo.TriggerORActionID = 0 Then
																	'In the case of ANY group, or the top of the highest group, an "Or If" is a special case..it creates a new group above the current group - moving the "or if" trigger into it.
																	If ev.Triggers.CountInGroup(0) > 1 Then
																		'we are going to take a trigger out of the top group and add it to a new group...however...we can only do that if there are at least two triggers at the bottom
																		tTrig = ev.Triggers.GetOne(0, 0)
																		If Not tTrig Is Nothing Then

																			ev.Triggers.RemoveAt(0, 0)
																			' The next empty group is read after the removal, so
																			' it reflects the triggers that remain.
																			tTrig.TriggerGroupID = ev.Triggers.GetNextEmptyGroup
																			ev.Triggers.Add(tTrig, 0)
																			EventChange = True
																		End If
																	End If
																ElseIf ctrlInfo.EventTriggerGroupID = 0 And ctrlInfo.TriggerORActionID <> 0 Then
																	'In the case of ANY group, or the top of the highest group, an "Or If" is a special case..it creates a new group above the current group - moving the "or if" trigger into it.
																	tTrig = ev.Triggers.GetOne(ctrlInfo.TriggerORActionID, 0)

																	If Not tTrig Is Nothing Then
																		ev.Triggers.RemoveAt(ctrlInfo.TriggerORActionID, 0)
																		tTrig.TriggerGroupID = ev.Triggers.GetNextEmptyGroup
																		ev.Triggers.Add(tTrig, 0)
																		EventChange = True
																	End If
																ElseIf ctrlInfo.EventTriggerGroupID <> 0 And ctrlInfo.TriggerORActionID = 0 Then

																ElseIf ctrlInfo.EventTriggerGroupID <> 0 And ctrlInfo.TriggerORActionID <> 0 Then

																	tTrig = ev.Triggers.GetOne(ctrlInfo.TriggerORActionID, ctrlInfo.EventTriggerGroupID)
																	'In the case of another element in a group(including the top or highest group), an "Or If" moves the trigger to a new group.
																	If Not tTrig Is Nothing Then
																		ev.Triggers.RemoveAt(ctrlInfo.TriggerORActionID, ctrlInfo.EventTriggerGroupID)
																		tTrig.TriggerGroupID = ev.Triggers.GetNextEmptyGroup
																		ev.Triggers.Add(tTrig, 0)
																		EventChange = True
																	End If
																End If

															Case "and if"
																ev2 = ev
																'get the trigger and change the group
																Dim tTrig As EvTrig_BASE = Nothing
																If ctrlInfo.EventTriggerGroupID = 0 And ctrlInfo.TriggerORActionID = 0 Then
																	If ev.Triggers.CountInGroup(0) > 1 Then
																		tTrig = ev.Triggers.GetOne(0, 0)
																		If Not tTrig Is Nothing Then
																			ev.Triggers.RemoveAt(0, 0)
																			' The first trigger of group 0 is re-added at
																			' position 1 of the same group. It trades places
																			' with the trigger below it.
																			ev.Triggers.Add(tTrig, 1)
																			EventChange = True
																		End If
																	End If
																ElseIf ctrlInfo.EventTriggerGroupID = 0 And ctrlInfo.TriggerORActionID <> 0 Then

																ElseIf ctrlInfo.EventTriggerGroupID <> 0 And ctrlInfo.TriggerORActionID = 0 Then
																	' "and if" on the head of group N moves that trigger
																	' into the nearest lower group that still has
																	' triggers. Example: with group 2 empty and group 1
																	' not empty, the head of group 3 goes to group 1.
																	' The search stops at group 0.
																	tTrig = ev.Triggers.GetOne(0, ctrlInfo.EventTriggerGroupID)
																	If Not tTrig Is Nothing Then
																		ev.Triggers.RemoveAt(0, ctrlInfo.EventTriggerGroupID)
																		''If there is no more triggers in the group1, then leave the order as is, otherwise, it shoudl be placed in group1
																		Dim tGroupNum As Integer = ctrlInfo.EventTriggerGroupID - 1
																		Do Until (ev.Triggers.CountInGroup(tGroupNum) > 0 Or tGroupNum = 0)
																			tGroupNum -= 1
																		Loop

																		' Keeps the target group at zero or above.
																		If tGroupNum < 0 Then tGroupNum = 0

																		tTrig.TriggerGroupID = tGroupNum
																		ev.Triggers.Add(tTrig, -1)
																		EventChange = True
																	End If
																ElseIf ctrlInfo.EventTriggerGroupID <> 0 And ctrlInfo.TriggerORActionID <> 0 Then

																End If

															Case Else

														End Select

													End If
												Case "EditTrig"

													ev2 = ev
													Dim tTrig As EvTrig_BASE = Nothing
													Try
														tTrig = ev.Triggers.GetOne(ctrlInfo.TriggerORActionID, ctrlInfo.EventTriggerGroupID)
													Catch ex As Exception
														tTrig = Nothing
													End Try
													If Not tTrig Is Nothing Then
														tTrig.Misc_Clear(Classes.evTrigMISC.MISC_CHK_DeviceTrig_Action_Code)
														tTrig.Misc_Set(Classes.evTrigMISC.MISC_CHK_DeviceTrig_Action_Code_Changed)
														EventChange = True
													End If

												Case "SaveTrig"
													ev2 = ev
													Dim tTrig As EvTrig_BASE = Nothing
													Try
														tTrig = ev.Triggers.GetOne(ctrlInfo.TriggerORActionID, ctrlInfo.EventTriggerGroupID)
													Catch ex As Exception
														tTrig = Nothing
													End Try
													If Not tTrig Is Nothing Then
														tTrig.Misc_Clear(Classes.evTrigMISC.MISC_CHK_DeviceTrig_Action_Code)
														tTrig.Misc_Clear(Classes.evTrigMISC.MISC_CHK_DeviceTrig_Action_Code_Changed)
														EventChange = True
													End If

												Case "Trig"
													ev2 = ev
													Dim tTrig As EvTrig_BASE = Nothing
													Try
														tTrig = ev.Triggers.GetOne(ctrlInfo.TriggerORActionID, ctrlInfo.EventTriggerGroupID)
													Catch ex As Exception
														tTrig = Nothing
													End Try


													Dim intTrigType As Integer
													Dim intTrigPI_TANumber As Integer = 1
													Dim strTrigPI_Name As String = ""
													Dim strTrigPI_Instance As String = ""

													Try
														''Allows us to set the trigger by number, or by Plugin
														If value.Contains("_") Then
															Dim tstrings() As String = Split(value, "_")
															If tstrings(0).Contains(":") Then
																strTrigPI_Name = MidString(tstrings(0), 1, ":").Trim
																strTrigPI_Instance = MidString(tstrings(0), 2, ":").Trim
															Else
																strTrigPI_Name = tstrings(0).Trim
															End If
															intTrigPI_TANumber = Convert.ToInt32(tstrings(1))
															intTrigType = Convert.ToInt32(TRIGGER_TYPE.plugin)
														Else
															' Val returns 0 for text that is not numeric, so
															' such text selects type 0. Only an exception gives
															' -2.
															intTrigType = Convert.ToInt32(Val(value.Trim))
														End If
													Catch ex As Exception
														intTrigType = -2
													End Try
													If intTrigType < 0 Then
														'don't do crap - this is a non-represented item. 
													Else
														If tTrig Is Nothing Then
														Else

															'Create a new trigger
															Dim tSELTrig As TRIGGER_TYPE = CType(intTrigType, TRIGGER_TYPE)
															Dim bNew As Boolean = False

															' A different trigger type, or any change of plugin
															' name, instance or number, replaces the trigger.
															' Otherwise the existing trigger processes the
															' posted form itself.
															If Not (tTrig.TriggerType = tSELTrig) Then bNew = True

															Dim tTrigTI As EvTrig_PLUGIN = Nothing
															If tTrig.TriggerType = TRIGGER_TYPE.plugin Then
																tTrigTI = CType(tTrig, EvTrig_PLUGIN)
																If Not tTrigTI.mvarTI.TANumber = intTrigPI_TANumber Then
																	bNew = True
																End If
																If Not tTrigTI.pi_Name = strTrigPI_Name Then
																	bNew = True
																End If
																If Not tTrigTI.pi_Instance = strTrigPI_Instance Then
																	bNew = True
																End If
															End If


															If bNew Then 'This is a new trigger
																'remove the bad trigger
																ev.Triggers.RemoveAt(ctrlInfo.TriggerORActionID, ctrlInfo.EventTriggerGroupID)

																' The old trigger has already been removed. If
																' CreateTrigger returns Nothing, the group keeps no
																' trigger at this position.
																tTrig = EventManager.CreateTrigger(tSELTrig)

																If Not tTrig Is Nothing Then
																	tTrig.Misc_Set(Classes.evTrigMISC.MISC_CHK_DeviceTrig_Action_Code)
																	tTrig.Misc_Clear(Classes.evTrigMISC.MISC_CHK_DeviceTrig_Action_Code_Saved)

																	' The replacement takes the same group and position,
																	' with no sub-type chosen yet. It is flagged as
																	' changed and not saved.
																	tTrig.TriggerGroupID = ctrlInfo.EventTriggerGroupID
																	tTrig.TriggerSubType = -1
																	tTrig.evRef = ev.evRef

																	If tSELTrig = TRIGGER_TYPE.plugin Then
																		tTrigTI = CType(tTrig, EvTrig_PLUGIN)
																		tTrigTI.mvarTI.evRef = ev.evRef
																		tTrigTI.mvarTI.TANumber = intTrigPI_TANumber
																		tTrigTI.mvarPIName = strTrigPI_Name
																		tTrigTI.mvarPIInstance = strTrigPI_Instance
																	End If

																	ev.Triggers.Add(tTrig, ctrlInfo.TriggerORActionID)
																End If
																EventChange = True
															Else
																'Need to determine if this is a new TSubTrigger and if the trigger has sub triggers.
																If tTrig.SubTriggerCount < 1 Then
																	Dim strReturn As String = ""
																	strReturn = tTrig.ProcessPostUI(Data, ctrlInfo.TriggerORActionID)
																	If StringIsNullOrEmpty(strReturn) Then strReturn = ""
																	' "REFRESHACTIONS" asks for the action panel to be
																	' rebuilt. The token is cleared so it is not shown
																	' as the trigger's UI message.
																	If strReturn.Trim = "REFRESHACTIONS" Then
																		strReturn = ""
																		Dim bActionModeAdvanced As Boolean
																		' With no user information, or a failed lookup, the
																		' action panel is built in non-advanced mode.
																		If Not Global_Vars2.WebUserInformation Is Nothing Then
																			Try
																				bActionModeAdvanced = Global_Vars2.WebUserInformation.Data(PageUserName).ActionModeAdvanced
																			Catch ex As Exception
																				bActionModeAdvanced = False
																			End Try
																		End If
																		divToUpdate.Add("EventActions_" & ev.evRef.ToString, Content_SingleEvent_Actions(ev, bActionModeAdvanced))
																	End If
																	EventChange = True
																	tTrig.UIMessage = strReturn
																Else
																	EventChange = True
																	'Send this check back to the subtrigger processor
																End If
																tTrig.Misc_Clear(Classes.evTrigMISC.MISC_CHK_DeviceTrig_Action_Code)
															End If

														End If
													End If

												Case "SubTrig"
													ev2 = ev

													' A sub-trigger selection is ignored in a post that
													' also adds a trigger.
													If Not AddingNewEvent Then
														Dim tTrig As EvTrig_BASE = Nothing
														Dim intSubTrigType As Integer
														Try
															tTrig = ev.Triggers.GetOne(ctrlInfo.TriggerORActionID, ctrlInfo.EventTriggerGroupID)
														Catch ex As Exception
															tTrig = Nothing
														End Try

														Try
															intSubTrigType = Convert.ToInt32(Val(value.Trim))
														Catch ex As Exception
															intSubTrigType = -2
														End Try
														If Not tTrig Is Nothing Then

															' A sub-type below 1, including 0 from non-numeric
															' text, resets the trigger to no sub-type.
															' ProcessPostUI is not called in that case.
															If intSubTrigType < 1 Then
																tTrig.TriggerSubType = -1
																EventChange = True
															Else
																Dim intcheck As Integer = tTrig.TriggerSubType
																tTrig.TriggerSubType = intSubTrigType

																Dim strReturn As String = ""
																strReturn = tTrig.ProcessPostUI(Data, ctrlInfo.TriggerORActionID)
																If StringIsNullOrEmpty(strReturn) Then strReturn = ""
																If strReturn.Trim = "REFRESHACTIONS" Then
																	strReturn = ""
																	Dim bActionModeAdvanced As Boolean
																	If Not Global_Vars2.WebUserInformation Is Nothing Then
																		Try
																			bActionModeAdvanced = Global_Vars2.WebUserInformation.Data(PageUserName).ActionModeAdvanced
																		Catch ex As Exception
																			bActionModeAdvanced = False
																		End Try
																	End If
																	divToUpdate.Add("EventActions_" & ev.evRef.ToString, Content_SingleEvent_Actions(ev, bActionModeAdvanced))

																End If
																EventChange = True
																tTrig.UIMessage = strReturn
																' These time and recurring sub-types are marked as
																' changed after their form is processed.
																If (tTrig.TriggerType = TRIGGER_TYPE.time And tTrig.TriggerSubType = time_type.time_of_day) Or (tTrig.TriggerType = TRIGGER_TYPE.recurring And tTrig.TriggerSubType = time_type.timer_repeat) Or (tTrig.TriggerType = TRIGGER_TYPE.recurring And tTrig.TriggerSubType = time_type.date_time) Or (tTrig.TriggerType = TRIGGER_TYPE.recurring And tTrig.TriggerSubType = time_type.periodic_time) Or (tTrig.TriggerType = TRIGGER_TYPE.recurring And tTrig.TriggerSubType = time_type.timer_simple) Then
																	tTrig.Misc_Set(Classes.evTrigMISC.MISC_CHK_DeviceTrig_Action_Code_Changed)
																End If
															End If
														End If
													End If
												Case "Delete"
													ev2 = ev
													If ctrlInfo.EventTriggerGroupID < 0 And ctrlInfo.TriggerORActionID < 0 Then

													ElseIf DeleteTrigger Then

														Dim tTrig As EvTrig_BASE = Nothing

														Try
															tTrig = ev.Triggers.GetOne(ctrlInfo.TriggerORActionID, ctrlInfo.EventTriggerGroupID)
														Catch ex As Exception
															tTrig = Nothing
														End Try

														If Not tTrig Is Nothing Then
															ev.Triggers.RemoveAt(ctrlInfo.TriggerORActionID, ctrlInfo.EventTriggerGroupID)
															EventChange = True
															ItemChange = True
														End If
													End If
												' Only the target is recorded here. The trigger is
												' added once, after the loop.
												Case "AddTrigger"
													intNewEvRef = ctrlInfo.EvRef
													intNEwTrigGroup = ctrlInfo.EventTriggerGroupID
											End Select
										End If
									End If
								End If

							Catch ex As Exception
								WriteMon("Error", "Exception in post processing of the Events page: " & ex.Message & " Line:" & Err.Erl.ToString, "", 0, "HomeSeer", 0, True, 0, 0)

							End Try
						Next

						If AddingNewEvent Then
							If intNewEvRef > 0 Then
								' Group -1 is the unset value, so no trigger is added without a
								' group.
								If intNEwTrigGroup > -1 Then
									ev = Nothing
									'List the event
									Try
										ev = EventManager.GetEvent(intNewEvRef)
									Catch ex As Exception
										ev = Nothing
									End Try
									If Not ev Is Nothing Then
										ev2 = ev
										' A new trigger always starts as a time trigger in the
										' requested group.
										Dim tTrig As New EvTrig_TIME
										tTrig.TriggerGroupID = intNEwTrigGroup
										tTrig.Misc_Set(Classes.evTrigMISC.MISC_CHK_DeviceTrig_Action_Code)
										ev.Triggers.Add(tTrig, -1)
										EventChange = True
										ItemChange = True
									End If
								End If
							End If
						End If
					End If ' not checking for a dragdrop

				End If

			End If
			' ev is the event looked up last, or the last handled event when that lookup failed.
			' Only that event is saved.
			If ev Is Nothing Then ev = ev2
			If (EventChange = True Or ItemChange = True) AndAlso Not ev Is Nothing Then
				'save the event
				SyvoNia.AlvoTra.Database_Utils.DoDBConfigItem(Classes.DBDoWhat.SaveEvent, ev, ev.evRef)

			End If
			'Update screen
			If EventChange = True Or ItemChange Then
				' ev2 is set only when a handled control found its event. Errors while redrawing
				' are ignored.
				If Not ev2 Is Nothing Then
					Try
						divToUpdate.Add("EventTriggers_" & ev2.evRef.ToString, Content_SingleEvent_Triggers(ev2))
						' Refreshes the tab status of the event's group after the triggers change.
						UpdateGroupActionsConditionsUnselectedTabStatus(ev2.EvGroup.Ref)
					Catch ex As Exception

					End Try
				End If
			End If
		End Sub

End Class
End Namespace
