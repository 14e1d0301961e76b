' Takes one recognized voice phrase, decides whether to fan it out, confirm it, execute it or
' cancel a pending one, and returns a state string that is also sent to the speech client. Phrase
' IDs from 410000 to 419999 become one RecognitionInfo per matching voice-triggered event. The
' first goes to RecognitionQueue and the rest to DupeQueue, and MREV_Rec is signaled. Other
' phrases are tested against event voice triggers first, then dispatched by Phrase_ID range to
' event, reminder, complex event, cancel or device handling. Confirmation spans two calls: the
' first saves mLastCommand, mLastCommandID, mLastDeviceVR or mLastEventName and sets mDoIt, and
' the next call executes or cancels that saved command.
Imports HomeSeerAPI
Imports Scheduler

Namespace SyvoNia

Partial Public Class clsVR

    ''' <summary>
    ''' Early exits return "" and skip SetVRState. The normal path sends e to SetVRState and returns
    ''' it as "ATTENTION", "COMMAND" or "CONFIRM". e stays empty if an exception fires first. The
    ''' Exit Function after a trigger match returns Nothing and also skips SetVRState.
    ''' </summary>
    Private Function Recognize_Microphone(ByRef vData As RecognitionInfo) As String
        ' b is the phrase tested against "yes" on a confirming call and saved as mLastCommand when
        ' a confirmation is requested; the 92005 path rewrites it.
        Dim b As String = ""   'Parsed Phrase
        ' i is the confirm flag; it starts False and is read at the Confirm label.
        Dim i As Boolean
        Dim e As String = ""  'Status of Confirmation
        Dim g As String = ""  'Device Response
        ' h holds the confirmation prompt template; its {phrase} placeholder is filled from
        ' mLastVRPhrase when the prompt is spoken.
        Dim h As String = ""
        b = vData.Parsed_Phrase

        ' Set before any branch, so prompts and spoken responses use this call's raw phrase. On a
        ' confirming call this becomes the reply (e.g. "yes"), which is why the original phrase
        ' must already be saved in mLastDeviceVR or mLastEventName.
        mLastVRPhrase = vData.Raw_Phrase

        gLegacyVR.SetLastVR(vData.Raw_Phrase, vData.Parsed_Phrase, 0, vData.Host, "") 'voice command response passed here does not exist.

        fDEBUG_VR("Recognize_Microphone: vData.Phrase_ID=" & vData.Phrase_ID.ToString & ", Raw=" & vData.Raw_Phrase & ", Parsed=" & vData.Parsed_Phrase)

        ' A zero ID means nothing matched; the user is told and the VR state is left unchanged.
        If vData.Phrase_ID = 0 Then
            gSpeech.speakdev(100, "I don't understand", 1, vData.Host, 1, 1)
            Return ""
        End If

        If (vData.Phrase_ID >= 410000) AndAlso (vData.Phrase_ID <= 419999) Then
            'Hypernym
            ' get a list of events with voice trigger
            Dim evl As List(Of Scheduler.Classes.EventClass)
            ' Each voice-triggered event is scanned; a missing or empty list ends the call without
            ' signaling MREV_Rec.
            evl = EventManager.GetEventsWithTrigger(Scheduler.Classes.TRIGGER_TYPE.voice_command)
            If evl Is Nothing Then Return ""
            If evl.Count < 1 Then Return ""
            Dim queuedOne As Boolean = False
            Dim GlobalOverrideNo As Boolean = False
            For Each ev As Scheduler.Classes.EventClass In evl
                If ev Is Nothing Then Continue For
                Dim l As List(Of Scheduler.Classes.EvTrig_BASE) = ev.Triggers.GetAllOf(Scheduler.Classes.TRIGGER_TYPE.voice_command)
                If l Is Nothing Then Continue For
                If l.Count < 1 Then Continue For
                For Each t As Scheduler.Classes.EvTrig_BASE In l
                    If t Is Nothing Then Continue For
                    ' Triggers with subtype above 3 are never queued themselves; they set
                    ' GlobalOverrideNo, which only affects the first entry queued after the flag
                    ' is set, so event order matters.
                    If t.TriggerSubType > 3 Then
                        GlobalOverrideNo = True
                        Continue For
                    End If
                    ' The event tag is compared once per qualifying trigger, so an event with two
                    ' such triggers is queued twice.
                    If ev.Voice_Rec_Tag <> vData.Phrase_ID Then Continue For
                    Dim ri As New RecognitionInfo
                    ri.Host = vData.Host
                    ri.Parsed_Phrase = vData.Parsed_Phrase
                    ' The new entry carries the event's evRef as its ID, so when it comes back
                    ' through this function it no longer falls in the 410000 to 419999 range.
                    ri.Phrase_ID = ev.evRef
                    ri.Raw_Phrase = vData.Raw_Phrase
                    ' Only the first queued entry has DupeAfterFirst False; queuedOne flips after
                    ' it is enqueued.
                    ri.DupeAfterFirst = queuedOne
                    If Not queuedOne Then
                        If GlobalOverrideNo Then ri.SkipAnyTrigs = True
                        queuedOne = True
                        ' The first match goes straight to RecognitionQueue. Later matches wait in
                        ' DupeQueue with SkipAnyTrigs set, and they are released one per completed
                        ' command by the block at the end of this function.
                        RecognitionQueue.Enqueue(ri)
                    Else
                        ri.SkipAnyTrigs = True
                        DupeQueue.Enqueue(ri)
                    End If
                Next
            Next
            ' The worker is signaled even when nothing was queued; the VR state is not touched on
            ' this path.
            MREV_Rec.Set()
            Return ""
        End If
        Try
            'Custom
            If Not vData.SkipAnyTrigs Then
                ' Entries marked SkipAnyTrigs bypass this whole trigger scan and go straight to
                ' ID-based handling.
                Dim lTheString As String
                Dim lTheStringRaw As String

                Dim t_vrec As Scheduler.Classes.EvTrig_VOICE_REC = Nothing

                ' get a list of events with voice trigger
                Dim evl As List(Of Scheduler.Classes.EventClass)
                evl = EventManager.GetEventsWithTrigger(Scheduler.Classes.TRIGGER_TYPE.voice_command)
                If (evl IsNot Nothing) Then
                    If evl.Count > 0 Then
                        For Each ev As Scheduler.Classes.EventClass In evl
                            If (ev Is Nothing) Then Continue For
                            ' Disabled events are ignored even if their trigger would match.
                            If (ev.MiscCheck(Scheduler.Classes.evMISC.Disabled)) Then Continue For
                            Dim ta() As Scheduler.Classes.EvTrig_BASE = ev.Triggers.GetAllMains
                            If ta Is Nothing Then Continue For
                            If ta.Count < 1 Then Continue For
                            For Each t As Scheduler.Classes.EvTrig_BASE In ta
                                If (t Is Nothing) Then Continue For
                                If (t.TriggerType <> Scheduler.Classes.TRIGGER_TYPE.voice_command) Then Continue For
                                Try
                                    ' CType throws when the trigger is not an EvTrig_VOICE_REC;
                                    ' the catch turns that into Nothing so the trigger is skipped.
                                    t_vrec = CType(t, Scheduler.Classes.EvTrig_VOICE_REC)
                                Catch ex As Exception
                                    t_vrec = Nothing
                                End Try

                                If (t_vrec Is Nothing) Then Continue For
                                If (t_vrec.TriggerConfigured = False) Then Continue For

                                lTheString = vData.Parsed_Phrase
                                lTheStringRaw = vData.Raw_Phrase
                                ' While a confirmation is pending, the saved command is tested
                                ' instead of the reply. That lets the same trigger match again and
                                ' reach the yes/cancel branch below.
                                If mDoIt Then
                                    lTheString = mLastCommand
                                    lTheStringRaw = mLastCommand
                                End If

                                ' Only the first matching trigger across all events acts, because
                                ' both branches leave the loops by GoTo or Exit Function.
                                If (t_vrec.TriggerTrue(lTheString, lTheStringRaw, 0, vData.Host, Scheduler.Classes.clsEventTriggerEval_VOICEREC.enumFrom.VR_Speach, 0)) Then
                                    ' On a first pass for a trigger built with confirmation,
                                    ' control jumps to the Confirm label. This skips the ID-based
                                    ' confirm rules and saves b as mLastCommand with mDoIt set.
                                    If ((Not mDoIt) And (t_vrec.Misc(Scheduler.Classes.evTrigMISC.BUILD_WITH_CONFIRM))) Then
                                        i = True
                                        h = gEventVRConfirm
                                        GoTo Confirm
                                    Else
                                        ' Without a pending confirmation the event is queued at
                                        ' once; on a confirming pass only "yes" queues it.
                                        If ((b = "yes") Or (Not mDoIt)) Then
                                            gSpeech.speakdev(100, Replace(gEventVREx, "{event}", ev.Name), 1, vData.Host, 1, 1)
                                            ' add it to the event queue
                                            Dim TES As New Scheduler.Classes.clsEventTriggerEval_VOICEREC
                                            TES.TimeVal = Now()
                                            TES.Voice_CMD = lTheStringRaw
                                            TES.Host = vData.Host
                                            TES.Phrase = lTheString
                                            ' RecID is 0 here, so evaluation relies on the phrase
                                            ' text rather than an event reference.
                                            TES.RecID = 0
                                            TES.VRFrom = Scheduler.Classes.clsEventTriggerEval_VOICEREC.enumFrom.VR_Speach
                                            Trigger.TriggerEvalEnqueue(TES, False)
                                        Else
                                            gSpeech.speakdev(100, "cancelled", 1, vData.Host, 1, 1)
                                        End If
                                        ' Clearing mDoIt ends the confirmation round. Exit
                                        ' Function then skips the DupeQueue release and
                                        ' SetVRState.
                                        mDoIt = False
                                        Exit Function
                                    End If
                                End If
                            Next
                        Next
                    End If
                End If
            End If
            ' With custom commands active, only the trigger scan above runs; no built-in command
            ' handling follows.
            If gCustomCommandsActive Then
                fDEBUG_VR("Recognize_Microphone: Custom commands active, exiting.")
                Return ""
            End If
            If vData.Phrase_ID = 0 Then
                WriteMon("Warning", "Voice vData.Phrase_ID zero for recognized voice command: " & vData.Raw_Phrase, "", 0, "HomeSeer", 0, True, 0, 0)
                fDEBUG_VR("Recognize_Microphone: vData.Phrase_ID=0, Exiting")
                Return ""
            End If
            'Events
            If ((vData.Phrase_ID < 90000) And (vData.Phrase_ID > 0)) Then
                fDEBUG_VR("Recognize_Microphone: Event (DV_VC_BASE)")
                ' IDs from 1 to 89999 are event references. If the lookup throws or yields
                ' Nothing, reading Name throws, EVENT_NOT_FOUND is set and an empty response is
                ' spoken.
                Try
                    Dim eventx As Scheduler.Classes.EventClass = Nothing

                    eventx = EventManager.GetEvent(vData.Phrase_ID)

                    ' Recorded before confirmation is decided, so it is set even if the command is
                    ' later cancelled.
                    gLastCommandSelected = eventx.Name
                    gLegacyVR.gLastCommandSelected = gLastCommandSelected
                Catch ex As Exception
                    gSpeech.ResponseObject.ResponseType = eResponseType.EVENT_NOT_FOUND
                    gSpeech.speakdev(0, "", 0, vData.Host, 1, 1)
                    Return ""
                End Try
            End If
            Dim lIfNextLine As String = ""
            Dim mLastCommandEvent As Scheduler.Classes.EventClass = Nothing
            Dim mLastCommandDevice As Scheduler.Classes.DeviceClass = Nothing
            Dim lIfNext As Boolean = False
            ' mDoIt True means the previous call asked for confirmation and this phrase is the
            ' reply.
            If mDoIt = True Then
                fDEBUG_VR("Recognize_Microphone: DoIt=True")
                ' Only an exact "yes" executes; any other phrase falls to the cancel branch.
                If b = "yes" Then
                    fDEBUG_VR("Recognize_Microphone: mLastCommandID=" & mLastCommandID.ToString & ", CMD=" & mLastCommand & ", VR=" & mLastDeviceVR)
                    ' Dispatch uses the saved mLastCommandID, not this call's ID, which belongs to
                    ' the reply.
                    If mLastCommandID >= 90000 Then
                        'Key Word Object
                        If (mLastCommandID >= 91000 And mLastCommandID <= 91003) Then
                            'Reminder
                            fDEBUG_VR("Recognize_Microphone: Reminder 1-4")
                            ' A Nothing or blank reminder text skips both the spoken response and
                            ' scheduling.
                            lIfNextLine = VR_Utilities.VoiceCommandGetReminderText(mLastCommand, mLastCommandID, mLastDeviceVR)
                            If lIfNextLine IsNot Nothing Then
                                If lIfNextLine.Trim <> "" Then
                                    gSpeech.speakdev(100, gRemindEx & " " & lIfNextLine, 1, vData.Host, 1, 1)
                                    VR_Utilities.VoiceCommandReminder(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host)
                                End If
                            End If
                        ElseIf (mLastCommandID >= 92001 And mLastCommandID <= 92004) Then
                            'Complex Event 1-4
                            fDEBUG_VR("Recognize_Microphone: Event 1-4")
                            lIfNextLine = VR_Utilities.VoiceCommandGetTimeEventName(mLastCommand, mLastCommandID, mLastDeviceVR)
                            If lIfNextLine IsNot Nothing Then
                                If lIfNextLine.Trim <> "" Then
                                    ' IDs 92001 to 92002 use the "In" templates. A saved command
                                    ' containing "run event" selects the name template over the
                                    ' phrase template.
                                    If (mLastCommandID >= 92001 And mLastCommandID <= 92002) Then
                                        If mLastCommand.ToLower.Contains("run event") Then
                                            gSpeech.speakdev(100, Replace(gEventInNameEx, "{event}", lIfNextLine), 1, vData.Host, 1, 1)
                                        Else
                                            gSpeech.speakdev(100, Replace(gEventInVREx, "{event}", lIfNextLine), 1, vData.Host, 1, 1)
                                        End If
                                    Else
                                        If mLastCommand.ToLower.Contains("run event") Then
                                            gSpeech.speakdev(100, Replace(gEventNameEx, "{event}", lIfNextLine), 1, vData.Host, 1, 1)
                                        Else
                                            gSpeech.speakdev(100, Replace(gEventVREx, "{event}", lIfNextLine), 1, vData.Host, 1, 1)
                                        End If
                                    End If
                                    VR_Utilities.VoiceCommandEventComplex(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host, 0)
                                End If
                            End If
                        ElseIf mLastCommandID = 93001 Then
                            fDEBUG_VR("Recognize_Microphone: Cancel Device")
                            mLastCommandDevice = VR_Utilities.VoiceCommandGetDevice(mLastCommand, mLastCommandID, mLastDeviceVR)
                            ' With no device found, no cancellation is attempted.
                            If mLastCommandDevice Is Nothing Then
                                gSpeech.speakdev(100, "The device was not found. The delayed actions may not be removed.", 1, vData.Host, 1, 1)
                            Else
                                gSpeech.speakdev(100, Replace(gRemoveDelayDeviceEx, "{device}", Scheduler.Global_Utils.DeviceName(mLastCommandDevice, False, False, False)), 1, vData.Host, 1, 1)
                                VR_Utilities.VoiceCommandDeviceCancel(mLastCommand, mLastCommandID, mLastDeviceVR, "")
                            End If
                        ElseIf mLastCommandID >= 93011 And mLastCommandID <= 93012 Then
                            fDEBUG_VR("Recognize_Microphone: Cancel Event")
                            Dim mOtherEvent As Scheduler.Classes.EventClass = VR_Utilities.VoiceCommandGetEvent(mLastCommand, mLastCommandID, mLastDeviceVR)
                            If mOtherEvent IsNot Nothing Then
                                gSpeech.speakdev(100, Replace(gRemoveDelayEventEx, "{event}", mOtherEvent.Name), 1, vData.Host, 1, 1)
                            Else
                                gSpeech.speakdev(100, "The event was not found. The event actions may not be removed.", 1, vData.Host, 1, 1)
                            End If
                            ' Cancellation is called whether or not the event was found.
                            VR_Utilities.VoiceCommandEventCancel(mLastCommand, mLastCommandID, mLastDeviceVR, "")
                        ElseIf mLastCommandID = 92005 Then
                            fDEBUG_VR("Recognize_Microphone: Event 5")
                            lIfNextLine = VR_Utilities.VoiceCommandGetTimeEventName(mLastCommand, mLastCommandID, mLastDeviceVR)
                            If lIfNextLine IsNot Nothing Then
                                If lIfNextLine.Trim <> "" Then
                                    If mLastCommand.Trim.ToLower.Contains("run event") Then
                                        gSpeech.speakdev(100, Replace(gEventNameEx, "{event}", lIfNextLine), 1, vData.Host, 1, 1)
                                    Else
                                        gSpeech.speakdev(100, Replace(gEventVREx, "{event}", lIfNextLine), 1, vData.Host, 1, 1)
                                    End If
                                    VR_Utilities.VoiceCommandEventComplex(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host, 0)
                                End If
                            End If
                        ElseIf (mLastCommandID >= 90061 And mLastCommandID <= 90063) Then
                            fDEBUG_VR("Recognize_Microphone: Stat 1-3")
                            'Device Status Report
                            g = VR_Utilities.VoiceCommandDevice(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host)
                            If g IsNot Nothing Then
                                If g.Trim <> "" Then
                                    If (mLastCommandID >= 90011 And mLastCommandID <= 90013) Then
                                        gSpeech.speakdev(100, g, 1, vData.Host, 1, 1)
                                    Else
                                        gSpeech.speakdev(100, g, 1, vData.Host, 1, 1)
                                    End If
                                End If
                            End If
                        Else
                            fDEBUG_VR("Recognize_Microphone: Device Default, mLastCommandID: " & mLastCommandID.ToString & "->" & "mLastDeviceVR: " & mLastDeviceVR)
                            ' The device command runs, but its returned text is not spoken here;
                            ' the response uses the saved phrase with the "In" template for 90011
                            ' to 90013.
                            g = VR_Utilities.VoiceCommandDevice(mLastCommand, mLastCommandID, mLastDeviceVR, vData.Host)
                            If (mLastCommandID >= 90011 And mLastCommandID <= 90013) Then
                                gSpeech.speakdev(100, Replace(gDeviceVRInEx, "{phrase}", mLastDeviceVR), 1, vData.Host, 1, 1)
                            Else
                                gSpeech.speakdev(100, Replace(gDeviceVREx, "{phrase}", mLastDeviceVR), 1, vData.Host, 1, 1)
                            End If
                        End If
                    Else
                        'Event
                        fDEBUG_VR("Recognize_Microphone: Event Default")
                        ' mLastEventName was saved at the Confirm label when the confirmation was
                        ' requested.
                        gSpeech.speakdev(100, Replace(gEventVREx, "{event}", mLastEventName), 1, vData.Host, 1, 1)

                        Try
                            ' add it to the event queue
                            Dim TES As New Scheduler.Classes.clsEventTriggerEval_VOICEREC
                            TES.TimeVal = Now()
                            TES.Voice_CMD = mLastCommand
                            TES.Host = vData.Host
                            TES.Phrase = mLastCommand
                            ' Unlike the trigger path, RecID carries the saved event reference.
                            TES.RecID = mLastCommandID
                            TES.VRFrom = Scheduler.Classes.clsEventTriggerEval_VOICEREC.enumFrom.VR_Speach
                            Trigger.TriggerEvalEnqueue(TES, False)
                        Catch ex As Exception
                        End Try
                    End If
                Else
                    fDEBUG_VR("Recognize_Microphone: Command Cancelled")
                    gSpeech.speakdev(100, "cancelled", 1, vData.Host, 1, 1)
                End If
                ' Any reply, yes or not, ends the pending confirmation.
                mDoIt = False
                ' An empty mIgnoreString yields "ATTENTION"; otherwise the client is kept in
                ' "COMMAND" state.
                If mIgnoreString = "" Then
                    e = "ATTENTION"
                Else
                    e = "COMMAND"
                End If
            Else
                fDEBUG_VR("Recognize_Microphone: DoIt=False, Checking to see if it should be confirmed.")

                ' First pass: each ID range below decides whether i is set and which prompt h will
                ' use.
                If vData.Phrase_ID <= 0 Then
                    fDEBUG_VR("Recognize_Microphone: Confirm: vData.Phrase_ID <= 0")
                ElseIf ((vData.Phrase_ID < 90000) And (vData.Phrase_ID > 0)) Then
                    fDEBUG_VR("Recognize_Microphone: Confirm: VC Base")
                    ' DV_VC_BASE
                    Try
                        ' If GetEvent yields Nothing, reading VoiceRecConfirm throws into the
                        ' silent inner catch, so no confirmation is asked.
                        Dim loEv As Scheduler.Classes.EventClass = EventManager.GetEvent(vData.Phrase_ID)

                        Try
                            If Not loEv.VoiceRecConfirm Then
                                'nothing
                            Else
                                i = True
                                h = gEventVRConfirm
                            End If
                        Catch
                        End Try
                    Catch ex As Exception
                        WriteMon("Warning", "Error in Recognize, accessing EventList: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
                    End Try
                ElseIf vData.Phrase_ID = 92005 Then
                    'This is added to make 'Run event eventname' work in both the voice commands and plug-ins (VR)
                    fDEBUG_VR("Recognize_Microphone: Confirm: Event 5")
                    ' Event names are matched in their lowercased form and case-sensitively, and
                    ' the first match in list order wins. For example, "run event porch lights"
                    ' with an event "Porch Lights" whose evRef is 12 becomes "run event EVREF:12".
                    If Not vData.Parsed_Phrase.Contains("EVREF:") Then
                        Dim VEvents As List(Of Scheduler.Classes.EventClass) = EventManager.GetEvents("All Groups", "All Types")
                        If VEvents IsNot Nothing Then
                            If VEvents.Count > 0 Then
                                For Each vevent As Scheduler.Classes.EventClass In VEvents
                                    If vData.Parsed_Phrase.Contains(vevent.Name.ToLower) Then
                                        vData.Parsed_Phrase = vData.Parsed_Phrase.Replace(vevent.Name.ToLower, "EVREF:" & vevent.evRef.ToString)
                                        b = vData.Parsed_Phrase
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                    Dim mEvent As Scheduler.Classes.EventClass = Nothing
                    Try
                        ' Confirmation is asked only when the event resolves. Otherwise i stays
                        ' False and the command executes immediately as a complex event.
                        mEvent = VR_Utilities.VoiceCommandGetEvent(vData.Parsed_Phrase, vData.Phrase_ID, vData.Raw_Phrase)  'Just checks to see if the event name is a valid event.
                    Catch ex As Exception
                        mEvent = Nothing
                    End Try
                    If mEvent IsNot Nothing Then
                        i = True
                        h = gEventNameConfirm
                    End If
                Else
                    ' i is reset so only the range rules below can turn confirmation on.
                    i = False

                    ' For 90051 to 90058, confirmation follows the gVerifyAllCommands setting.
                    If vData.Phrase_ID >= 90051 And vData.Phrase_ID <= 90058 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: VC_ALL_1/VC_ALL_21B")
                        i = Global_Vars.gVerifyAllCommands
                        h = gDeviceVRConfirm
                    ElseIf vData.Phrase_ID >= 91000 And vData.Phrase_ID <= 91003 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: REMINDER 1-2")
                        i = True
                        ' Reminders are always confirmed; 91000 to 91001 use the "In" prompt.
                        If (vData.Phrase_ID >= 91000 And vData.Phrase_ID <= 91001) Then
                            h = gRemindInVRConfirm
                        Else
                            h = gRemindVRConfirm
                        End If
                    ElseIf vData.Phrase_ID >= 92001 And vData.Phrase_ID <= 92004 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: EVENT 1-4")
                        ' For 92001 to 92004, confirmation follows gVerifyDateTimeCommands; 92001
                        ' to 92002 use the "In" prompt.
                        i = gVerifyDateTimeCommands
                        If (vData.Phrase_ID >= 92001 And vData.Phrase_ID <= 92002) Then
                            h = gEventInVRConfirm
                        Else
                            h = gEventVRConfirm
                        End If
                    ElseIf vData.Phrase_ID = 93001 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: CANCEL DEVICE")
                        h = gRemoveDelayDeviceConfirm
                        i = True
                    ElseIf vData.Phrase_ID >= 93011 And vData.Phrase_ID <= 93012 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: CANCEL EVENT")
                        h = gRemoveDelayEventConfirm
                        ' A prompt is chosen but confirmation stays off, so event cancellation
                        ' executes immediately.
                        i = False
                    ElseIf vData.Phrase_ID = 90000 Or vData.Phrase_ID = 90001 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: DV ON/OFF/DIM")
                        mLastCommandDevice = Nothing
                        ' The device lookup decides confirmation. It is requested only when the
                        ' device's Misc has the 1024 bit set; a missing device is logged and left
                        ' unconfirmed.
                        mLastCommandDevice = VR_Utilities.VoiceCommandGetDevice(vData.Parsed_Phrase, vData.Phrase_ID, vData.Raw_Phrase) 'Just checks to see if the device name is a valid device.
                        If mLastCommandDevice Is Nothing Then
                            WriteMon("Warning", "In Recognize, could not access DeviceList (Index=" & mLastCommandID.ToString & ", V=" & mLastCommand & ")", "", 0, "HomeSeer", 0, True, 0, 0)
                        Else
                            If (mLastCommandDevice.Misc And 1024UI) = 1024UI Then
                                i = True
                            End If
                        End If
                        h = gDeviceVRConfirm
                    End If
                End If

                ' A fallback for 90011 to 90043 when no earlier rule asked for confirmation;
                ' gVerifyDateTimeCommands turns it on.
                If i = False Then
                    fDEBUG_VR("Recognize_Microphone: Command is NOT going to be confirmed, check for global confirm override for some device commands.")
                    If vData.Phrase_ID >= 90011 And vData.Phrase_ID <= 90043 Then
                        fDEBUG_VR("Recognize_Microphone: Confirm: VC_IN_1 TO VC_CAL_3")
                        If gVerifyDateTimeCommands Then
                            i = True
                            If (vData.Phrase_ID >= 90011 And vData.Phrase_ID <= 90012) Then
                                h = gDeviceVRInConfirm
                            Else
                                h = gDeviceVRConfirm
                            End If
                        Else
                            h = gDeviceVRConfirm
                        End If
                    End If
                End If

                ' IDs 90061 to 90063 are never confirmed, overriding any flag set above. The GoTo
                ' from the trigger scan lands after this check.
                If (vData.Phrase_ID >= 90061 And vData.Phrase_ID <= 90063) And (i = True) Then
                    fDEBUG_VR("Recognize_Microphone: Confirm: STAT_1 TO STAT_3, NO ACK")
                    i = False
                End If
' Reached by falling through or by GoTo from the trigger scan; in both cases i and h decide the
' path.
Confirm:
                If i = True Then
                    fDEBUG_VR("Recognize_Microphone: Confirming Command")
                    ' The template gets this call's raw phrase and a question mark appended. With
                    ' mLastVRPhrase "turn on lamp", the placeholder becomes "turn on lamp".
                    gSpeech.speakdev(100, Replace(h, "{phrase}", mLastVRPhrase) & "?", 1, vData.Host, 1, 1)
                    ' For event IDs 1 to 89999 the event name is saved for the reply call; any
                    ' other positive ID saves the raw phrase in mLastDeviceVR instead.
                    If (vData.Phrase_ID > 0) Then
                        If (vData.Phrase_ID < 90000) And (vData.Phrase_ID > 0) Then
                            ' DV_VC_BASE
                            Dim loEv As Scheduler.Classes.EventClass = EventManager.GetEvent(vData.Phrase_ID)

                            ' A failed name read is ignored, leaving the previous mLastEventName
                            ' in place.
                            Try
                                mLastEventName = loEv.Name
                            Catch
                            End Try
                        Else
                            mLastDeviceVR = mLastVRPhrase
                        End If
                    End If
                    ' These saved values are what the next call uses once mDoIt is True.
                    mLastCommand = b
                    mLastCommandID = vData.Phrase_ID
                    mDoIt = True
                    ' "CONFIRM" also stops the DupeQueue release below, so queued duplicates wait
                    ' until the confirmation finishes.
                    e = "CONFIRM"
                    ' Listening restarts on the same host so the yes/no reply is captured.
                    gSpeech.StartListening(vData.Host)
                Else
                    fDEBUG_VR("Recognize_Microphone: Executing Command!")
                    ' No confirmation needed: IDs of 90000 and above are handled by range, lower
                    ' IDs are queued as events.
                    If vData.Phrase_ID >= 90000 Then
                        If vData.Phrase_ID >= 91000 And vData.Phrase_ID <= 91003 Then 'Reminder
                            fDEBUG_VR("Recognize_Microphone: Executing: Reminder")
                            gSpeech.speakdev(100, mLastVRPhrase, 1, vData.Host, 1, 1)
                            ' The raw phrase is spoken back before the reminder is scheduled.
                            VR_Utilities.VoiceCommandReminder(b, vData.Phrase_ID, mLastVRPhrase, vData.Host)
                        ElseIf vData.Phrase_ID >= 92001 And vData.Phrase_ID <= 92005 Then 'Complex Event 1-5
                            fDEBUG_VR("Recognize_Microphone: Executing: Complex Event")
                            gSpeech.speakdev(100, mLastVRPhrase, 1, vData.Host, 1, 1)
                            VR_Utilities.VoiceCommandEventComplex(b, vData.Phrase_ID, mLastVRPhrase, vData.Host, 0)
                        ElseIf vData.Phrase_ID >= 93011 And vData.Phrase_ID <= 93012 Then 'Cancel Event 1-2
                            fDEBUG_VR("Recognize_Microphone: Executing: Cancel Event")
                            gSpeech.speakdev(100, mLastVRPhrase, 1, vData.Host, 1, 1)
                            VR_Utilities.VoiceCommandEventCancel(b, vData.Phrase_ID, mLastVRPhrase, "")
                        Else
                            fDEBUG_VR("Recognize_Microphone: Executing: Device")
                            g = VR_Utilities.VoiceCommandDevice(b, vData.Phrase_ID, mLastVRPhrase, vData.Host)
                            ' The response type is read after VoiceCommandDevice sets it. On
                            ' success the standard template is spoken; otherwise the text the
                            ' device call returned is spoken.
                            If (gSpeech.ResponseObject.ResponseType <> eResponseType.DEVICE_TRIGGER_SUCCESS) Then
                                gSpeech.speakdev(100, g, 1, vData.Host, 1, 1)  'This should speak the associated controlled device command response
                            Else
                                gSpeech.speakdev(100, Replace(gDeviceVREx, "{phrase}", mLastVRPhrase), 1, vData.Host, 1, 1)
                            End If
                        End If
                    Else
                        fDEBUG_VR("Recognize_Microphone: Executing: Event")
                        'This is default event execution ('run event' and 'execute event' commands are complex events, 92001=92005)
                        Try
                            ' add it to the event queue
                            Dim TES As New Scheduler.Classes.clsEventTriggerEval_VOICEREC
                            TES.TimeVal = Now()
                            TES.Voice_CMD = mLastCommand
                            TES.Host = vData.Host
                            TES.Phrase = mLastVRPhrase
                            TES.RecID = vData.Phrase_ID
                            TES.VRFrom = Scheduler.Classes.clsEventTriggerEval_VOICEREC.enumFrom.VR_Speach
                            Trigger.TriggerEvalEnqueue(TES, False)
                        Catch ex As Exception
                        End Try
                    End If
                    If mIgnoreString = "" Then
                        e = "ATTENTION"
                    Else
                        e = "COMMAND"
                    End If
                End If
            End If

            ' After any outcome except "CONFIRM", one held duplicate is moved back to
            ' RecognitionQueue, so duplicates run one per completed command.
            If e <> "CONFIRM" Then  'If dequeueing another command after the current voice command was successfully performed, de-queue the next command and restart recognize_microphone sub based on this dequeued command.
                If DupeQueue IsNot Nothing AndAlso DupeQueue.Count > 0 Then
                    Dim ri_dq As RecognitionInfo = Nothing
                    ' Nothing entries are discarded until a real entry is found or the queue is
                    ' empty.
                    Do
                        ri_dq = DupeQueue.Dequeue
                    Loop While ri_dq Is Nothing And DupeQueue.Count > 0
                    If ri_dq IsNot Nothing Then
                        ' "ATTENTION" becomes "COMMAND" so the client stays in command mode for
                        ' the queued entry.
                        If e = "ATTENTION" Then e = "COMMAND"
                        RecognitionQueue.Enqueue(ri_dq)
                        MREV_Rec.Set()
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any exception in the main body is logged, and e keeps whatever value it had reached.
            WriteMon("Warning", "In recognize: " & ex.ToString, "", 0, "HomeSeer", 0, True, 0, 0)
            fDEBUG_VR("Recognize_Microphone: EXCEPTION: " & ex.Message)
        End Try
        fDEBUG_VR("Recognize_Microphone: Exiting, setting speaker app VR state to: " & e)

        ' The resulting state, possibly empty, is pushed to the speech client for this host.
        gSpeech.REMSpeech.SetVRState(e, vData.Host)

        Return e
    End Function

End Class

End Namespace
