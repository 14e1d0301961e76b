Imports Scheduler

Namespace SyvoNia
Partial Public Class clsVR

#Region "Event/Device Matching"

	Private Function CancelEvents(ByRef parsed_phrase As String, ByRef sro As SpeechResponse, quser As String) As Integer
		Dim dn As DeviceNames
		Dim dmd As New DeviceMatch()
		Dim word_count As Integer = 0

		Dim m As DictionaryEntry
		Dim my_string As String = ""
		Dim moas As String()

		Dim return_val As Integer

		Dim i As Integer, cn As Integer
		Dim x() As String
		Dim y As String
		Dim combo_index As Integer
		Dim cmw() As Integer

		Dim command_verb As String = ""
		Dim cv As Integer
		Dim phrase_modifier As Integer
		Dim has_the As Boolean = False
		Dim my_phrase As String = parsed_phrase.ToLower
		Dim del_events As List(Of Classes.EventClass)
		Dim e As Classes.EventClass
		Dim MATCH_FOUND As Boolean
		Dim found_it As Boolean = False
		Dim ev As Classes.EvACT_DEVICE
		Dim aCtlr As Classes.EvAct_BASE()
		Dim rm As List(Of Integer)

		Dim devices_found As SortedList = BuildDeviceList(quser, True)

		If (devices_found.Count > 0) Then
			sro.ResponseType = eResponseType.DEVICE_NOT_FOUND
			Dim temp As IDictionaryEnumerator = devices_found.GetEnumerator
			While temp.MoveNext()
				m = CType(temp.Current, DictionaryEntry)
				dn = DirectCast(m.Value, DeviceNames)
				'Try to find a match using all device names supplied for that device
				'First test for a simple match
				'Then strip the first word from the front of the name and try again.
				'Then strip the last word from the back of the name and try again
				'This should allow for matching 'Office lamp' when the user says ''Bedroom, front porch, office, two chimneys, pond, or construction yard lamp.'
				'Fall back will be to have them add a voice command of the actual phrase spoken because there is no way to know intent of the order.

				If dn.voice_command <> "" Then
					' A device with a voice command is tested only on that command (combo 5),
					' never on its location names.
					cn = 5
					combo_index = 5
				Else
					cn = 0
					combo_index = 4
				End If

				For i = cn To combo_index
					Select Case i
						Case 0
							'location + location2 + device name, ex: garage workbench desk lamp
							'location refers to 'above office, down stairs, upstairs, etc'
							my_string = dn.full_name_l1_l2_lowercase
						Case 1
							'location + device name, ex: garage desk lamp
							my_string = dn.location1 & " " & dn.full_name_l2_lowercase
						Case 2
							'location1 + location2 = device name, ex: workbench desk lamp
							my_string = dn.full_name_l1_lowercase
						Case 3
							'location2 = device name, ex: desk lamp
							my_string = dn.full_name_l2_lowercase
						Case 4
							'snh
							my_string = dn.full_name_lowercase
						Case 5
							'just the voice command, ex: ceiling light
							my_string = dn.voice_command
					End Select

					my_string = Replace(my_string, "-", " ")
					my_string = my_string.Trim

					'Test for the entire device name
					x = my_string.Split(" ")
					y = my_string
					ReDim cmw(1)
					MATCH_FOUND = False

					' Each retry advances cmw(1), and the loop stops once it reaches the last word
					' index or the candidate is one word, so it always ends. The first variant
					' that matches ends the search for this combo.
					Do
						word_count = y.Split(" ").Length
						If my_phrase.Contains(y) Then
							'Full match 
							MATCH_FOUND = True
							found_it = True

							If word_count > dmd.WordCount Then
								GoTo M1
							ElseIf word_count = dmd.WordCount Then
								If y.Length > dmd.Name.Length Then
									GoTo M1
								Else
									If i > dmd.ComboIndex Then
										GoTo M1
									ElseIf i = dmd.ComboIndex Then
										' An equal-length name from the same combo index counts as
										' another device and leaves dmd as it is; this is what
										' produces the multiple-names response.
										dmd.DeviceCount += 1
										sro.DeviceName = y
										sro.ResponseType = eResponseType.MULTIPLE_CANCELLED_DEVICE_NAMES
										found_it = False
									Else
										found_it = False
									End If
								End If
							Else
								found_it = False
							End If
M1:
							If found_it Then
								dmd.Name = y
								dmd.Ref = dn.ref
								dmd.WordCount = word_count
								dmd.DeviceCount = 1
								dmd.ComboIndex = i
								Select Case i
									Case 0, 1
										dmd.Location1 = dn.location1
										dmd.Location2 = dn.location2
									Case 2
										dmd.Location1 = dn.location1
										dmd.Location2 = ""
									Case 3
										dmd.Location1 = ""
										dmd.Location2 = dn.location2
									Case 4
										dmd.Location1 = ""
										dmd.Location2 = ""
								End Select
							End If
						Else
							'No match found, try removing one word from name and try again
							If cmw(1) <> x.GetUpperBound(0) AndAlso word_count > 1 Then
								If cmw(0) = cmw(1) Then
									'Starting in the front of the device name
									'cmw indexes are always equal
									cmw(1) += 1
								Else
									'Now removing from the back of the device name
									cmw(0) += 1
									cmw(1) += 1
								End If

								y = ""
								For cn = 0 To x.GetUpperBound(0)
									y = y & x(cn)
									If cn <> cmw(0) Then y = y & " "
								Next
								y = Trim(y)
							Else
								Exit Do
							End If
						End If
					Loop Until MATCH_FOUND
				Next
			End While

			If dmd.Name <> "" Then
				cn = InStr(my_phrase, dmd.Name.ToLower)

				If cn > 2 Then
					' Searching back from cn - 2 skips the space just before the name, so cv lands
					' on the space before the preceding word, or on 0 when that word starts the
					' phrase.
					cv = InStrRev(my_phrase, " ", cn - 2)
					If cv = 0 Then cv = 1

					' Positions come from my_phrase but the text comes from parsed_phrase; for
					' plain text ToLower keeps the length, so they line up. For example, "cancel
					' the desk lamp" gives cn = 12 and cv = 7, and Mid returns " the ", trimmed to
					' "the".
					command_verb = Mid(parsed_phrase, cv, cn - cv)
					command_verb = Trim(command_verb)
					command_verb = command_verb.ToLower
				Else
					' A name at the very start, or one not found (cn = 0), is handled as if "the"
					' came before it.
					command_verb = "the"
				End If
				Select Case command_verb
					Case "the", "my", "our", "his", "her", "their", "your", "its", "of", "for"
						'Part of the device name
					Case "cancel", "turn", "shut", "lock", "unlock", "open", "close", "set", "cet", "dim", "bright", "brighten", "increase", "decrease", "raise", "lower", "change"
						'Command verb
					Case Else
						GoTo qualify_it
				End Select

				ReDim moas(2)
				moas(0) = dmd.Name & " in the "
				moas(2) = dmd.Name & " on the "
				moas(1) = dmd.Name & " in "

				phrase_modifier = 0
				Do
					' Checked in the order "in the", "in", "on the". Any of them after the name
					' sends the match through Qualify_The_Match, even when only one device
					' matched.
					If my_phrase.Contains(moas(phrase_modifier)) Then
						has_the = True
						Exit Do
					End If
					phrase_modifier += 1
				Loop Until phrase_modifier > 2

				If has_the Then
					MATCH_FOUND = Qualify_The_Match(devices_found, my_phrase, dmd)
					If Not MATCH_FOUND Then
						sro.ResponseType = eResponseType.CANCELLED_DEVICE_NOT_FOUND
					End If
				Else
					If dmd.DeviceCount > 1 Then
						MATCH_FOUND = Qualify_The_Match(devices_found, parsed_phrase, dmd)
					Else
						MATCH_FOUND = True
					End If
				End If
				GoTo match_checked

qualify_it:
				' The return value is not used here; the outcome is read from dmd.DeviceCount.
				Qualify_The_Match(devices_found, parsed_phrase, dmd)
				If dmd.DeviceCount = 1 Then
					'This is the single-match condition
					MATCH_FOUND = True
				ElseIf dmd.DeviceCount > 1 Then
					'This is the multi-match condition
					MATCH_FOUND = False
					sro.ResponseType = eResponseType.MULTIPLE_CANCELLED_DEVICE_NAMES
				Else
					sro.ResponseType = eResponseType.CANCELLED_DEVICE_NOT_FOUND
				End If
match_checked:
			End If
			If MATCH_FOUND Then
				'A valid device has been found
				del_events = EventManager.GetEvents("All Groups", "All Types")
				ev = Nothing
				aCtlr = Nothing
				rm = New List(Of Integer)

				Dim rm_count As Integer = 0
				' From here on, MATCH_FOUND means at least one delayed event references the
				' device.
				MATCH_FOUND = False

				If del_events IsNot Nothing AndAlso del_events.Count > 0 Then
					For Each e In del_events
						If e Is Nothing Then Continue For
						' Contains is case-sensitive, so only names with this exact casing are
						' candidates.
						If e.Name.Contains("Delayed Action") Then
							aCtlr = e.GetEventActions
							For Each ac As Classes.EvAct_BASE In aCtlr
								If ac.Action_Type = Classes.ACTION_TYPE.DEVICE_ACT Then
									ev = DirectCast(ac, Classes.EvACT_DEVICE)
									'If the device ref is present, this is the event to remove.
									If ev.DVRefsContain(dmd.Ref) Then
										' Exit For stops at the first matching action, so each
										' event's ref is added once. Every Delayed Action event
										' that uses the device is collected, and removal starts
										' only after the scan.
										rm.Add(ev.evRef)

										MATCH_FOUND = True
										Exit For
									End If
								End If
							Next
						End If
					Next
				End If

				If Not MATCH_FOUND Then
					sro.ResponseType = eResponseType.CANCELLED_EVENT_NOT_FOUND
				Else
					For Each element As Integer In rm
						rm_count = element

						EventManager.RemoveEvent(rm_count)
					Next
					sro.ResponseType = eResponseType.EVENT_CANCELLED_SUCCESS
					' return_val stays 0 on every other path, so only a removal gives a non-zero
					' result.
					return_val = 93011
				End If
			End If
		Else
			sro.ResponseType = eResponseType.CANCELLED_DEVICE_NOT_FOUND
		End If

		Return return_val
	End Function

	Private Function ReplaceEventNames(Events As List(Of Classes.EventClass), ByRef parts As String(), ByRef parsed_phrase As String, ByRef sro As SpeechResponse) As Integer
		Dim e As Classes.EventClass
		Dim s As String = ""
		Dim fi As Boolean
		Dim em As New EventMatch()
		Dim word_count As Integer = 0
		Dim i As Integer, index As Integer
		Dim x() As String
		Dim y As String
		Dim command_verb As String
		Dim cmw() As Integer
		Dim my_phrase As String = parsed_phrase.ToLower
		Dim retval As Integer = 1
		Dim temp As String

		If Events.Count > 0 Then
			sro.ResponseType = eResponseType.EVENT_NOT_FOUND
			For Each e In Events
				' When the voice command flag is set and the command is not empty, it is matched
				' in place of the event name.
				If e.MiscCheck(Classes.evMISC.VoiceCommand) And e.VoiceCommand <> "" Then
					s = e.VoiceCommand
				Else
					s = e.Name.ToLower
				End If

				s = Replace(s, "-", " ")
				s = Replace(s, "_", " ")
				s = s.Trim
				x = s.Split(" ")
				y = s
				ReDim cmw(1)
				'Test for the entire _event name
				fi = False
				Do
					word_count = y.Split(" ").Length
					If my_phrase.Contains(y) Then
						'Full match 
						fi = True
						If word_count > em.WordCount Then
							em.Name = y
							em.Ref = e.evRef
							em.WordCount = word_count
							em.EventCount = 1
						ElseIf word_count = em.WordCount Then
							If y.Length > em.Name.Length Then
								em.Name = y
								em.Ref = e.evRef
								em.EventCount = 1
							Else
								' A name with the same word count that is not longer counts as
								' another candidate; a longer one found later resets the count to
								' 1. An EventCount above 1 leaves the phrase unchanged.
								em.EventCount += 1
							End If
						End If
					Else
						'No match found, try removing one word from name and try again
						If cmw(1) <> x.GetUpperBound(0) AndAlso word_count > 1 Then
							If cmw(0) = cmw(1) Then
								'Starting in the front of the _event name
								'cmw indexs are always equal
								cmw(1) += 1
							Else
								'Now removing from the back of the _event name
								cmw(0) += 1
								cmw(1) += 1
							End If

							y = ""
							For index = 0 To x.GetUpperBound(0)
								y = y & x(index)
								If index <> cmw(0) Then y = y & " "
							Next
							y = Trim(y)
						Else
							Exit Do
						End If
					End If
				Loop Until fi
			Next

			If em.Name <> "" Then
				If em.EventCount = 1 Then

					sro.ResponseType = eResponseType.EVENT_TRIGGER_SUCCESS
					' Every occurrence is replaced; event ref 42 becomes "EVREF:42".
					parsed_phrase = parsed_phrase.Replace(em.Name, "EVREF:" & em.Ref.ToString)
					temp = parts(0)
					' parts(0) is read before parts is rebuilt, so the code reflects the original
					' first word: "at" gives 92001 (time), "in" gives 92002 (delay), a month gives
					' 92003 (date), "next" or a weekday gives 92004, and anything else gives
					' 92005. The value stays 1 when no single event matched.
					Select Case temp
						Case "at"
							retval = 92001
						Case "in"
							retval = 92002
						Case "january", "february", "march", "april", "may", "june", "july", "august", "september", "october", "november", "december"
							retval = 92003
						Case "next", "monday", "tuesday", "wednesday", "thursday", "friday", "saturday", "sunday"
							retval = 92004
						Case Else
							retval = 92005
					End Select
					' Split again so the caller's parts match the rewritten phrase.
					parts = parsed_phrase.Split(" ")
				Else
					sro.ResponseType = eResponseType.MULTIPLE_EVENT_NAMES
				End If
			End If
		Else
			sro.ResponseType = eResponseType.EVENTS_NOT_FOUND
		End If

		Return retval
	End Function

#End Region


End Class

End Namespace
