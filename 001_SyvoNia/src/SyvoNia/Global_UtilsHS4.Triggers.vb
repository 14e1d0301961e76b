' Helpers that look up one trigger, condition or action of a scheduler event or event group
' through Scheduler.Global_Vars2.EventManager and return a single property of it, either as a
' value or as choice lists and markup for editing it. Items are reached by several routes: event
' triggers via GetEvent and Triggers.GetOne; group conditions and actions via GetEvGroup;
' conditional-action items via ConditionalActions.Item(groupIndex); and a combined route via
' EventManager.GetTrigger, where the grpcond/actcond flags pick the collection. Each helper
' fetches the item, casts it to the concrete trigger or action class, and reads one member. A
' missing item, a class mismatch (the cast throws) or any other exception is swallowed, and the
' helper returns a default such as False, "", Nothing, 0, an empty list or an unfilled
' timespanvalues. The only shared state written is gDefaultSpeakerClients, which speaker_clients
' reloads from configuration on every call.
Imports System.Data.SQLite
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI

Namespace SyvoNia
Partial Module Global_UtilsHS4

	Partial Public Class functions

		''' <summary>
		''' Reports whether a group-level condition is in edit mode. A condition that is not yet
		''' configured is first marked as edited, so a freshly added, unconfigured condition always
		''' reports True and keeps that flag afterwards.
		''' </summary>
		Public Shared Function gcond_if_edit(ByVal ref As Integer, ByVal index As Integer, ByVal groupindex As Integer) As Boolean
			Dim evGrp As EventGroup
			Dim evTrig As EvTrig_BASE
			Try
				evGrp = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref)
				If Not evGrp Is Nothing Then
					evTrig = evGrp.GlobalConditions.GetOne(index, groupindex)
					If Not evTrig Is Nothing Then
						' Setting the flag here rather than only testing it means the call has a
						' side effect: later calls see MISC_INCONDITION_EDITED even once the
						' condition becomes configured, unless other code clears it.
						If evTrig.TriggerConfigured = False Then
							evTrig.Misc_Set(evTrigMISC.MISC_INCONDITION_EDITED)
						End If
						If evTrig.Misc(evTrigMISC.MISC_INCONDITION_EDITED) Then
							Return True
						End If
					End If
				End If
			Catch ex As Exception

			End Try
			Return False
		End Function

		''' <summary>
		''' Checks an event's own trigger (not a group or action condition) for the IsJUIPlugin
		''' flag. Non-plugin triggers, missing events and missing triggers all give False.
		''' </summary>
		Public Shared Function is_trig_jui_plugin(ByVal ref As Integer, ByVal index As Integer, ByVal groupindex As Integer) As Boolean
			Dim evt As EventClass
			Dim evTrig As EvTrig_BASE
			Try
				evt = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
				If Not evt Is Nothing Then
					evTrig = evt.Triggers.GetOne(index, groupindex)
					If Not evTrig Is Nothing Then
						If evTrig.TriggerType = TRIGGER_TYPE.TRIG_PLUGIN Then
							' The cast is only reached after the TRIG_PLUGIN type check. If a
							' TRIG_PLUGIN item were not an EvTrig_PLUGIN, the cast would throw and
							' the Catch would return False.
							Dim plugin As EvTrig_PLUGIN = CType(evTrig, EvTrig_PLUGIN)
							If plugin.IsJUIPlugin = True Then
								Return True
							End If
						End If
					End If
				End If
			Catch ex As Exception
			End Try
			Return False
		End Function

		''' <summary>
		''' Does the same test as is_trig_jui_plugin, but for a condition stored in the event
		''' group's GlobalConditions rather than in an event's Triggers.
		''' </summary>
		Public Shared Function is_group_condition_jui_plugin(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer) As Boolean
			Dim evGrp As EventGroup
			Dim evTrig As EvTrig_BASE
			Try
				evGrp = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref)
				If Not evGrp Is Nothing Then
					evTrig = evGrp.GlobalConditions.GetOne(index, groupIndex)
					If Not evTrig Is Nothing Then
						If evTrig.TriggerType = TRIGGER_TYPE.TRIG_PLUGIN Then
							Dim plugin As EvTrig_PLUGIN = CType(evTrig, EvTrig_PLUGIN)
							If plugin.IsJUIPlugin = True Then
								Return True
							End If
						End If
					End If
				End If
			Catch ex As Exception
			End Try
			Return False
		End Function

		''' <summary>
		''' Does the same plugin test for a condition attached to one conditional-action block of an
		''' event. Here groupIndex selects the block and index selects the condition within it.
		''' </summary>
		Public Shared Function is_action_condition_jui_plugin(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer) As Boolean
			Dim evt As EventClass
			Dim evTrig As EvTrig_BASE
			Try
				evt = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
				If Not evt Is Nothing Then
					' Item(groupIndex) has no bounds check, so an index outside the
					' ConditionalActions collection throws, and the Catch turns that into False.
					evTrig = evt.ConditionalActions.Item(groupIndex).GetOneCondition(index)
					If Not evTrig Is Nothing Then
						If evTrig.TriggerType = TRIGGER_TYPE.TRIG_PLUGIN Then
							Dim plugin As EvTrig_PLUGIN = CType(evTrig, EvTrig_PLUGIN)
							If plugin.IsJUIPlugin = True Then
								Return True
							End If
						End If
					End If
				End If
			Catch ex As Exception
			End Try
			Return False
		End Function

		''' <summary>
		''' Tests an action rather than a trigger. It reads Action_Type and casts to EvACT_PLUGIN,
		''' using the same block and item indexing as is_action_condition_jui_plugin.
		''' </summary>
		Public Shared Function is_act_jui_plugin(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer) As Boolean
			Dim evt As EventClass
			Dim evTrig As EvAct_BASE
			Try
				evt = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
				If Not evt Is Nothing Then
					evTrig = evt.ConditionalActions.Item(groupIndex).GetOne(index)
					If Not evTrig Is Nothing Then
						If evTrig.Action_Type = ACTION_TYPE.ACT_PLUGIN Then
							Dim plugin As EvACT_PLUGIN = CType(evTrig, EvACT_PLUGIN)
							If plugin.IsJUIPlugin = True Then
								Return True
							End If
						End If
					End If
				End If
			Catch ex As Exception
			End Try
			Return False
		End Function

		''' <summary>
		''' Tests one action in an event group's GlobalActions. Group actions are indexed by index
		''' alone, with no group index.
		''' </summary>
		Public Shared Function is_group_act_jui_plugin(ByVal ref As Integer, ByVal index As Integer) As Boolean
			Dim groupAct As EvAct_BASE
			Dim evGrp As EventGroup
			Try
				evGrp = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref)
				' evGrp is used without a Nothing check, so a missing group raises a
				' NullReferenceException here, which the Catch reports as False.
				groupAct = evGrp.GlobalActions.GetOne(index)
				If Not groupAct Is Nothing Then
					If groupAct.Action_Type = ACTION_TYPE.ACT_PLUGIN Then
						Dim plugin As EvACT_PLUGIN = CType(groupAct, EvACT_PLUGIN)
						If plugin.IsJUIPlugin = True Then
							Return True
						End If
					End If
				End If
			Catch ex As Exception
			End Try
			Return False
		End Function

		''' <summary>
		''' Reformats a date/time string to the current culture's short time pattern. Under en-US,
		''' for example, an input time of 14:05 becomes "2:05 PM". If parsing fails, the Catch falls
		''' through with no Return, so the function yields Nothing.
		''' </summary>
		Public Shared Function to_time(ByVal date_time As String) As String
			Try
				Return Convert.ToDateTime(date_time).ToString("t")
			Catch ex As Exception
			End Try
		End Function

		''' <summary>
		''' Returns the live speaker client list extended with the clients named in the
		''' "gDefaultSpeakerClients" setting. Each comma-separated entry is either a host or
		''' host:instance, and an entry is appended only when no existing client has the same host
		''' and instance.
		''' </summary>
		Public Shared Function speaker_clients() As List(Of Classes.clsSpeakerClientInfo)

			Dim speaker_client_list As List(Of Classes.clsSpeakerClientInfo) = Scheduler.Global_Utils.GetSpeakerClientList

			' Reloads the shared gDefaultSpeakerClients on every call, so other code that reads it
			' sees the setting as of the last call here. Trim removes only outer whitespace, not
			' the spaces around commas.
			gDefaultSpeakerClients = SyvoNia.Global_Utils.GetConfigSetting("HomeSeer", "Settings", "gDefaultSpeakerClients", "").Trim

			If gDefaultSpeakerClients <> "" Then

				' if there are default clients, add these if they are not already in the list

				Dim defaultSpeakerClientList As String() = gDefaultSpeakerClients.Split(",")

				' For example, "kitchen,office:2" yields host "kitchen" with an empty instance and
				' host "office" with instance "2". Entries are not trimmed, so in "a, b" the
				' second host is " b".
				For Each dClient As String In defaultSpeakerClientList

					Dim host As String = ""
					Dim client As String = ""

					If dClient.Contains(":") Then
						' this has an instance
						host = dClient.Split(":")(0)
						' Only the text between the first and second colon becomes the instance.
						' Anything after a second colon is dropped.
						client = dClient.Split(":")(1)
					Else
						host = dClient
						client = ""
					End If

					' Despite its name, isInList stays True when no match is found. True here
					' means the entry must still be added.
					Dim isInList As Boolean = True

					' Entries with an empty host, such as the pieces from ",," or ":2", are
					' skipped entirely.
					If host <> "" Then

						For Each info As Classes.clsSpeakerClientInfo In speaker_client_list
							' Matching is case-insensitive on the combined "host:instance" key. A
							' host-only default therefore matches only a live client whose
							' Instance is empty, so "office" does not suppress an existing
							' "office:2".
							If info.Host.ToLower & ":" & info.Instance.ToLower = host.ToLower & ":" & client.ToLower Then
								isInList = False
								Exit For
							End If
						Next

						If isInList = True Then
							Dim newInfo As New Classes.clsSpeakerClientInfo
							newInfo.Host = host
							newInfo.Instance = client
							speaker_client_list.Add(newInfo)
						End If

					End If

				Next

			End If

			Return speaker_client_list

		End Function

		''' <summary>
		''' Tests a day-of-week bitmask from a date/day trigger. Codes 1 to 7 test single bits 1, 2,
		''' 4 … 64. Code 8 needs all of bits 1–16 (mask 31), code 9 needs all seven bits (mask 127),
		''' and code 10 needs bits 32 and 64 (mask 96). For example, with dow = 31, codes 3 and 8
		''' are True and codes 9 and 10 are False.
		''' </summary>
		Public Shared Function trigger_day_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal day As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As Boolean
			Try
				Dim dayTrig As EvTrig_DATE_DAY = CType(Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond), EvTrig_DATE_DAY)
				If Not dayTrig Is Nothing Then
					Dim dow As Integer = dayTrig.GetDOW
					' Any day code outside 1–10 matches no case and falls through to False.
					Select Case day
						Case 7
							If (dow And 64) <> 0 Then Return True
						Case 6
							If (dow And 32) <> 0 Then Return True
						Case 5
							If (dow And 16) <> 0 Then Return True
						Case 4
							If (dow And 8) <> 0 Then Return True
						Case 3
							If (dow And 4) <> 0 Then Return True
						Case 2
							If (dow And 2) <> 0 Then Return True
						Case 1
							If (dow And 1) <> 0 Then Return True
						Case 9
							If (dow And Convert.ToInt32(127)) = Convert.ToInt32(127) Then Return True
						Case 8
							If (dow And Convert.ToInt32(31)) = Convert.ToInt32(31) Then Return True
						Case 10
							If (dow And Convert.ToInt32(96)) = Convert.ToInt32(96) Then Return True
					End Select
				End If
			Catch ex As Exception
			End Try
			Return False
		End Function

		''' <summary>
		''' Returns the date strings of a date/day trigger. When the trigger is missing, is another
		''' class, or anything fails, the result is an empty list rather than Nothing.
		''' </summary>
		Public Shared Function trigger_get_dates(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As List(Of String)
			Try
				Try
					Dim dayTrig As EvTrig_DATE_DAY = CType(Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond), EvTrig_DATE_DAY)
					If Not dayTrig Is Nothing Then
						Return dayTrig.GetDates
					End If
				Catch ex As Exception
				End Try
			Catch ex As Exception
			End Try
			Return New List(Of String)
		End Function

		''' <summary>
		''' Sets the Condition flag only on an event's own trigger. Group conditions and
		''' conditional-action conditions cannot be reached through this route, and a missing event
		''' or trigger is silently ignored.
		''' </summary>
		Public Shared Sub trigger_set_condition(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal condition As Boolean)
			Dim evt As EventClass
			Dim evTrig As EvTrig_BASE
			Try
				evt = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
				If Not evt Is Nothing Then
					evTrig = evt.Triggers.GetOne(index, groupid)
					If Not evTrig Is Nothing Then
						If condition Then
							evTrig.Condition = True
						Else
							evTrig.Condition = False
						End If
					End If
				End If
			Catch ex As Exception
			End Try
		End Sub

		''' <summary>
		''' Builds the full trigger-type choice list for an event trigger and passes iscondition
		''' through. The last argument is True here and in action_condition_list, but False for
		''' group conditions.
		''' </summary>
		Public Shared Function trigger_list(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal iscondition As Boolean) As List(Of NameValue)
			Dim evt As EventClass
			Dim evTrig As EvTrig_BASE
			Try
				evt = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
				If Not evt Is Nothing Then
					evTrig = evt.Triggers.GetOne(index, groupid)
					If Not evTrig Is Nothing Then
						Dim list As List(Of NameValue) = GetFullTriggerList(evTrig.TriggerType, evTrig, iscondition, True)
						Return list
					End If
				End If
			Catch ex As Exception
			End Try
			Return New List(Of NameValue)
		End Function

		''' <summary>
		''' Unlike the other list builders, this one still produces a list when the condition slot
		''' is empty, by passing TRIGGER_TYPE -1 and Nothing. A missing group throws at GetOne, and
		''' the Catch then returns an empty list.
		''' </summary>
		Public Shared Function global_condition_list(ByVal ref As Integer, ByVal index As Integer, ByVal groupindex As Integer) As List(Of NameValue)
			Try
				Dim list As List(Of NameValue)
				Dim evGrp As EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref)
				Dim evTrig As EvTrig_BASE = evGrp.GlobalConditions.GetOne(index, groupindex)
				Dim trigType As TRIGGER_TYPE
				If evTrig Is Nothing Then
					trigType = CType(-1, TRIGGER_TYPE)
				Else
					trigType = evTrig.TriggerType
				End If
				list = GetFullTriggerList(trigType, evTrig, True, False)
				Return list
			Catch ex As Exception
				Return New List(Of NameValue)
			End Try
		End Function

		''' <summary>
		''' Builds the choice list for a condition inside a conditional-action block, always as a
		''' condition. A missing condition gives an empty list rather than the -1 fallback used for
		''' group conditions.
		''' </summary>
		Public Shared Function action_condition_list(ByVal ref As Integer, ByVal index As Integer, ByVal groupIndex As Integer) As List(Of NameValue)
			Dim evt As EventClass
			Dim evTrig As EvTrig_BASE
			Try
				evt = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
				If Not evt Is Nothing Then
					evTrig = evt.ConditionalActions.Item(groupIndex).GetOneCondition(index)
					If Not evTrig Is Nothing Then
						Dim list As List(Of NameValue) = GetFullTriggerList(evTrig.TriggerType, evTrig, True, True)
						Return list
					End If
				End If
			Catch ex As Exception
			End Try
			Return New List(Of NameValue)
		End Function

		''' <summary>
		''' Lists the named sub-triggers of a trigger. Values are the 1-based sub-trigger numbers as
		''' strings, unnamed slots are skipped, and the entry equal to TriggerSubType is marked
		''' Selected.
		''' </summary>
		Public Shared Function sub_trigger_list(ByVal ref As Integer, ByVal index As Integer, ByVal groupindex As Integer, ByVal isgroupcond As Boolean, ByVal isactcond As Boolean) As List(Of NameValue)
			Dim list As New List(Of NameValue)
			Try
				Dim evTrig As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupindex, isgroupcond, isactcond)
				If Not evTrig Is Nothing Then
					If evTrig.SubTriggerCount > 0 Then
						For i As Integer = 1 To evTrig.SubTriggerCount
							Dim subName As String = evTrig.SubTriggerName(i)
							If subName <> "" Then
								Dim nv As New NameValue
								nv.Name = subName
								nv.Value = CStr(i)
								If i = evTrig.TriggerSubType Then
									nv.Selected = True
								End If
								If evTrig.TriggerType = TRIGGER_TYPE.TRIG_DEVICE_VALUE Then
									' For device-value triggers, sub-trigger 16 is placed at
									' position 3 (the fourth entry) instead of being appended.
									' List.Insert throws if fewer than three entries were
									' collected before it, and the Catch then returns the entries
									' gathered so far.
									If CDbl(nv.Value) = 16 Then
										list.Insert(3, nv)
									Else
										list.Add(nv)
									End If
								Else
									list.Add(nv)
								End If
							End If
						Next
					End If
					Return list
				End If
			Catch ex As Exception
			End Try
			Return list
		End Function

		''' <summary>
		''' Returns the formatted time span of an event's own device-value trigger. If the trigger
		''' is some other class, the cast throws and the result is "".
		''' </summary>
		Public Shared Function trigger_format_device_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer) As String
			Dim evt As EventClass
			Dim evTrig As EvTrig_BASE
			Try
				evt = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
				If Not evt Is Nothing Then
					evTrig = evt.Triggers.GetOne(index, groupid)
					If Not evTrig Is Nothing Then
						Dim devTrig As EvTrig_DEVICE_VALUE = CType(evTrig, EvTrig_DEVICE_VALUE)
						If Not devTrig Is Nothing Then
							Return devTrig.DeviceTimeSpanFormatted
						End If
					End If
				End If
			Catch ex As Exception
			End Try
			Return ""
		End Function

		''' <summary>
		''' Does the same as trigger_format_device_timespan for a recurring trigger's interval,
		''' again only for an event's own triggers.
		''' </summary>
		Public Shared Function trigger_format_recurring_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer) As String
			Dim evt As EventClass
			Dim evTrig As EvTrig_BASE
			Try
				evt = Scheduler.Global_Vars2.EventManager.GetEvent(ref)
				If Not evt Is Nothing Then
					evTrig = evt.Triggers.GetOne(index, groupid)
					If Not evTrig Is Nothing Then
						Dim recTrig As EvTrig_RECURRING = CType(evTrig, EvTrig_RECURRING)
						If Not recTrig Is Nothing Then
							Return recTrig.RecurringimeSpanFormatted
						End If
					End If
				End If
			Catch ex As Exception
			End Try
			Return ""
		End Function

		''' <summary>
		''' Splits a device-value trigger's time span into its components. For example, 1 day 2 h 30
		''' min gives days 1, hours 2, minutes 30, seconds 0. On failure the timespanvalues is
		''' returned as constructed, with no fields set here.
		''' </summary>
		Public Shared Function trigger_device_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As timespanvalues
			Dim tsv As New timespanvalues
			Try
				Dim evTrig As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
				If Not evTrig Is Nothing Then
					Dim devTrig As EvTrig_DEVICE_VALUE = CType(evTrig, EvTrig_DEVICE_VALUE)
					If Not devTrig Is Nothing Then
						tsv.days = devTrig.GetDeviceTimeSpan.Days
						tsv.hours = devTrig.GetDeviceTimeSpan.Hours
						tsv.minutes = devTrig.GetDeviceTimeSpan.Minutes
						tsv.seconds = devTrig.GetDeviceTimeSpan.Seconds
					End If
				End If
			Catch ex As Exception
			End Try
			Return tsv
		End Function

		''' <summary>
		''' Splits a recurring trigger's interval into components the same way, and can reach group
		''' and action conditions through the grpcond/actcond flags.
		''' </summary>
		Public Shared Function trigger_recurring_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As timespanvalues
			Dim tsv As New timespanvalues
			Try
				Dim evTrig As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
				If Not evTrig Is Nothing Then
					Dim recTrig As EvTrig_RECURRING = CType(evTrig, EvTrig_RECURRING)
					If Not recTrig Is Nothing Then
						tsv.days = recTrig.GetRecurringInterval.Days
						tsv.hours = recTrig.GetRecurringInterval.Hours
						tsv.minutes = recTrig.GetRecurringInterval.Minutes
						tsv.seconds = recTrig.GetRecurringInterval.Seconds
					End If
				End If
			Catch ex As Exception
			End Try
			Return tsv
		End Function

		Public Shared Function trigger_build_value_ui(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal allow_any As Boolean, ByVal grpcond As Boolean, ByVal actcond As Boolean) As EvTrig_DEVICE_VALUE.ui_layout
			Try
				Dim evTrig As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
				If Not evTrig Is Nothing Then
					Dim devTrig As EvTrig_DEVICE_VALUE = CType(evTrig, EvTrig_DEVICE_VALUE)
					If Not devTrig Is Nothing Then
						Return devTrig.BuildValueSelectionUI(allow_any)
					End If
				End If
			Catch ex As Exception
			End Try
			Return Nothing
		End Function

		''' <summary>
		''' Returns the counter name read straight from the trigger's mvarCounterName field. On
		''' failure it returns Nothing rather than "".
		''' </summary>
		Public Shared Function trigger_counter_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As String
			Try
				Dim evTrig As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
				If Not evTrig Is Nothing Then
					Dim counterTrig As EvTrig_COUNTER = CType(evTrig, EvTrig_COUNTER)
					If Not counterTrig Is Nothing Then
						Return counterTrig.mvarCounterName
					End If
				End If
			Catch ex As Exception
			End Try
			Return Nothing
		End Function

		''' <summary>
		''' Returns the counter trigger's comparison value. The 0 returned on failure cannot be told
		''' apart from a configured value of 0.
		''' </summary>
		Public Shared Function trigger_counter_value(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As Double
			Try
				Dim evTrig As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
				If Not evTrig Is Nothing Then
					Dim counterTrig As EvTrig_COUNTER = CType(evTrig, EvTrig_COUNTER)
					If Not counterTrig Is Nothing Then
						Return counterTrig.Value_Trigger
					End If
				End If
			Catch ex As Exception
			End Try
			Return 0
		End Function

		''' <summary>
		''' Returns the timer name of a timer trigger, or Nothing when it cannot be read.
		''' </summary>
		Public Shared Function trigger_timer_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As String
			Try
				Dim evTrig As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
				If Not evTrig Is Nothing Then
					Dim timerTrig As EvTrig_TIMER = CType(evTrig, EvTrig_TIMER)
					If Not timerTrig Is Nothing Then
						Return timerTrig.TimerName
					End If
				End If
			Catch ex As Exception
			End Try
			Return Nothing
		End Function

		''' <summary>
		''' Splits a timer trigger's time span into days, hours, minutes and seconds, like the other
		''' timespan helpers.
		''' </summary>
		Public Shared Function trigger_timer_timespan(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As timespanvalues
			Dim tsv As New timespanvalues
			Try
				Dim evTrig As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
				If Not evTrig Is Nothing Then
					Dim timerTrig As EvTrig_TIMER = CType(evTrig, EvTrig_TIMER)
					If Not timerTrig Is Nothing Then
						tsv.days = timerTrig.GetTimerTimespan.Days
						tsv.hours = timerTrig.GetTimerTimespan.Hours
						tsv.minutes = timerTrig.GetTimerTimespan.Minutes
						tsv.seconds = timerTrig.GetTimerTimespan.Seconds
					End If
				End If
			Catch ex As Exception
			End Try
			Return tsv
		End Function

		''' <summary>
		''' Delegates the host/instance match to the voice-recognition trigger itself. Any failure
		''' reports the speaker as not selected.
		''' </summary>
		Public Shared Function trigger_vr_speaker_selected(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal speaker_host As String, ByVal speaker_instance As String, ByVal grpcond As Boolean, ByVal actcond As Boolean) As Boolean
			Try
				Dim evTrig As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
				If Not evTrig Is Nothing Then
					Dim vrTrig As EvTrig_VOICE_REC = CType(evTrig, EvTrig_VOICE_REC)
					If Not vrTrig Is Nothing Then
						Return vrTrig.IsSpeakerSelected(speaker_host, speaker_instance)
					End If
				End If
			Catch ex As Exception
			End Try
			Return False
		End Function

		Public Shared Function trigger_vr_phrase(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As String
			Try
				Dim evTrig As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
				If Not evTrig Is Nothing Then
					Dim vrTrig As EvTrig_VOICE_REC = CType(evTrig, EvTrig_VOICE_REC)
					If Not vrTrig Is Nothing Then
						Return vrTrig.VoiceCommand
					End If
				End If
			Catch ex As Exception
			End Try
			Return ""
		End Function

		Public Shared Function trigger_vr_confirm(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As Boolean
			Try
				Dim evTrig As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
				If Not evTrig Is Nothing Then
					Dim vrTrig As EvTrig_VOICE_REC = CType(evTrig, EvTrig_VOICE_REC)
					If Not vrTrig Is Nothing Then
						Return vrTrig.VRConfirm
					End If
				End If
			Catch ex As Exception
			End Try
			Return False
		End Function

		''' <summary>
		''' Renders a trigger's editing markup with an ID suffix that keeps controls from different
		''' items apart. Action conditions use the passed groupid and a "_C" tag; all others use the
		''' trigger's own TriggerGroupID and "_T". For example, evRef 12, group 3, index 2 gives
		''' "_12_G3_C2" for an action condition, and "_12_G0_T2" for a trigger whose TriggerGroupID
		''' is 0.
		''' </summary>
		Public Shared Function trigger_build_ui(ByVal ref As Integer, ByVal index As Integer, ByVal groupid As Integer, ByVal grpcond As Boolean, ByVal actcond As Boolean) As String
			Try
				Dim evTrig As EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(ref, index, groupid, grpcond, actcond)
				If Not evTrig Is Nothing Then
					If actcond Then
						Return evTrig.BuildUI("_" & evTrig.evRef.ToString & "_G" & groupid & "_C" & index.ToString)
					End If
					Return evTrig.BuildUI("_" & evTrig.evRef.ToString & "_G" & evTrig.TriggerGroupID.ToString & "_T" & index.ToString)
				End If
			Catch ex As Exception
			End Try
			Return ""
		End Function

	End Class

End Module
End Namespace
