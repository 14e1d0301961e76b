Imports System.IO
Imports Scheduler

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits Scheduler.PageBuilderAndMenu.clsPageBuilder
    ''' <summary>
    ''' Handles one post from the event editor pages. The query string is decoded into parts, an
    ''' action name is chosen, and exactly one Case below changes the event, its trigger or
    ''' condition lists, its conditional action groups, or a group's global lists. Cases answer the
    ''' page only through pageCommands entries (REFRESH, newpage, popwarningmessage) and through
    ''' calls to UpdateActionDIV or UpdateTriggerDIV. Any case that sets result2 leads to one
    ''' SaveSingleEvent request for evRef at the end. Cases that leave early with Exit Sub skip that
    ''' request unless they queue it themselves.
    ''' </summary>
    Private Sub EventPost(ByRef state As Scheduler.StateObject, ByVal querystring As String)
        Dim parts As Collections.Specialized.NameValueCollection = Nothing
        ' ParseQueryString URL-decodes keys and values. A key sent twice comes back as one value
        ' joined with a comma, so a checkbox posted twice reads "on,on" and fails every "on" test
        ' below. A segment with no "=" is stored under a Nothing key, and the key loops in this
        ' method skip it.
        parts = System.Web.HttpUtility.ParseQueryString(querystring)
        Dim action As String = parts("action")
        Dim evRef As Integer
        Dim valString As String
        Try
            ' Convert.ToInt32 returns 0 for a missing "ref" key and throws for text such as "abc".
            ' The empty Catch leaves evRef at 0 in that case, so every case below then works on
            ' reference 0.
            evRef = Convert.ToInt32(parts("ref"))
        Catch ex As Exception

        End Try

        Dim name As String
        Dim result2 As Boolean = False
        ' Set only by the scan that infers the action from control names. The
        ' select_plugin_trigger and select_plugin_action cases read it only when hs3post is True,
        ' and that can only happen when the post carried no "action" key. An explicitly posted
        ' action of the same name therefore never touches it.
        Dim controlInfo As Scheduler.eventsPageBuilder.EventWebControlInfo

        'check for variables sent via hs3/post AND jui.js type input here, fix up an action value accordingly.
        Dim hs3post As Boolean = False
        ' A post with no "action" key is searched for an "hs3post" key whose trimmed value is
        ' exactly "true", and the match is case-sensitive. Only when that key is found are the
        ' posted control names inspected to pick an action. Otherwise action stays Nothing, no
        ' Case matches, and only the result2 check at the end runs.
        If (action Is Nothing) Then
            For i = 0 To parts.Count - 1
                name = parts.GetKey(i)
                valString = parts(name).Trim
                If StringIsNullOrEmpty(name) Then Continue For
                If name = "hs3post" Then
                    If valString = "true" Then hs3post = True
                End If
            Next
            If hs3post = True Then
                ' Second pass over the same keys. The "id" key is skipped, and each other key is
                ' decoded by Util_Get_Control_Info. The first decoded key whose Name_or_ID is
                ' "Trig" selects the plugin-trigger case, and one with "Act" selects the
                ' plugin-action case. The scan stops there, so controlInfo keeps that key's
                ' decoded event ref, group ID and index for the case to use. If no key matches,
                ' action stays Nothing and nothing below runs.
                For i = 0 To parts.Count - 1
                    name = parts.GetKey(i)
                    valString = parts(name).Trim
                    If StringIsNullOrEmpty(name) Then Continue For
                    If name = "hs3post" Then
                        If valString = "true" Then hs3post = True
                    End If
                    If name.Trim = "id" Then Continue For
                    controlInfo = Scheduler.eventsPageBuilder.Util_Get_Control_Info(name.Trim)
                    If controlInfo.Decoded Then
                        If controlInfo.Name_or_ID = "Trig" Then
                            action = "select_plugin_trigger"
                            Exit For
                        ElseIf controlInfo.Name_or_ID = "Act" Then
                            action = "select_plugin_action"
                            Exit For
                        End If
                    End If
                Next
            End If

        End If

        ' Conventions shared by the cases: grpact or grpcond True means evRef is read as a group
        ' reference, and the group's GlobalActions or GlobalConditions list is used. Otherwise
        ' evRef is an event, and "groupindex" picks a conditional action group or a trigger group.
        ' Flags are read with Convert.ToBoolean, which accepts "true" or "false" in any letter
        ' case and gives False for a missing key. Any other text throws, the empty Catch swallows
        ' it, and the flag stays False.
        Select Case action
            ' copy_event: CopyEventClass fills a new EventClass from the source event before
            ' AddEvent registers it, and the redirect reads newevent.evRef only after AddEvent has
            ' run.
            Case "copy_event"
                Try
                    Dim theEvent = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                    Dim newevent As New Classes.EventClass
                    CopyEventClass(newevent, theEvent)
                    Scheduler.Global_Vars2.EventManager.AddEvent(newevent, True)
                    ' The redirect opens the copy's name editor and carries source=event and
                    ' sourceref with the original event's ref. cancel_edit_name_from_copy reads
                    ' those same two keys, so it can delete the copy and return to the original.
                    pageCommands.Add("newpage", "events.html?ref=" & newevent.evRef.ToString & "&subpage=event.html&editname_from_copy=true&source=event&sourceref=" & theEvent.evRef.ToString)
                Catch ex As Exception
                    ' Any exception from the lookup, the copy or AddEvent ends here. The user gets
                    ' one generic warning and no redirect.
                    pageCommands.Add("popwarningmessage", "Error copying event, reselect the event and try again.")
                End Try
            ' delete_event: The looked-up event is not used afterwards. RemoveEvent does the
            ' deletion, and a failure is ignored because the redirect to the event list below runs
            ' either way.
            Case "delete_event"
                Try
                    Dim theEvent = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                    Scheduler.Global_Vars2.EventManager.RemoveEvent(evRef)
                Catch ex As Exception

                End Try
                pageCommands.Add("newpage", "events.html")

            ' Nothing on the event is changed and no save is queued. Only a page refresh is
            ' requested.
            Case "cancel_options"
                Try
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception

                End Try

            ' save_options: applies the options form to the event's misc flags and its retrigger
            ' delay. Nothing is done when the event is not found, and the refresh below is still
            ' queued.
            Case "save_options"
                Try
                    Dim e As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)

                    If Not e Is Nothing Then


                        ' Every flag in this block follows the same rule. A missing or empty key
                        ' clears the flag, exactly "on" sets it, and any other non-empty text
                        ' leaves it as it was. Unchecked HTML checkboxes are not posted at all,
                        ' which is why an absent key means clear.
                        If StringIsNullOrEmpty(parts("advanced")) Then
                            e.Misc_Clear(Classes.evMISC.Advanced)
                        Else
                            If parts("advanced") = "on" Then e.Misc_Set(Classes.evMISC.Advanced)
                        End If

                        If StringIsNullOrEmpty(parts("no_log")) Then
                            e.Misc_Clear(Classes.evMISC.NoLog)
                        Else
                            If parts("no_log") = "on" Then e.Misc_Set(Classes.evMISC.NoLog)
                        End If

                        If StringIsNullOrEmpty(parts("voice_command")) Then
                            e.Misc_Clear(Classes.evMISC.VoiceCmd)
                        Else
                            If parts("voice_command") = "on" Then e.Misc_Set(Classes.evMISC.VoiceCmd)
                        End If
                        If StringIsNullOrEmpty(parts("cloud_amazon")) Then
                            e.Misc_Clear(Classes.evMISC.Cloud_Amazon)
                        Else
                            If parts("cloud_amazon") = "on" Then e.Misc_Set(Classes.evMISC.Cloud_Amazon)
                        End If

                        If StringIsNullOrEmpty(parts("cloud_google")) Then
                            e.Misc_Clear(Classes.evMISC.Cloud_Google)
                        Else
                            If parts("cloud_google") = "on" Then e.Misc_Set(Classes.evMISC.Cloud_Google)
                        End If

                        If StringIsNullOrEmpty(parts("delete_after_run")) Then
                            e.Misc_Clear(Classes.evMISC.KillTimer)
                        Else
                            If parts("delete_after_run") = "on" Then e.Misc_Set(Classes.evMISC.KillTimer)
                        End If

                        If StringIsNullOrEmpty(parts("powerfail")) Then
                            e.Misc_Clear(Classes.evMISC.PowerFail)
                        Else
                            If parts("powerfail") = "on" Then e.Misc_Set(Classes.evMISC.PowerFail)
                        End If

                        If StringIsNullOrEmpty(parts("security")) Then
                            e.Misc_Clear(Classes.evMISC.Security)
                        Else
                            If parts("security") = "on" Then e.Misc_Set(Classes.evMISC.Security)
                        End If

                        If StringIsNullOrEmpty(parts("priority_event")) Then
                            e.Misc_Clear(Classes.evMISC.PriorityEvent)
                        Else
                            If parts("priority_event") = "on" Then e.Misc_Set(Classes.evMISC.PriorityEvent)
                        End If

                        ' TrimStart("-") removes leading minus signs, so a negative entry counts
                        ' as positive, for example "-5" becomes "5". A missing field gives Nothing
                        ' and TrimStart then throws. By that point the flags above are already
                        ' changed on the in-memory event, but result2 stays False and the warning
                        ' is shown.
                        Dim rerun_days = parts("rerun_days").TrimStart("-")
                        Dim rerun_hours = parts("rerun_hours").TrimStart("-")
                        Dim rerun_minutes = parts("rerun_minutes").TrimStart("-")
                        Dim rerun_seconds = parts("rerun_seconds").TrimStart("-")

                        ' The TimeSpan constructor takes days, hours, minutes and seconds, and the
                        ' strings are converted to Integer implicitly. Text that is not a whole
                        ' number throws into the warning below. Example: "1", "2", "3", "4" gives
                        ' 1.02:03:04. Values past their normal range carry over, so 90 minutes
                        ' becomes 1:30.
                        Dim newSpanRerun As New TimeSpan(rerun_days, rerun_hours, rerun_minutes, rerun_seconds)
                        ' Stored as whole seconds. The example gives 86400 + 7200 + 180 + 4 =
                        ' 93784. A span longer than Integer.MaxValue seconds makes Convert.ToInt32
                        ' throw, and the user sees the warning.
                        e.Retrigger_Delay = Convert.ToInt32(newSpanRerun.TotalSeconds())

                        result2 = True
                    End If
                Catch ex As Exception
                    pageCommands.Add("popwarningmessage", "Error saving options, check input.")
                End Try
                ' Queued whether or not the options were applied, so the page always re-reads the
                ' event's current state.
                pageCommands.Add("REFRESH", "TRUE")

            ' enable_event and disable_event differ only in clearing or setting the event's
            ' Disabled flag. Any exception is swallowed silently, with no refresh and no save.
            Case "enable_event"
                Try
                    Dim theEvent = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                    theEvent.Misc_Clear(Classes.evMISC.Disabled)
                    result2 = True
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception

                End Try

            Case "disable_event"
                Try
                    Dim theEvent = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                    theEvent.Misc_Set(Classes.evMISC.Disabled)
                    result2 = True
                    pageCommands.Add("REFRESH", "TRUE")
                Catch ex As Exception

                End Try

            ' action_playaudio_set_file: completes an upload for a play-audio action. "qqfile" is
            ' the name the file gets under the Media folder, "PlayFileUpload_Temp_File" is the
            ' path of the already uploaded temporary file, and "index" picks the action in the
            ' list found below.
            Case "action_playaudio_set_file"
                Try
                    Dim mediafile As String = parts("qqfile")
                    Dim temp_file As String = parts("PlayFileUpload_Temp_File")
                    Dim actionIndex As Integer = Convert.ToInt32(parts("index"))
                    Dim grpact As Boolean = False
                    Dim tmp As Classes.EvACT_PLAYAUDIOFILE


                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try

                    ' The same lookup is repeated in many cases below. Group actions come from
                    ' GetEvGroup(evRef).GlobalActions and ignore "groupindex", while event actions
                    ' use ConditionalActions(groupindex). Assigning the result to a typed variable
                    ' converts it implicitly, so an action of another type throws and ends in the
                    ' outer Catch without any message.
                    If (grpact) Then
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(actionIndex)
                    Else
                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(actionIndex)
                    End If

                    ' Nothing happens, and no refresh is queued, unless the action was found and a
                    ' file name was posted.
                    If Not tmp Is Nothing AndAlso Not StringIsNullOrEmpty(mediafile) Then

                        'put the file in the audio folder
                        Try
                            Dim filename As String = temp_file
                            Dim destPath As String = FixPath(Scheduler.Global_Vars2.gExePath & "\Media\" & mediafile)
                            ' Both paths go through IsPathInsideFolder. The destination must
                            ' resolve to a path inside the application's Media folder, and the
                            ' source must resolve inside its temp folder. A name such as
                            ' "..\x.wav" resolves outside Media, so the check fails and throws an
                            ' exception whose message the Catch below shows.
                            If Not IsPathInsideFolder(FixPath(Scheduler.Global_Vars2.gExePath & "\Media"), destPath) OrElse Not IsPathInsideFolder(FixPath(Scheduler.Global_Vars2.gExePath & "\temp"), filename) Then
                                Throw New ArgumentException("Invalid file name.")
                            End If
                            ' File.Copy is called without overwrite, so a file already present
                            ' under that name throws IOException. The warning shows that message,
                            ' and file_to_play keeps its old value because the assignment below is
                            ' skipped.
                            System.IO.File.Copy(filename, destPath)
                            ' Stored relative to the application folder ("Media\" plus the name),
                            ' not as the full destination path used for the copy.
                            tmp.file_to_play = FixPath("Media\" & mediafile)
                        Catch ex As Exception
                            pageCommands.Add("popwarningmessage", "Error uploading file:  " & ex.Message)
                        End Try
                        ' This case does not set result2, so the SaveSingleEvent request at the
                        ' end is not queued by it.
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Catch ex As Exception

                End Try

            ' select_timer_action: sets the timer name and the timer action type on a timer
            ' action. The change is applied only when the action was found and "timer_name" is not
            ' empty.
            Case "select_timer_action"
                Try
                    Dim actionIndex As Integer = Convert.ToInt32(parts("index"))
                    Dim grpact As Boolean = False
                    Dim tmp As Classes.EvACT_TIMER

                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try

                    If (grpact) Then
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(actionIndex)
                    Else
                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(actionIndex)
                    End If
                    Dim newTimerActionType As String = parts("timer_action")
                    Dim newTimerName As String = parts("timer_name")
                    If Not tmp Is Nothing AndAlso Not StringIsNullOrEmpty(newTimerName) Then

                        tmp.TimerName = newTimerName
                        ' Converting a String to the enum with CType parses a number such as "2".
                        ' Non-numeric text throws, and the outer Catch queues a refresh instead of
                        ' the redraw.
                        tmp.TimerAction = CType(newTimerActionType, Classes.EvACT_TIMER.TIMER_ACTION_TYPE)

                        ' Only the action section is redrawn. result2 is not set, so no save is
                        ' queued by this case.
                        UpdateActionDIV(state, evRef, grpact)
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' select_counter_action: same flow as select_timer_action, applied to counter actions.
            ' "counter_name" must be non-empty, and "counter_action" is converted to the counter
            ' action enum the same way.
            Case "select_counter_action"
                Try
                    Dim actionIndex As Integer = Convert.ToInt32(parts("index"))
                    Dim grpact As Boolean = False
                    Dim tmp As Classes.EvACT_COUNTER

                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try

                    If (grpact) Then
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(actionIndex)
                    Else
                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(actionIndex)
                    End If
                    Dim newCounterActionType As String = parts("counter_action")
                    Dim newCounterName As String = parts("counter_name")
                    If Not tmp Is Nothing AndAlso Not StringIsNullOrEmpty(newCounterName) Then

                        tmp.CounterName = newCounterName
                        tmp.CounterAction = CType(newCounterActionType, Classes.EvACT_COUNTER.COUNTER_ACTION_TYPE)

                        UpdateActionDIV(state, evRef, grpact)
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' trigger_value_change_specific: GetTrigger takes the trigger index, group index and
            ' both flags, so one call covers event triggers, group conditions and action
            ' conditions. "checked" becomes a forced flag: exactly "true" sets it, any other
            ' non-empty text clears it, and a missing key changes nothing and skips the redraw.
            Case "trigger_value_change_specific"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))
                    Dim grpcond As Boolean = False
                    Dim actcond As Boolean = False
                    Try
                        grpcond = Convert.ToBoolean(parts("grpcond"))
                    Catch ex As Exception

                    End Try
                    Try
                        actcond = Convert.ToBoolean(parts("actcond"))
                    Catch ex As Exception

                    End Try
                    Dim tmp As Classes.EvTrig_DEVICE_VALUE = Scheduler.Global_Vars2.EventManager.GetTrigger(evRef, index, groupindex, grpcond, actcond)
                    If Not tmp Is Nothing Then
                        valString = parts("checked")
                        If Not StringIsNullOrEmpty(valString) Then
                            Dim boolVal As Boolean
                            If valString = "true" Then boolVal = True Else boolVal = False
                            tmp.SetSpecificUserForced(boolVal)
                            ' actcond decides which section is redrawn. grpcond is passed on so
                            ' that the redraw targets the group's lists when the trigger came from
                            ' them. This pattern repeats in every trigger case below.
                            If actcond = True Then
                                UpdateActionDIV(state, evRef, grpcond)
                            Else
                                UpdateTriggerDIV(state, evRef, grpcond)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' select_trigger_specific_value and select_trigger_value below run the same steps. The
            ' raw "value" goes to ProcessPostDeviceValue, then the owning section is redrawn.
            ' Neither case sets result2.
            Case "select_trigger_specific_value"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))
                    Dim grpcond As Boolean = False
                    Dim actcond As Boolean = False
                    Try
                        grpcond = Convert.ToBoolean(parts("grpcond"))
                    Catch ex As Exception

                    End Try
                    Try
                        actcond = Convert.ToBoolean(parts("actcond"))
                    Catch ex As Exception

                    End Try

                    Dim tmp As Classes.EvTrig_DEVICE_VALUE = Scheduler.Global_Vars2.EventManager.GetTrigger(evRef, index, groupindex, grpcond, actcond)

                    If Not tmp Is Nothing Then
                        tmp.ProcessPostDeviceValue(parts("value"))

                        If actcond = True Then
                            UpdateActionDIV(state, evRef, grpcond)
                        Else
                            UpdateTriggerDIV(state, evRef, grpcond)
                        End If
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            Case "select_trigger_value"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))
                    Dim grpcond As Boolean = False
                    Dim actcond As Boolean = False

                    Try
                        grpcond = Convert.ToBoolean(parts("grpcond"))
                    Catch ex As Exception

                    End Try

                    Try
                        actcond = Convert.ToBoolean(parts("actcond"))
                    Catch ex As Exception

                    End Try


                    Dim tmp As Classes.EvTrig_DEVICE_VALUE = Scheduler.Global_Vars2.EventManager.GetTrigger(evRef, index, groupindex, grpcond, actcond)
                    If Not tmp Is Nothing Then
                        tmp.ProcessPostDeviceValue(parts("value"))

                        If actcond = True Then
                            UpdateActionDIV(state, evRef, grpcond)
                        Else
                            UpdateTriggerDIV(state, evRef, grpcond)
                        End If
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try


            ' trigger_select_day: a day checkbox change on a date/day trigger is rewritten into
            ' the field syntax that the trigger's ProcessPostUI reads.
            Case "trigger_select_day"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))
                    Dim grpcond As Boolean = False
                    Dim actcond As Boolean = False

                    Try
                        grpcond = Convert.ToBoolean(parts("grpcond"))
                    Catch ex As Exception

                    End Try

                    Try
                        actcond = Convert.ToBoolean(parts("actcond"))
                    Catch ex As Exception

                    End Try

                    Dim tmp As Classes.EvTrig_DATE_DAY = Scheduler.Global_Vars2.EventManager.GetTrigger(evRef, index, groupindex, grpcond, actcond)

                    Dim dayString As String = parts("day")
                    Dim checkedString As String = parts("checked")
                    Dim myPart2 As String
                    If Not tmp Is Nothing Then

                        ' An empty or missing "day" does nothing at all, not even a redraw.
                        If StringIsNullOrEmpty(parts("day")) Then

                        Else
                            ' Example: day "X", groupindex 1, index 2 and checked "true" give
                            ' "X_12_G1_T2=true". The "_12_G" and "_T" pieces are fixed text around
                            ' the group and trigger index.
                            myPart2 = "_12_G" & groupindex.ToString & "_T" & index.ToString
                            Dim full As String = dayString & myPart2 & "=" & checkedString

                            tmp.ProcessPostUI(full, index)

                            If actcond = True Then
                                UpdateActionDIV(state, evRef, grpcond)
                            Else
                                UpdateTriggerDIV(state, evRef, grpcond)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' trigger_add_date: adds one date to a date/day trigger's list. An empty or missing
            ' "date" leaves the list and the page as they are.
            Case "trigger_add_date"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))
                    Dim grpcond As Boolean = False
                    Dim actcond As Boolean = False

                    Try
                        grpcond = Convert.ToBoolean(parts("grpcond"))
                    Catch ex As Exception

                    End Try

                    Try
                        actcond = Convert.ToBoolean(parts("actcond"))
                    Catch ex As Exception

                    End Try

                    Dim tmp As Classes.EvTrig_DATE_DAY = Scheduler.Global_Vars2.EventManager.GetTrigger(evRef, index, groupindex, grpcond, actcond)

                    If Not tmp Is Nothing Then
                        If Not StringIsNullOrEmpty(parts("date")) Then

                            ' Convert.ToDateTime parses with the server's current culture. Text it
                            ' cannot read throws, the Catch queues a refresh, and the list is
                            ' unchanged.
                            tmp.AddDateToList(Convert.ToDateTime(parts("date")))

                            If actcond = True Then
                                UpdateActionDIV(state, evRef, grpcond)
                            Else
                                UpdateTriggerDIV(state, evRef, grpcond)
                            End If
                        End If
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' trigger_delete_date: counterpart of trigger_add_date. The posted text goes to
            ' DeleteDateFromList as is, without being converted to a date.
            Case "trigger_delete_date"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))
                    Dim grpcond As Boolean = False
                    Dim actcond As Boolean = False

                    Try
                        grpcond = Convert.ToBoolean(parts("grpcond"))
                    Catch ex As Exception

                    End Try

                    Try
                        actcond = Convert.ToBoolean(parts("actcond"))
                    Catch ex As Exception

                    End Try

                    Dim tmp As Classes.EvTrig_DATE_DAY = Scheduler.Global_Vars2.EventManager.GetTrigger(evRef, index, groupindex, grpcond, actcond)

                    If Not tmp Is Nothing Then
                        If Not StringIsNullOrEmpty(parts("date")) Then

                            tmp.DeleteDateFromList(parts("date"))

                            If actcond = True Then
                                UpdateActionDIV(state, evRef, grpcond)
                            Else
                                UpdateTriggerDIV(state, evRef, grpcond)
                            End If
                        End If
                    End If

                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' select_device_control: sets the chosen control value for one device inside a device
            ' action. Devices in the action are keyed by "K" plus the reference, so dvref 57
            ' becomes "K57". A device that is not in the list is skipped, but the section is still
            ' redrawn and a save is still queued.
            Case "select_device_control"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim hsref As Integer = Convert.ToInt32(parts("dvref"))
                    Dim grpact As Boolean = False
                    Dim tmp As Classes.EvACT_DEVICE

                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try

                    If (grpact) Then
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(index)
                    Else
                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(index)
                    End If

                    If Not tmp Is Nothing Then
                        Dim value As String = parts("value")
                        If tmp.devices.Contains("K" & hsref.ToString) Then
                            Dim d As Classes.EvACT_DEVICE.clsDevAction = CType(tmp.devices.Item("K" & hsref.ToString), Classes.EvACT_DEVICE.clsDevAction)
                            d.ControlValue = value
                            ' Called after ControlValue is assigned, so the label is derived from
                            ' the new value.
                            d.SetControlLabelFromControlValue()
                        End If

                        UpdateActionDIV(state, evRef, grpact)
                        result2 = True
                    End If
                Catch ex As Exception

                End Try

            ' delete_device_from_action: removes one device, keyed "K" plus dvref, from a device
            ' action. The redraw happens only when the key was present.
            Case "delete_device_from_action"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim hsref As Integer = Convert.ToInt32(parts("dvref"))
                    Dim grpact As Boolean = False
                    Dim tmp As Classes.EvACT_DEVICE

                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try

                    If (grpact) Then
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(index)
                    Else
                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(index)
                    End If

                    If Not tmp Is Nothing Then
                        If tmp.devices.Contains("K" & hsref.ToString) Then
                            tmp.devices.Remove("K" & hsref.ToString)
                            UpdateActionDIV(state, evRef, grpact)
                        End If
                    End If
                    ' Set outside the Contains test, so a save is queued even when the device was
                    ' not in the list.
                    result2 = True
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' delete_delayed_device_ref: removes one device reference from a remove-delayed-device
            ' action by calling selected_devices.Remove with the numeric dvref. "dvref" is read
            ' only after the action is found.
            Case "delete_delayed_device_ref"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim grpact As Boolean = False
                    Dim tmp As Classes.EvACT_REM_DEL_DEVICE

                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try

                    If (grpact) Then
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(index)
                    Else
                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(index)
                    End If

                    If Not tmp Is Nothing Then
                        Dim hsref As Integer = Convert.ToInt32(parts("dvref"))
                        tmp.selected_devices.Remove(hsref)
                        UpdateActionDIV(state, evRef, grpact)
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' select_remove_delayed_device_action: adds a device to a remove-delayed-device action
            ' through ProcessPostUI rather than a direct list call. The device must be returned by
            ' GetDeviceByRef; otherwise nothing changes and nothing is redrawn.
            Case "select_remove_delayed_device_action"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim grpact As Boolean = False
                    Dim tmp As Classes.EvACT_REM_DEL_DEVICE

                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try

                    If (grpact) Then
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(index)
                    Else
                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(index)
                    End If

                    If Not tmp Is Nothing Then
                        Dim hsref As Integer = Convert.ToInt32(parts("value"))
                        Dim d As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(hsref)
                        If Not d Is Nothing Then
                            ' A synthetic form field built for ProcessPostUI. Example: index 3 and
                            ' value 57 give "ActionDeviceList_12_A3_xxx1_dvRef57=57".
                            Dim controlString As String = "ActionDeviceList_12_A" & index.ToString & "_xxx1_dvRef" & hsref.ToString & "=" & hsref.ToString
                            tmp.ProcessPostUI(controlString, index)
                            UpdateActionDIV(state, evRef, grpact)
                        End If
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' select_device_action: adds a device, by the reference in "value", to a device action
            ' when GetDeviceByRef finds it.
            Case "select_device_action"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim device_index As Integer = Convert.ToInt32(parts("device_index"))
                    Dim grpact As Boolean = False
                    Dim tmp As Classes.EvACT_DEVICE

                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try

                    If (grpact) Then
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(index)
                    Else
                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(index)
                    End If

                    If Not tmp Is Nothing Then
                        Dim hsref As Integer = Convert.ToInt32(parts("value"))
                        Dim d As Classes.DeviceClass = Scheduler.Global_Utils.GetDeviceByRef(hsref)

                        If Not d Is Nothing Then
                            Dim triggerDevice As New Classes.EvACT_DEVICE.clsDevAction
                            triggerDevice.dvRef = hsref
                            ' A "device_index" of -1 appends with DVAdd, and any other number goes
                            ' to DVInsert as the position. A missing key converts to 0 and so also
                            ' goes to DVInsert.
                            If device_index = -1 Then

                                tmp.DVAdd(triggerDevice)
                            Else
                                tmp.DVInsert(device_index, triggerDevice)
                            End If
                        End If
                    End If
                    ' Runs even when the action or the device was not found. No save is queued by
                    ' this case.
                    UpdateActionDIV(state, evRef, grpact)
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' select_device: hands the raw "value" to the device-value trigger's
            ' ProcessPostSelectDevice, then redraws the section the trigger belongs to. No save is
            ' queued.
            Case "select_device"

                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))
                    Dim grpcond As Boolean = False
                    Dim actcond As Boolean = False

                    Try
                        grpcond = Convert.ToBoolean(parts("grpcond"))
                    Catch ex As Exception

                    End Try

                    Try
                        actcond = Convert.ToBoolean(parts("actcond"))
                    Catch ex As Exception

                    End Try

                    Dim tmp As Classes.EvTrig_DEVICE_VALUE = Scheduler.Global_Vars2.EventManager.GetTrigger(evRef, index, groupindex, grpcond, actcond)

                    If Not tmp Is Nothing Then
                        tmp.ProcessPostSelectDevice(parts("value"))

                        If actcond = True Then
                            UpdateActionDIV(state, evRef, grpcond)
                        Else
                            UpdateTriggerDIV(state, evRef, grpcond)
                        End If
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' script_immediate_change: switches a script action between a script file and an
            ' immediate command. The immediate form is marked by a leading "&" on mvarScript.
            Case "script_immediate_change"

                Try
                    Dim actionIndex As Integer = Convert.ToInt32(parts("index"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try
                    Dim tmp As Classes.EvACT_SCRIPT
                    If grpact Then
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(actionIndex)
                    Else
                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(actionIndex)
                    End If

                    If Not tmp Is Nothing Then
                        Dim s As String = parts("checked")
                        Dim boolVal As Boolean

                        If Not StringIsNullOrEmpty(s) Then
                            If s = "true" Then boolVal = True Else boolVal = False
                            If boolVal = True Then
                                ' Checking "true" adds the "&" only once. "foo" becomes "&foo", an
                                ' empty script or "-1" becomes "&some_command", and a value
                                ' already starting with "&" is kept. Method and parameters are
                                ' cleared whenever the box is checked.
                                If Not tmp.mvarScript.StartsWith("&") Then
                                    If tmp.mvarScript = "" Or tmp.mvarScript = "-1" Then tmp.mvarScript = "some_command"
                                    tmp.mvarScript = "&" & tmp.mvarScript
                                End If
                                tmp.mvarParams = ""
                                tmp.mvarMethod = ""
                            Else
                                ' Unchecking clears the script only when it held an immediate
                                ' command, so a script file name is kept. Any "checked" value
                                ' other than "true" counts as unchecked, and a missing key changes
                                ' nothing.
                                If tmp.mvarScript.StartsWith("&") Then
                                    tmp.mvarScript = ""
                                End If
                            End If
                            UpdateActionDIV(state, evRef, grpact)
                        End If
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try
            ' edit_notes: a missing "event_note" key leaves the note alone and shows the warning.
            ' A key with an empty value is an empty string rather than Nothing, so it is accepted
            ' and clears the note.
            Case "edit_notes"
                Try
                    Dim notes As String = parts("event_note")
                    If Not notes Is Nothing Then
                        Dim e As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                        If Not e Is Nothing Then
                            e.UserNote = notes
                            result2 = True
                            pageCommands.Add("REFRESH", "TRUE")
                        End If
                    End If

                    If Not result2 Then
                        pageCommands.Add("popwarningmessage", "Error saving note, reselect the event and try again.")
                    End If
                Catch ex As Exception

                End Try

            ' edit_name: applies the rename form in a fixed order: optional group move, then voice
            ' command, then the new name. Because of this order, the group and voice changes are
            ' already made when the name check below leaves early.
            Case "edit_name"
                Try
                    Dim theEvent As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                    If Not StringIsNullOrEmpty(parts("group_reassign")) Then
                        Dim reassign_group As String = parts("group_reassign")
                        If Not theEvent Is Nothing Then
                            ' The current group name is trimmed but the posted name is not, so a
                            ' posted name with extra spaces does not compare equal and goes on to
                            ' the lookup and move below.
                            Dim currentGroup As String = theEvent.EvGroup.Group.Trim
                            If currentGroup = reassign_group Then

                            Else

                                Dim oldGroupRef As Integer = theEvent.EvGroup.Ref

                                Dim g3 As Classes.EventGroup = Nothing
                                ' Looks the group up by name. An exception here is treated the
                                ' same as no group being found.
                                Try

                                    'Check to see if the group exists, if so get it.
                                    g3 = Scheduler.Global_Vars2.EventManager.GetEvGroup(reassign_group)
                                Catch ex As Exception
                                    g3 = Nothing
                                End Try

                                ' For an existing group, the event is pointed at its Ref, and
                                ' EvGroupChangeCheck receives the old name captured in
                                ' currentGroup before the change.
                                If Not g3 Is Nothing Then
                                    theEvent.SetEvGroup = g3.Ref

                                    Scheduler.Global_Vars2.EventManager.EvGroupChangeCheck(theEvent, currentGroup)
                                Else
                                    ' A missing group is created from the trimmed name. AddGroup
                                    ' is called before g3.Ref is read and assigned to the event.
                                    g3 = New Classes.EventGroup
                                    g3.Group = parts("group_reassign").Trim

                                    Scheduler.Global_Vars2.EventManager.AddGroup(g3)

                                    theEvent.SetEvGroup = g3.Ref

                                    If Not Scheduler.Global_Vars2.EventManager Is Nothing Then
                                        Scheduler.Global_Vars2.EventManager.EvGroupChangeCheck(theEvent, currentGroup)
                                    End If
                                End If

                            End If

                        End If
                    End If

                    If Not theEvent Is Nothing Then
                        ' Assigned on every edit_name post, so a form without "voice_command" sets
                        ' it to Nothing.
                        theEvent.VoiceCommand = parts("voice_command")
                    End If

                    Dim event_uid_new As String = parts("neweventname")
                    If Not theEvent Is Nothing Then
                        ' An unchanged name skips both the uniqueness check and the rename.
                        If theEvent.Name = event_uid_new Then

                        Else
                            ' The name is already used by another event: the user is warned and
                            ' sent back to the name editor. The save is queued right here because
                            ' Exit Sub skips the one at the end, so the group and voice changes
                            ' made above are still kept.
                            If Not Scheduler.Global_Vars2.EventManager.GetEvent(event_uid_new) Is Nothing Then
                                pageCommands.Add("popwarningmessage", "Event name is in use, please choose a different name.")
                                pageCommands.Add("newpage", "events.html?ref=" & theEvent.evRef.ToString & "&subpage=event.html&editname=true")
                                Global_Vars2.HSDB.QueueEventSave(Classes.DBDoWhat.SaveSingleEvent, evRef)
                                Exit Sub
                            End If
                            ' RenameName receives evRef together with both the old and the new
                            ' name.
                            Scheduler.Global_Vars2.EventManager.RenameName(evRef, theEvent.Name, event_uid_new)
                        End If
                    End If
                    ' If theEvent is Nothing this line throws, and the Catch shows the generic
                    ' warning instead of redirecting.
                    pageCommands.Add("newpage", "events.html?ref=" & theEvent.evRef.ToString & "&subpage=event.html")

                Catch ex As Exception
                    pageCommands.Add("popwarningmessage", "Error saving event name or group, reselect the event and try again.")
                End Try
                ' Outside the Try, so a save is queued even after the warning path.
                result2 = True

            Case "cancel_edit_name"
                Try
                    Dim theEvent = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                    pageCommands.Add("newpage", "events.html?ref=" & theEvent.evRef.ToString & "&subpage=event.html")
                Catch ex As Exception

                End Try

            ' cancel_edit_name_from_copy: undoes copy_event by deleting the copy.
            Case "cancel_edit_name_from_copy"
                Try
                    ' The copy's group ref is read first, while the copy is still registered,
                    ' because the "events" return page needs it after RemoveEvent has run.
                    Dim grpRef As Integer = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).EvGroup.Ref
                    Dim source As String = parts("source")
                    Dim sourceref As String = parts("sourceref")
                    Scheduler.Global_Vars2.EventManager.RemoveEvent(evRef)
                    ' "event" returns to the original event's page through sourceref, and "events"
                    ' returns to the copy's group list. Any other source queues no page change.
                    Select Case source
                        Case "event"
                            pageCommands.Add("newpage", "events.html?ref=" & sourceref & "&subpage=event.html")
                        Case "events"
                            pageCommands.Add("newpage", "events.html?grpref=" & grpRef.ToString)
                    End Select


                Catch ex As Exception

                End Try
            ' select_and_or: moves a trigger between trigger groups, where each trigger is
            ' addressed by (index, group). "or if" puts the trigger into a new group of its own,
            ' while "and if" keeps it in, or moves it back into, an existing group.
            Case "select_and_or"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))
                    Dim grpcond As Boolean = False
                    Try
                        grpcond = Convert.ToBoolean(parts("grpcond"))
                    Catch ex As Exception
                    End Try

                    Dim newval As String = parts("value")

                    Select Case newval
                        ' "or if": the trigger is removed, given the group ID returned by
                        ' GetNextEmptyGroup, and re-added at position 0, so it starts a new group.
                        Case "or if"

                            Dim tmptrig As Classes.EvTrig_BASE = Nothing
                            ' For the first trigger of group 0, the move happens only when group 0
                            ' holds more than one trigger, and a lone first trigger stays put.
                            ' Example: group 0 holds A, B and C; A moves to the next empty group
                            ' and B and C remain in group 0.
                            If groupindex = 0 And index = 0 Then

                                If grpcond = True Then
                                    Dim tmpGroup As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef)

                                    'move the main trigger to the end of the section.
                                    If tmpGroup.GlobalConditions.CountInGroup(0) > 1 Then
                                        tmptrig = tmpGroup.GlobalConditions.GetOne(0, 0)
                                        If Not tmptrig Is Nothing Then
                                            tmpGroup.GlobalConditions.RemoveAt(0, 0)
                                            tmptrig.TriggerGroupID = tmpGroup.GlobalConditions.GetNextEmptyGroup()
                                            tmpGroup.GlobalConditions.Add(tmptrig, 0)
                                        End If
                                    End If
                                Else
                                    'move the main trigger to the end of the section.
                                    Dim theEvent As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)

                                    If theEvent.Triggers.CountInGroup(0) > 1 Then
                                        tmptrig = theEvent.Triggers.GetOne(0, 0)
                                        If Not tmptrig Is Nothing Then
                                            theEvent.Triggers.RemoveAt(0, 0)
                                            tmptrig.TriggerGroupID = theEvent.Triggers.GetNextEmptyGroup()
                                            theEvent.Triggers.Add(tmptrig, 0)
                                        End If
                                    End If
                                End If
                            ElseIf groupindex = 0 And index <> 0 Then

                                ' A later trigger of group 0 is moved out without any count check,
                                ' whether it belongs to the group's conditions or to the event's
                                ' triggers.
                                If grpcond = True Then
                                    Dim tmpGroup As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef)

                                    tmptrig = tmpGroup.GlobalConditions.GetOne(index, 0)
                                    If Not tmptrig Is Nothing Then
                                        tmpGroup.GlobalConditions.RemoveAt(index, 0)
                                        tmptrig.TriggerGroupID = tmpGroup.GlobalConditions.GetNextEmptyGroup()
                                        tmpGroup.GlobalConditions.Add(tmptrig, 0)
                                    End If
                                Else
                                    tmptrig = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).Triggers.GetOne(index, 0)
                                    If Not tmptrig Is Nothing Then
                                        Scheduler.Global_Vars2.EventManager.GetEvent(evRef).Triggers.RemoveAt(index, 0)
                                        tmptrig.TriggerGroupID = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).Triggers.GetNextEmptyGroup()
                                        Scheduler.Global_Vars2.EventManager.GetEvent(evRef).Triggers.Add(tmptrig, 0)
                                    End If
                                End If

                            ElseIf groupindex <> 0 And index = 0 Then
                            ElseIf groupindex <> 0 And index <> 0 Then

                                ' The first trigger of a non-zero group has no "or if" branch and
                                ' stays put. A later trigger of such a group is moved to a new
                                ' group in the same way as above.
                                If grpcond = True Then
                                    Dim tmpGroup As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef)
                                    If Not tmpGroup Is Nothing Then
                                        tmptrig = tmpGroup.GlobalConditions.GetOne(index, groupindex)
                                    Else
                                        tmptrig = Nothing
                                    End If
                                    If Not tmptrig Is Nothing Then
                                        tmpGroup.GlobalConditions.RemoveAt(index, groupindex)
                                        tmptrig.TriggerGroupID = tmpGroup.GlobalConditions.GetNextEmptyGroup()
                                        tmpGroup.GlobalConditions.Add(tmptrig, 0)
                                    End If
                                Else
                                    'move the main trigger to the end of the section.
                                    Dim theEvent As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                                    If Not theEvent Is Nothing Then
                                        tmptrig = theEvent.Triggers.GetOne(index, groupindex)
                                    Else
                                        tmptrig = Nothing
                                    End If
                                    If Not tmptrig Is Nothing Then
                                        theEvent.Triggers.RemoveAt(index, groupindex)
                                        tmptrig.TriggerGroupID = theEvent.Triggers.GetNextEmptyGroup()
                                        theEvent.Triggers.Add(tmptrig, 0)
                                    End If
                                End If

                            End If

                        ' "and if": the first trigger of a group is removed and re-added at
                        ' position 1 with its TriggerGroupID unchanged, so it stays in the same
                        ' group. Later triggers of group 0, and the case where both indexes are
                        ' non-zero, have empty branches.
                        Case "and if"

                            Dim tmptrig As Classes.EvTrig_BASE = Nothing
                            ' For group 0, the re-add happens only when the group holds more than
                            ' one trigger.
                            If groupindex = 0 And index = 0 Then

                                If grpcond = True Then
                                    Dim tmpGroup As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef)

                                    'move the main trigger to the end of the section.
                                    If tmpGroup.GlobalConditions.CountInGroup(0) > 1 Then
                                        tmptrig = tmpGroup.GlobalConditions.GetOne(0, 0)
                                        If Not tmptrig Is Nothing Then
                                            tmpGroup.GlobalConditions.RemoveAt(0, 0)
                                            tmpGroup.GlobalConditions.Add(tmptrig, 1)
                                        End If
                                    End If
                                Else
                                    'move the main trigger to the end of the section.
                                    If Scheduler.Global_Vars2.EventManager.GetEvent(evRef).Triggers.CountInGroup(0) > 1 Then
                                        tmptrig = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).Triggers.GetOne(0, 0)
                                        If Not tmptrig Is Nothing Then
                                            Scheduler.Global_Vars2.EventManager.GetEvent(evRef).Triggers.RemoveAt(0, 0)
                                            Scheduler.Global_Vars2.EventManager.GetEvent(evRef).Triggers.Add(tmptrig, 1)
                                        End If
                                    End If
                                End If
                            ElseIf groupindex = 0 And index <> 0 Then
                            ElseIf groupindex <> 0 And index = 0 Then

                                ' First trigger of a non-zero group. If the group holds others, it
                                ' is re-added at position 1 as for group 0. If it is alone, it
                                ' leaves its group and joins the nearest lower group that has
                                ' triggers, appended with position -1.
                                If grpcond = True Then
                                    Dim tmpGroup As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef)

                                    'move the main trigger to the end of the section.
                                    If tmpGroup.GlobalConditions.CountInGroup(groupindex) > 1 Then
                                        tmptrig = tmpGroup.GlobalConditions.GetOne(0, groupindex)
                                        If Not tmptrig Is Nothing Then
                                            tmpGroup.GlobalConditions.RemoveAt(0, groupindex)
                                            tmpGroup.GlobalConditions.Add(tmptrig, 1)
                                        End If
                                    Else

                                        'have to move the main trigger up...
                                        tmptrig = tmpGroup.GlobalConditions.GetOne(0, groupindex)
                                        If Not tmptrig Is Nothing Then
                                            tmpGroup.GlobalConditions.RemoveAt(0, groupindex)
                                            'find the next empty group...
                                            Dim n As Integer = groupindex - 1
                                            ' Walks down from groupindex - 1 until it reaches a
                                            ' group with triggers or group 0. Example: groupindex
                                            ' 3, group 2 empty and group 1 non-empty give n = 1.
                                            ' If groups 2 and 1 are both empty, n ends at 0.
                                            Do While Not (tmpGroup.GlobalConditions.CountInGroup(n) > 0 Or n = 0)
                                                n -= 1
                                            Loop

                                            ' Keeps n from ever being stored below 0.
                                            If n < 0 Then n = 0

                                            tmptrig.TriggerGroupID = n

                                            tmpGroup.GlobalConditions.Add(tmptrig, -1)
                                        End If
                                    End If
                                Else
                                    'have to move the main trigger up...
                                    Dim theEvent As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                                    ' For event triggers there is no CountInGroup test here, so
                                    ' the first trigger of a non-zero group always moves to the
                                    ' nearest lower non-empty group, even when its group holds
                                    ' other triggers.
                                    If Not theEvent Is Nothing Then
                                        tmptrig = theEvent.Triggers.GetOne(0, groupindex)
                                    Else
                                        tmptrig = Nothing
                                    End If
                                    If Not tmptrig Is Nothing Then
                                        theEvent.Triggers.RemoveAt(0, groupindex)
                                        'find the next empty group...
                                        Dim n As Integer = groupindex - 1
                                        Do While Not (theEvent.Triggers.CountInGroup(n) > 0 Or n = 0)
                                            n -= 1
                                        Loop

                                        If n < 0 Then n = 0

                                        tmptrig.TriggerGroupID = n
                                        theEvent.Triggers.Add(tmptrig, -1)
                                    End If
                                End If

                            ElseIf groupindex <> 0 And index <> 0 Then

                            End If

                    End Select
                    ' Both values end here with a trigger redraw and a save request, even when no
                    ' branch moved anything. Any other "value" also reaches these two lines.
                    UpdateTriggerDIV(state, evRef, grpcond)
                    result2 = True

                Catch ex As Exception

                End Try

            ' run_event: queues a manual trigger evaluation for the event after writing a log
            ' entry through WriteMon. There is no Try in this case, so an exception from these
            ' calls leaves EventPost. No save is queued.
            Case "run_event"
                Dim e1 As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                If Not e1 Is Nothing Then
                    WriteMon("Event", "Event " & EventName(e1.evRef) & " triggered by the event page 'Run' button.", "", 0, "HomeSeer", 0, True, 0, 0)
                    Dim myTrig As New Classes.clsEventTriggerEval_MANUAL
                    myTrig.evRef = e1.evRef
                    ' The evaluation object carries only the event ref and the current local time.
                    myTrig.TimeVal = Now
                    Trigger.TriggerEvalEnqueue(myTrig, False)
                End If

            ' select_sub_trigger: changes a trigger's sub-type. The three conversions sit outside
            ' any Try, so a non-numeric value throws out of EventPost.
            Case "select_sub_trigger"
                Dim newtrigtype As Integer = Convert.ToInt32(parts("value"))
                Dim index As Integer = Convert.ToInt32(parts("index"))
                Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))

                Dim grpcond As Boolean = False
                Dim actcond As Boolean = False
                Try
                    grpcond = Convert.ToBoolean(parts("grpcond"))
                Catch ex As Exception

                End Try
                Try
                    actcond = Convert.ToBoolean(parts("actcond"))
                Catch ex As Exception

                End Try

                Dim tmp As Classes.EvTrig_BASE = Scheduler.Global_Vars2.EventManager.GetTrigger(evRef, index, groupindex, grpcond, actcond)

                If Not tmp Is Nothing Then

                    ' A device-value trigger that is not a condition cannot be switched to
                    ' sub-type 2. The warning is shown and the sub-type stays unchanged.
                    If tmp.GetType Is GetType(Classes.EvTrig_DEVICE_VALUE) And newtrigtype = 2 And tmp.Condition = False Then
                        pageCommands.Add("popwarningmessage", "This trigger is no longer supported, use ""has been/for exactly""")
                        'don't eval this trigger, do not set new value.
                    Else
                        tmp.TriggerSubType = newtrigtype

                        If tmp.TriggerType = Classes.TRIGGER_TYPE.TYPE_PLUGIN Then
                            Try
                                Dim pluginTrig As Classes.EvTrig_PLUGIN = CType(tmp, Classes.EvTrig_PLUGIN)
                                ' For plugin triggers the stored DataIn is dropped when the
                                ' sub-type changes, so data held for the old sub-type is not
                                ' carried over. A failed cast is hidden by the inner Catch.
                                pluginTrig.mvarTI.DataIn = Nothing
                            Catch ex As Exception

                            End Try
                        End If

                    End If


                End If
                ' The redraw runs even when the trigger was not found or the change was refused.
                ' No save is queued.
                If actcond = True Then
                    UpdateActionDIV(state, evRef, grpcond)
                Else
                    UpdateTriggerDIV(state, evRef, grpcond)
                End If
            ' add_trigger: inserts a placeholder time trigger flagged Unconfigured. No Try wraps
            ' this case and no save is queued.
            Case "add_trigger"

                Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                Dim index As Integer = Convert.ToInt32(parts("index"))

                Dim grpcond As Boolean = False
                Dim actcond As Boolean = False
                Try
                    grpcond = Convert.ToBoolean(parts("grpcond"))
                Catch ex As Exception

                End Try
                Try
                    actcond = Convert.ToBoolean(parts("actcond"))
                Catch ex As Exception

                End Try

                If grpcond = True Then
                    Dim EvGrp1 As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef)
                    If Not EvGrp1 Is Nothing Then
                        ' For group conditions, negative indexes are clamped to 0, and the new
                        ' condition goes into group groupIndex at position index + 1. Example:
                        ' index 2 inserts at position 3.
                        If groupIndex < 0 Then groupIndex = 0
                        If index < 0 Then index = 0
                        Dim tmpTrig As New Classes.EvTrig_TIME
                        tmpTrig.Misc_Set(Classes.evTrigMISC.Unconfigured)
                        tmpTrig.TriggerGroupID = groupIndex
                        EvGrp1.GlobalConditions.Add(tmpTrig, index + 1)
                    End If
                Else
                    Dim EvGrp1 As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                    If Not EvGrp1 Is Nothing Then
                        Dim tmpTrig As New Classes.EvTrig_TIME
                        tmpTrig.Misc_Set(Classes.evTrigMISC.Unconfigured)
                        ' For an event, an action condition is appended with -1 to
                        ' ConditionalActions(groupIndex). A trigger is appended with -1 to the
                        ' event's triggers, with TriggerGroupID set to groupIndex.
                        If actcond = True Then
                            EvGrp1.ConditionalActions(groupIndex).AddCondition(tmpTrig, -1)
                        Else
                            tmpTrig.TriggerGroupID = groupIndex
                            EvGrp1.Triggers.Add(tmpTrig, -1)
                        End If
                    End If


                End If

                If actcond = True Then
                    UpdateActionDIV(state, evRef, grpcond)
                Else
                    UpdateTriggerDIV(state, evRef, grpcond)
                End If

            ' delete_trigger: removes a trigger, a group condition or an action condition. Failed
            ' lookups are caught and treated as not found, and only the conversions above run
            ' outside a Try.
            Case "delete_trigger"

                Dim index As Integer = Convert.ToInt32(parts("index"))
                Dim groupid As Integer = Convert.ToInt32(parts("groupindex"))

                Dim grpcond As Boolean = False
                Dim actcond As Boolean = False
                Try
                    grpcond = Convert.ToBoolean(parts("grpcond"))
                Catch ex As Exception

                End Try
                Try
                    actcond = Convert.ToBoolean(parts("actcond"))
                Catch ex As Exception

                End Try

                Try
                    If grpcond = True Then
                        Dim tmpTrig As Classes.EvTrig_BASE = Nothing
                        Dim EvGrp1 As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef)
                        Try
                            tmpTrig = EvGrp1.GlobalConditions.GetOne(index, groupid)
                        Catch
                            tmpTrig = Nothing
                        End Try
                        If Not tmpTrig Is Nothing Then EvGrp1.GlobalConditions.RemoveAt(index, groupid)
                    Else
                        Dim EvGrp1 As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                        If Not EvGrp1 Is Nothing Then
                            If actcond = True Then
                                EvGrp1.ConditionalActions(groupid).RemoveConditionAt(index)
                            Else
                                Dim tmpTrig As Classes.EvTrig_BASE = Nothing
                                Try
                                    tmpTrig = EvGrp1.Triggers.GetOne(index, groupid)
                                Catch
                                    tmpTrig = Nothing
                                End Try
                                If Not tmpTrig Is Nothing Then
                                    ' A condition is removed on its own. A main trigger takes its
                                    ' whole group with it: GetAllButMain returns the other
                                    ' members, and the loop removes positions from count down to
                                    ' 0. Example: a main trigger with two conditions gives count 2
                                    ' and removes positions 2, 1 and 0. Removing from the end
                                    ' keeps the positions still to be removed from shifting.
                                    If tmpTrig.Condition = True Then
                                        EvGrp1.Triggers.RemoveAt(index, groupid)
                                    Else
                                        Dim otherTrigs() As Classes.EvTrig_BASE = EvGrp1.Triggers.GetAllButMain(groupid)
                                        Dim count As Integer = otherTrigs.Count
                                        If count > 0 Then
                                            For i = count To 0 Step -1
                                                EvGrp1.Triggers.RemoveAt(i, groupid)
                                            Next
                                        Else
                                            ' When the group has no other members, only the
                                            ' trigger itself is removed.
                                            EvGrp1.Triggers.RemoveAt(index, groupid)
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try

                If actcond = True Then
                    UpdateActionDIV(state, evRef, grpcond)
                Else
                    UpdateTriggerDIV(state, evRef, grpcond)
                End If
                ' The redraw and the save request happen even when the removal failed.
                result2 = True


            ' select_plugin_trigger: reached only when the action was inferred from posted control
            ' names, because only then is hs3post True. The trigger is located from controlInfo,
            ' not from "ref".
            Case "select_plugin_trigger"
                Dim tmpTrig As Classes.EvTrig_PLUGIN
                Dim tmpEvent As Classes.EventClass
                Dim tmpString As String
                Dim useGlobal As Boolean
                Dim useActionCond As Boolean

                Try
                    'we need to see if this call is actually from from jui.js, which posts the form directly via hs3/post instead of using our usual querystring="" processing.
                    ' the trigger from jui.js is named Trig_xxx_5_2, where xxx is the plugin, and ,5,2 is the subtrigger question, currently set to 5.
                    If hs3post Then
                        ' controlInfo.EvRef is tried as an event first. If no event is found, it
                        ' is tried as a group and the group's GlobalConditions are used.
                        If controlInfo.Decoded Then

                            tmpString = ""
                            tmpTrig = Nothing
                            useGlobal = False
                            useActionCond = False

                            tmpEvent = Scheduler.Global_Vars2.EventManager.GetEvent(controlInfo.EvRef)

                            If Not tmpEvent Is Nothing Then
                                ' For an event, TrigActGroup tells whether the control belongs to
                                ' an action condition, found through ConditionalActions and
                                ' GetOneCondition, or to a trigger, found through Triggers by
                                ' trigger index and group ID.
                                If controlInfo.TrigActGroup = Scheduler.eventsPageBuilder.enumTAG.ActionCondition Then 'this is an action condition...
                                    tmpTrig = tmpEvent.ConditionalActions(controlInfo.EventTriggerGroupID).GetOneCondition(controlInfo.TriggerORActionID)
                                    useActionCond = True
                                Else
                                    tmpTrig = tmpEvent.Triggers.GetOne(controlInfo.TriggerORActionID, controlInfo.EventTriggerGroupID)
                                End If
                            Else
                                Dim tmpEvtGrp As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(controlInfo.EvRef)
                                If Not tmpEvtGrp Is Nothing Then
                                    tmpTrig = tmpEvtGrp.GlobalConditions.GetOne(controlInfo.TriggerORActionID, controlInfo.EventTriggerGroupID)
                                    useGlobal = True
                                End If
                            End If

                            ' The whole raw query string is passed so the plugin trigger can read
                            ' its own fields. The returned text is not used.
                            If Not tmpTrig Is Nothing Then tmpString = tmpTrig.ProcessPostUI(querystring, controlInfo.TriggerORActionID)

                            ' useGlobal is True only when the group path found a trigger, so in
                            ' that case the redraw targets the group's lists. This case queues no
                            ' save.
                            If useActionCond Then
                                UpdateActionDIV(state, controlInfo.EvRef, useGlobal)
                            Else
                                UpdateTriggerDIV(state, controlInfo.EvRef, useGlobal)
                            End If

                        Else
                            pageCommands.Add("REFRESH", "TRUE")
                        End If

                    Else
                    End If

                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' enable_action and disable_action clear or set the action's Disabled flag. A missing
            ' action makes the flag call throw, and the Catch queues a refresh instead.
            Case "enable_action"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim grpact As Boolean = False

                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim tmp As Classes.EvAct_BASE

                    If (grpact) Then
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(index)
                    Else
                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(index)
                    End If

                    tmp.Misc_Clear(Classes.evActMISC.Disabled)

                    UpdateActionDIV(state, evRef, grpact)
                    result2 = True
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try


            Case "disable_action"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim grpact As Boolean = False

                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim tmp As Classes.EvAct_BASE

                    If (grpact) Then
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(index)
                    Else
                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(index)
                    End If

                    tmp.Misc_Set(Classes.evActMISC.Disabled)

                    UpdateActionDIV(state, evRef, grpact)
                    result2 = True
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' move_up: the action is taken out and re-added with Action_Order one lower, so index
            ' 3 becomes order 2 and index 0 gives order -1. Exceptions are swallowed without a
            ' refresh.
            Case "move_up"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim grpact As Boolean = False

                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try

                    If (grpact) Then
                        Dim tmp As Classes.EvAct_BASE = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(index)
                        Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.Remove(index)
                        tmp.Action_Order = index - 1
                        Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.Add(tmp)
                    Else

                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        Dim tmp As Classes.EvAct_BASE = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(index)
                        Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).Remove(index)
                        tmp.Action_Order = index - 1
                        Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).Add(tmp)
                    End If
                    UpdateActionDIV(state, evRef, grpact)
                    result2 = True

                Catch ex As Exception

                End Try

            ' move_down: mirrors move_up with Action_Order set to index + 1.
            Case "move_down"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim grpact As Boolean = False

                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try

                    If (grpact) Then
                        Dim tmp As Classes.EvAct_BASE = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(index)
                        Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.Remove(index)
                        tmp.Action_Order = index + 1
                        Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.Add(tmp)
                    Else

                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        Dim tmp As Classes.EvAct_BASE = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(index)
                        Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).Remove(index)
                        tmp.Action_Order = index + 1
                        Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).Add(tmp)
                    End If
                    UpdateActionDIV(state, evRef, grpact)
                    result2 = True

                Catch ex As Exception

                End Try

            ' add_action: inserts a placeholder device action flagged Unconfigured, then
            ' RenumberActions(-1) runs on the same list.
            Case "add_action"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim grpact As Boolean = False

                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim tmp As Classes.EvAct_BASE = New Classes.EvACT_DEVICE

                    tmp.Action_Order = index + 1

                    tmp.Misc_Set(Classes.evActMISC.Unconfigured)

                    If (grpact) Then
                        Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.Add(tmp)
                        Dim eg As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef)
                        ' The group and the event are looked up a second time for the renumber
                        ' step. A failure in the first lookup has already thrown to the Catch by
                        ' then.
                        If Not eg Is Nothing Then eg.GlobalActions.RenumberActions(-1)
                    Else
                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).Add(tmp)
                        Dim e1 As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                        If Not e1 Is Nothing Then e1.ConditionalActions(groupIndex).RenumberActions(-1)
                    End If
                    UpdateActionDIV(state, evRef, grpact)
                    result2 = True

                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' delete_action: removes the action at "index" only when it is found, then renumbers
            ' the list with RenumberActions(-1). The redraw and the save happen even when nothing
            ' was removed.
            Case "delete_action"

                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim grpact As Boolean = False

                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try

                    Dim tmp As Classes.EvAct_BASE = Nothing
                    Dim commandCount As Integer

                    If (grpact = True) Then
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(index)
                        commandCount = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.Count()
                    Else

                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(index)
                        commandCount = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).Count()
                    End If

                    If Not tmp Is Nothing Then

                        If (grpact = True) Then
                            Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.Remove(index)
                            Dim eg As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef)
                            If Not eg Is Nothing Then eg.GlobalActions.RenumberActions(-1)
                        Else
                            Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                            Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).Remove(index)
                            Dim e1 As Classes.EventClass = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                            If Not e1 Is Nothing Then e1.ConditionalActions(groupIndex).RenumberActions(-1)
                        End If
                    End If

                    UpdateActionDIV(state, evRef, grpact)
                    result2 = True

                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' add_action_group: adds a new conditional action group after "groupindex". This case
            ' and the group cases below work only on an event's ConditionalActions, so they always
            ' redraw with the group flag set to False.
            Case "add_action_group"

                Try
                    Dim addGroupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                    Scheduler.Global_Vars2.EventManager.GetEvent(evRef).AddConditionalActionGroup(addGroupIndex + 1)
                    UpdateActionDIV(state, evRef, False)
                    result2 = True

                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            Case "delete_action_group"
                Try
                    Dim addGroupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                    Scheduler.Global_Vars2.EventManager.GetEvent(evRef).RemoveConditionalActionGroup(addGroupIndex)
                    UpdateActionDIV(state, evRef, False)
                    result2 = True

                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            Case "move_action_group_up", "move_action_group_down"
                Try
                    Dim addGroupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                    ' The Boolean argument is True for "move_action_group_up" and False for
                    ' "move_action_group_down".
                    Scheduler.Global_Vars2.EventManager.GetEvent(evRef).MoveConditionalActionGroup(addGroupIndex, action = "move_action_group_up")
                    UpdateActionDIV(state, evRef, False)
                    result2 = True

                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            Case "disable_action_group", "enable_action_group"
                Try
                    Dim addGroupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                    ' Disabled becomes True for "disable_action_group" and False for
                    ' "enable_action_group".
                    Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(addGroupIndex).Disabled = (action = "disable_action_group")
                    UpdateActionDIV(state, evRef, False)
                    result2 = True

                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' select_action: handles a choice in an action-type list. "value" is either a plain
            ' action type number or a plugin entry ending in "_" plus a number.
            Case "select_action"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim grpact As Boolean = False

                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try
                    Dim useTANumber As Integer
                    Dim tmpPlugName As String = ""
                    Dim tmpInstance As String = ""

                    Dim newaction As Integer
                    'pass action like this:
                    'value{name:instance_13} = PluginName:Instance_TActNum, for example: Weather:1_13, or Weather_13 when no instance.
                    ' very unlikely to happen: but if a plugin name actually has a $ in it, search backwards for first "_" to handle this right.
                    valString = parts("value")
                    ' Only the last "_" splits the value. "Pool:2_7" gives "Pool:2" and 7, and
                    ' MidString takes plugin name "Pool" and instance "2" from the fields around
                    ' ":". "my_plug_4" gives plugin "my_plug", no instance and number 4.
                    If valString.Contains("_") Then
                        'find the first"_" from the end, all remaining will be trigger number
                        Dim newIndex As Integer = valString.LastIndexOf("_")
                        Dim plugAndInstance As String = valString.Substring(0, newIndex)
                        If plugAndInstance.Contains(":") Then
                            tmpPlugName = MidString(plugAndInstance, 1, ":").Trim
                            tmpInstance = MidString(plugAndInstance, 2, ":").Trim
                        Else
                            tmpPlugName = plugAndInstance.Trim
                        End If
                        useTANumber = Convert.ToInt32(valString.Substring(newIndex + 1))
                        newaction = Classes.ACTION_TYPE.ACTION_PLUGIN

                    Else
                        ' A plain number is the action type. Text that is neither form throws, and
                        ' the Catch queues a refresh.
                        newaction = Convert.ToInt32(valString)
                    End If

                    ' A negative type leaves EventPost at once, so nothing changes and no save is
                    ' queued.
                    If newaction < 0 Then Exit Sub

                    Dim tmp As Classes.EvAct_BASE

                    If (grpact) Then
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(index)
                    Else
                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(index)
                    End If

                    Dim newActionType = CType(newaction, Classes.ACTION_TYPE)
                    Dim actionTypeChanged As Boolean = False
                    Dim dataStuff As Classes.EvACT_PLUGIN = Nothing
                    ' There is no action at that position yet, so CreateAction builds one of the
                    ' chosen type. If it returns Nothing, nothing is added, but the section is
                    ' still redrawn and a save is still queued.
                    If tmp Is Nothing Then
                        ' this is a new action, as determined by jui.js in the web page and the html input it generates.

                        tmp = Scheduler.Global_Vars2.EventManager.CreateAction(newActionType)

                        If Not tmp Is Nothing Then

                            ' A brand-new action always starts at order 0.
                            tmp.Action_Order = 0

                            ' A comment action is flagged IsComment and not Incomplete, and every
                            ' other type is flagged Incomplete. Both are also flagged Unconfigured
                            ' below.
                            If Not newActionType = Classes.ACTION_TYPE.Comment Then

                                tmp.Misc_Set(Classes.evActMISC.Incomplete)
                                tmp.Misc_Clear(Classes.evActMISC.IsComment)
                            Else
                                tmp.Misc_Clear(Classes.evActMISC.Incomplete)
                                tmp.Misc_Set(Classes.evActMISC.IsComment)
                            End If
                            tmp.Misc_Set(Classes.evActMISC.Unconfigured)

                            ' Plugin actions receive the plugin name, instance, action number and
                            ' owning evRef parsed above before they are added.
                            If tmp.Action_Type = Classes.ACTION_TYPE.ACTION_PLUGIN Then
                                dataStuff = CType(tmp, Classes.EvACT_PLUGIN)
                                dataStuff.mvarAI.TANumber = useTANumber
                                dataStuff.mvarPlugName = tmpPlugName
                                dataStuff.mvarInstance = tmpInstance
                                dataStuff.mvarAI.evRef = evRef
                            End If

                            If (grpact) Then
                                Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.Add(tmp)
                            Else
                                Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                                Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).Add(tmp)
                            End If

                        End If
                        UpdateActionDIV(state, evRef, grpact)
                    Else
                        ' For an existing action, a different type counts as a change. For plugin
                        ' actions, a different action number, plugin name or instance also counts.
                        ' A change rebuilds the action; otherwise the post is treated as an edit
                        ' of the same action.
                        If Not tmp.Action_Type = newActionType Then
                            'this is an existing action, but is it the existing one selected in the pull down?
                            actionTypeChanged = True
                        End If
                        If tmp.Action_Type = Classes.ACTION_TYPE.ACTION_PLUGIN Then
                            dataStuff = CType(tmp, Classes.EvACT_PLUGIN)
                            If Not dataStuff.mvarAI.TANumber = useTANumber Then
                                actionTypeChanged = True
                            End If
                            If Not dataStuff.mvarPlugName = tmpPlugName Then
                                actionTypeChanged = True
                            End If
                            If Not dataStuff.pi_Instance = tmpInstance Then
                                actionTypeChanged = True
                            End If
                        End If

                        If actionTypeChanged Then
                            'remove it, then add it back in to satisfy HSPI->HSAPI actionList tree structure.
                            Dim orderplugin As Integer = tmp.Action_Order
                            ' Rebuild: the old action is removed. A fresh action from CreateAction
                            ' takes the old Action_Order, the same flags and the plugin data, and
                            ' is added to the same list, so no setting of the old action is
                            ' carried over.
                            If (grpact) Then
                                Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.Remove(index)
                            Else
                                Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                                Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).Remove(index)
                            End If
                            Dim tmp2 As Classes.EvAct_BASE = Scheduler.Global_Vars2.EventManager.CreateAction(newActionType)
                            If Not tmp2 Is Nothing Then
                                tmp2.Action_Order = orderplugin
                                If Not newActionType = Classes.ACTION_TYPE.Comment Then
                                    tmp2.Misc_Set(Classes.evActMISC.Incomplete)
                                    tmp2.Misc_Clear(Classes.evActMISC.IsComment)
                                Else
                                    tmp2.Misc_Clear(Classes.evActMISC.Incomplete)
                                    tmp2.Misc_Set(Classes.evActMISC.IsComment)
                                End If

                                If tmp2.Action_Type = Classes.ACTION_TYPE.ACTION_PLUGIN Then
                                    dataStuff = CType(tmp2, Classes.EvACT_PLUGIN)
                                    dataStuff.mvarAI.TANumber = useTANumber
                                    dataStuff.mvarPlugName = tmpPlugName
                                    dataStuff.mvarInstance = tmpInstance
                                    dataStuff.mvarAI.evRef = evRef
                                End If

                                tmp2.Misc_Set(Classes.evActMISC.Unconfigured)

                                If (grpact) Then
                                    Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.Add(tmp2)
                                Else
                                    Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                                    Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).Add(tmp2)
                                End If

                            End If

                        Else
                            'we want to keep and update the command.

                            tmp.Misc_Clear(Classes.evActMISC.Incomplete)
                            Dim tmpString As String = ""

                            ' Same-type post: the whole query string goes to ProcessPostUI with
                            ' newaction, the type number, as the second argument. The reply is
                            ' stored in UIMessage, and a null reply is stored as "".
                            tmpString = tmp.ProcessPostUI(querystring, newaction)

                            If StringIsNullOrEmpty(tmpString) Then tmpString = ""
                            tmp.UIMessage = tmpString

                        End If

                        UpdateActionDIV(state, evRef, grpact)

                    End If
                    ' Reached by the new, rebuilt and edited paths alike, so each of them queues a
                    ' save.
                    result2 = True


                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' select_plugin_action: counterpart of select_plugin_trigger for actions, also reached
            ' only through the inferred action. controlInfo.EvRef is tried as an event first;
            ' otherwise it is tried as a group and GlobalActions is used, and only then is grpact
            ' True.
            Case "select_plugin_action"
                'we need to see if this call is actually from from jui.js, which posts the form directly via hs3/post instead of using our usual querystring="" processing.
                Dim tmpEvent As Classes.EventClass
                Dim grpact As Boolean = False

                If hs3post Then
                    Try
                        If controlInfo.Decoded Then
                            Dim valstring1 As String = ""
                            tmpEvent = Scheduler.Global_Vars2.EventManager.GetEvent(controlInfo.EvRef)
                            Dim tmpAction As Classes.EvACT_PLUGIN
                            If tmpEvent Is Nothing Then
                                Dim tmpEvtGrp As Classes.EventGroup = Scheduler.Global_Vars2.EventManager.GetEvGroup(controlInfo.EvRef)
                                If Not tmpEvtGrp Is Nothing Then
                                    tmpAction = tmpEvtGrp.GlobalActions.GetOne(controlInfo.TriggerORActionID)
                                    If Not tmpAction Is Nothing Then
                                        grpact = True
                                        valstring1 = tmpAction.ProcessPostUI(querystring, controlInfo.TriggerORActionID)
                                    End If
                                End If
                            Else
                                ' For an event, the action comes from
                                ' ConditionalActions(EventTriggerGroupID) by TriggerORActionID.
                                ' The text ProcessPostUI returns is not used.
                                tmpAction = tmpEvent.ConditionalActions(controlInfo.EventTriggerGroupID).GetOne(controlInfo.TriggerORActionID)
                                If Not tmpAction Is Nothing Then valstring1 = tmpAction.ProcessPostUI(querystring, controlInfo.TriggerORActionID)
                            End If

                            UpdateActionDIV(state, controlInfo.EvRef, grpact)
                        End If
                    Catch ex As Exception
                        pageCommands.Add("REFRESH", "TRUE")
                    End Try
                Else
                End If

                ' Outside the hs3post test, so every post that reaches this case queues a save for
                ' evRef.
                result2 = True

            ' edit_if: applies the simple edit form of a trigger or condition. The posted fields
            ' are read only while the trigger is flagged Unconfigured.
            Case "edit_if"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))
                    Dim grpcond As Boolean = False
                    Dim actcond As Boolean
                    Dim tmp As Classes.EvTrig_BASE
                    Try
                        grpcond = Convert.ToBoolean(parts("grpcond"))
                    Catch ex As Exception

                    End Try
                    actcond = False
                    Try
                        actcond = Convert.ToBoolean(parts("actcond"))
                    Catch ex As Exception

                    End Try

                    tmp = Scheduler.Global_Vars2.EventManager.GetTrigger(evRef, index, groupindex, grpcond, actcond)
                    If Not tmp Is Nothing Then
                        ' A trigger that is not flagged Unconfigured gets the flag in the Else
                        ' branch below, and its fields are not read on this post. A later edit_if
                        ' for the same trigger applies them.
                        If tmp.Misc(Classes.evTrigMISC.Unconfigured) Then
                            If tmp.TriggerType = Classes.TRIGGER_TYPE.TIME Then
                                Dim timeTrig As Classes.EvTrig_TIME = CType(tmp, Classes.EvTrig_TIME)
                                Select Case tmp.TriggerSubType
                                    ' Sub-types 1, 2, 3 and 12 to 15 read one "time". A missing or
                                    ' empty value keeps the old ev_time.
                                    Case 1, 2, 3, 12, 13, 14, 15
                                        Dim timeString As String = parts("time")
                                        If Not StringIsNullOrEmpty(timeString) Then timeTrig.ev_time = Convert.ToDateTime(timeString)
                                    ' Sub-types 5, 6, 8 and 9 read an offset, with missing fields
                                    ' converting to 0. Example: hours 1 and minutes 30 give
                                    ' 01:30:00.
                                    Case 5, 6, 8, 9
                                        Dim hours As Integer = Convert.ToInt32(parts("hours"))
                                        Dim minutes As Integer = Convert.ToInt32(parts("minutes"))
                                        Dim offset As New TimeSpan(hours, minutes, 0)
                                        timeTrig.ev_offset = offset
                                    ' Sub-type 16 reads both bounds. A missing bound converts to
                                    ' DateTime.MinValue.
                                    Case 16
                                        timeTrig.ev_between_time_from = Convert.ToDateTime(parts("BetweenFrom"))
                                        timeTrig.ev_between_time_to = Convert.ToDateTime(parts("BetweenTo"))
                                End Select
                            ElseIf tmp.TriggerType = Classes.TRIGGER_TYPE.DATE_DAY Then
                                Dim dateTrig As Classes.EvTrig_DATE_DAY = CType(tmp, Classes.EvTrig_DATE_DAY)
                                ' Sub-types 1 to 3 take wildcard checkboxes named like
                                ' "HSDateAnyMonth_2", where the number after "_" is the position
                                ' in mvarDates.
                                If tmp.TriggerSubType = 3 Or tmp.TriggerSubType = 2 Or tmp.TriggerSubType = 1 Then
                                    Dim wildcards As New Dictionary(Of Integer, Global_Utils.DateWildcards)
                                    Dim wildcardAll As Boolean
                                    For keyIndex As Integer = 0 To parts.Count - 1
                                        name = parts.GetKey(keyIndex)
                                        valString = parts(name).Trim
                                        If StringIsNullOrEmpty(name) Then Continue For
                                        If name.StartsWith("HSDateAny") Then
                                            Dim nameParts() As String = name.Split("_"c)
                                            ' This conversion is outside the inner Try. A name
                                            ' starting with "HSDateAny" but lacking a numeric part
                                            ' throws to the outer Catch and ends the whole case
                                            ' without a redraw.
                                            Dim dateIndex As Integer = Convert.ToInt32(nameParts(1))
                                            Try
                                                Select Case nameParts(0)
                                                    Case "HSDateAnyMonth"
                                                        If Not wildcards.ContainsKey(dateIndex) Then wildcards.Add(dateIndex, New Global_Utils.DateWildcards)
                                                        wildcards(dateIndex).AnyMonth = True
                                                    Case "HSDateAnyDay"
                                                        If Not wildcards.ContainsKey(dateIndex) Then wildcards.Add(dateIndex, New Global_Utils.DateWildcards)
                                                        wildcards(dateIndex).AnyDay = True
                                                    Case "HSDateAnyYear"
                                                        If Not wildcards.ContainsKey(dateIndex) Then wildcards.Add(dateIndex, New Global_Utils.DateWildcards)
                                                        wildcards(dateIndex).AnyYear = True
                                                    ' "HSDateAnyWildcard" only creates an entry with no
                                                    ' flags set, so that date is still passed through
                                                    ' DateStringReplaceWithWildcards below.
                                                    Case "HSDateAnyWildcard"
                                                        If Not wildcards.ContainsKey(dateIndex) Then wildcards.Add(dateIndex, New Global_Utils.DateWildcards)
                                                End Select
                                            Catch ex As Exception
                                                Console.WriteLine("error with HSDateAny...: " & ex.Message)
                                            End Try
                                        End If
                                    Next
                                    wildcardAll = False
                                    For Each kvp As KeyValuePair(Of Integer, Global_Utils.DateWildcards) In wildcards
                                        Try
                                            ' A date with month, day and year all wildcarded is
                                            ' left unchanged and sets wildcardAll, while other
                                            ' dates are still rewritten. Example: AnyDay and
                                            ' AnyYear for index 0 rewrite mvarDates(0), and all
                                            ' three for index 1 leave it and raise the warning.
                                            If kvp.Value.AnyDay AndAlso kvp.Value.AnyMonth AndAlso kvp.Value.AnyYear Then
                                                wildcardAll = True
                                            Else
                                                Dim dateString As String = dateTrig.mvarDates(kvp.Key)
                                                dateTrig.mvarDates(kvp.Key) = Global_Utils.DateStringReplaceWithWildcards(dateString, kvp.Value)
                                            End If
                                        Catch ex As Exception
                                            Console.WriteLine("error with dates wildcard: " & ex.Message)
                                        End Try
                                    Next
                                    ' One warning, however many dates had every part wildcarded.
                                    If wildcardAll Then pageCommands.Add("popwarningmessage", "Cannot wildcard month, day, and year")
                                ElseIf tmp.TriggerSubType = 5 Then
                                    Dim dayType As String = parts("DayType")
                                    Dim singleDay As String = parts("SingleHSDay")
                                    Dim monthName As String = parts("MonthName")
                                    ' Sub-types 5, 10, 11 and 12 rebuild a form post for
                                    ' ProcessPostUI. Example: groupindex 0 and index 1 give the
                                    ' suffix "12_G0_T1=", so a DayType of "a" becomes
                                    ' "DayType_12_G0_T1=a". The fields are joined with "&".
                                    Dim suffix As String = "12_G" & groupindex.ToString & "_T" & index.ToString & "="
                                    Dim post As String = "DayType_" & suffix & dayType & "&SingleHSDay_" & suffix & singleDay & "&MonthName_" & suffix & monthName
                                    dateTrig.ProcessPostUI(post, index)
                                ElseIf tmp.TriggerSubType = 10 Then
                                    Dim numberLeftType As String = parts("NumberLeftType")
                                    Dim compareType As String = parts("DateCompareType2")
                                    Dim amountLeft As String = parts("AmountLeft")
                                    Dim suffix As String = "12_G" & groupindex.ToString & "_T" & index.ToString & "="
                                    Dim post As String = "NumberLeftType_" & suffix & numberLeftType & "&DateCompareType2_" & suffix & compareType & "&AmountLeft_" & suffix & amountLeft
                                    dateTrig.ProcessPostUI(post, index)
                                ElseIf tmp.TriggerSubType = 11 Then
                                    Dim numberOfType As String = parts("NumberOfType")
                                    Dim compareType As String = parts("DateCompareType2")
                                    Dim amountOf As String = parts("AmountOf")
                                    Dim suffix As String = "12_G" & groupindex.ToString & "_T" & index.ToString & "="
                                    Dim post As String = "NumberOfType_" & suffix & numberOfType & "&DateCompareType2_" & suffix & compareType & "&AmountOf_" & suffix & amountOf
                                    dateTrig.ProcessPostUI(post, index)
                                ElseIf tmp.TriggerSubType = 12 Then
                                    Dim daysBetweenType As String = parts("DaysBetweenType")
                                    Dim compareType As String = parts("DateCompareType2")
                                    Dim pairStart As String = parts("DatePairStart")
                                    Dim pairEnd As String = parts("DatePairEnd")
                                    Dim amountBetween As String = parts("AmountBetween")
                                    Dim suffix As String = "12_G" & groupindex.ToString & "_T" & index.ToString & "="
                                    Dim post As String = "DaysBetweenType_" & suffix & daysBetweenType & "&DateCompareType2_" & suffix & compareType & "&AmountBetween_" & suffix & amountBetween & "&DatePairStart_" & suffix & pairStart & "&DatePairEnd_" & suffix & pairEnd
                                    dateTrig.ProcessPostUI(post, index)
                                End If
                            ElseIf tmp.TriggerType = Classes.TRIGGER_TYPE.DEVICE_VALUE Then
                                Dim devTrig As Classes.EvTrig_DEVICE_VALUE = CType(tmp, Classes.EvTrig_DEVICE_VALUE)
                                Dim valueStart As String = parts("value_start")
                                Dim valueEnd As String = parts("value_end")
                                If Not StringIsNullOrEmpty(valueStart) Then devTrig.ValStart = Convert.ToDouble(valueStart)
                                If Not StringIsNullOrEmpty(valueEnd) Then devTrig.ValEnd_Spec = Convert.ToDouble(valueEnd)
                                ' The duration is applied only when "days" is posted. Missing
                                ' hours, minutes or seconds convert to 0.
                                If Not StringIsNullOrEmpty(parts("days")) Then
                                    Dim days As Integer = Convert.ToInt32(parts("days"))
                                    Dim hours As Integer = Convert.ToInt32(parts("hours"))
                                    Dim minutes As Integer = Convert.ToInt32(parts("minutes"))
                                    Dim seconds As Integer = Convert.ToInt32(parts("seconds"))
                                    Dim span As New TimeSpan(days, hours, minutes, seconds)
                                    devTrig.SetDeviceTimeSpan(span)
                                End If
                            ElseIf tmp.TriggerType = Classes.TRIGGER_TYPE.RECURRING Then
                                Dim recurTrig As Classes.EvTrig_RECURRING = CType(tmp, Classes.EvTrig_RECURRING)
                                ' All three of hours, minutes and seconds must be posted. Example:
                                ' 0, 15 and 0 give a 15-minute interval.
                                If Not StringIsNullOrEmpty(parts("hours")) And Not StringIsNullOrEmpty(parts("minutes")) And Not StringIsNullOrEmpty(parts("seconds")) Then
                                    Dim hours As Integer = Convert.ToInt32(parts("hours"))
                                    Dim minutes As Integer = Convert.ToInt32(parts("minutes"))
                                    Dim seconds As Integer = Convert.ToInt32(parts("seconds"))
                                    Dim span As New TimeSpan(hours, minutes, seconds)
                                    recurTrig.RecurringInterval = span
                                End If
                            ElseIf tmp.TriggerType = Classes.TRIGGER_TYPE.COUNTER Then
                                Dim counterTrig As Classes.EvTrig_COUNTER = CType(tmp, Classes.EvTrig_COUNTER)
                                ' The counter value and name are each applied only when posted,
                                ' and a timer trigger below follows the same rule for its span and
                                ' name.
                                If Not StringIsNullOrEmpty(parts("counter_value")) Then
                                    Dim counterValue As Double = Convert.ToDouble(parts("counter_value"))
                                    counterTrig.Value_Trigger = counterValue
                                End If
                                If Not StringIsNullOrEmpty(parts("counter_name")) Then
                                    Dim counterName As String = parts("counter_name")
                                    counterTrig.mvarCounterName = counterName
                                End If
                            ElseIf tmp.TriggerType = Classes.TRIGGER_TYPE.TIMER Then
                                Dim timerTrig As Classes.EvTrig_TIMER = CType(tmp, Classes.EvTrig_TIMER)
                                If Not StringIsNullOrEmpty(parts("days")) Then
                                    Dim days As Integer = Convert.ToInt32(parts("days"))
                                    Dim hours As Integer = Convert.ToInt32(parts("hours"))
                                    Dim minutes As Integer = Convert.ToInt32(parts("minutes"))
                                    Dim seconds As Integer = Convert.ToInt32(parts("seconds"))
                                    Dim span As New TimeSpan(days, hours, minutes, seconds)
                                    timerTrig.SetTimerTimespan(span)
                                End If
                                If Not StringIsNullOrEmpty(parts("timer_name")) Then
                                    Dim timerName As String = parts("timer_name")
                                    timerTrig.SetTimerName(timerName)
                                End If
                            ElseIf tmp.TriggerType = Classes.TRIGGER_TYPE.VOICE_REC Then
                                Dim voiceTrig As Classes.EvTrig_VOICE_REC = CType(tmp, Classes.EvTrig_VOICE_REC)
                                Dim confirm As String = parts("check_vr_confirm")
                                ' The confirm checkbox sets the flag when present and clears it
                                ' when absent.
                                If StringIsNullOrEmpty(confirm) Then
                                    voiceTrig.SetVRConfirm(False)
                                Else
                                    voiceTrig.SetVRConfirm(True)
                                End If
                                If Not StringIsNullOrEmpty(parts("phrase")) Then voiceTrig.VoiceCommand = parts("phrase")
                                ' Sub-type 4 rebuilds the client list. Each posted key equal to a
                                ' known speaker client's "Host:Instance" adds that client, and
                                ' names not returned by GetSpeakerClientList are ignored.
                                If voiceTrig.TriggerSubType = 4 Then
                                    voiceTrig.ClearClientList()
                                    Dim clients As List(Of Classes.clsSpeakerClientInfo) = GetSpeakerClientList()
                                    For keyIndex As Integer = 0 To parts.Count - 1
                                        name = parts.GetKey(keyIndex)
                                        Try
                                            valString = parts(name).Trim
                                        Catch ex As Exception
                                            valString = ""
                                        End Try
                                        If StringIsNullOrEmpty(name) Then Continue For
                                        If name.Contains(":") Then
                                            For Each client As Classes.clsSpeakerClientInfo In clients
                                                Dim clientName As String = client.Host & ":" & client.Instance
                                                If clientName = name Then voiceTrig.AddClient(client)
                                            Next
                                        End If
                                    Next
                                End If
                            ElseIf tmp.TriggerType = Classes.TRIGGER_TYPE.EMAIL Then
                                Dim emailTrig As Classes.EvTrig_EMAIL = CType(tmp, Classes.EvTrig_EMAIL)
                                Dim emailFrom As String = parts("email_from")
                                If Not StringIsNullOrEmpty(emailFrom) Then emailTrig.EmailFrom = emailFrom
                                Dim emailSubject As String = parts("email_subject")
                                If Not StringIsNullOrEmpty(emailSubject) Then emailTrig.EmailSubject = emailSubject
                                Dim emailBody As String = parts("email_body")
                                If Not StringIsNullOrEmpty(emailBody) Then emailTrig.EmailBody = emailBody
                                ' All six email flags are cleared first and then set from the
                                ' checkboxes present, because an unchecked box is not posted at
                                ' all.
                                emailTrig.EmailFrom_Anybody = False
                                emailTrig.EmailFrom_RegEx = False
                                emailTrig.EmailSubject_CaseSensitive = False
                                emailTrig.EmailSubject_RegEx = False
                                emailTrig.EmailBody_CaseSensitive = False
                                emailTrig.EmailBody_RegEx = False
                                If Not StringIsNullOrEmpty(parts("from_check_anybody")) Then emailTrig.EmailFrom_Anybody = True
                                If Not StringIsNullOrEmpty(parts("from_check_regex")) Then emailTrig.EmailFrom_RegEx = True
                                If Not StringIsNullOrEmpty(parts("subject_check_case_sensitive")) Then emailTrig.EmailSubject_CaseSensitive = True
                                If Not StringIsNullOrEmpty(parts("subject_check_regex")) Then emailTrig.EmailSubject_RegEx = True
                                If Not StringIsNullOrEmpty(parts("body_check_case_sensitive")) Then emailTrig.EmailBody_CaseSensitive = True
                                If Not StringIsNullOrEmpty(parts("body_check_regex")) Then emailTrig.EmailBody_RegEx = True
                            End If
                            ' Unconfigured is cleared only when TriggerConfigured reports the
                            ' trigger as complete; otherwise it stays flagged. The redraw and the
                            ' save below run in both cases.
                            If tmp.TriggerConfigured Then tmp.Misc_Clear(Classes.evTrigMISC.Unconfigured)
                        Else
                            tmp.Misc_Set(Classes.evTrigMISC.Unconfigured)
                        End If
                        If actcond Then
                            UpdateActionDIV(state, evRef, grpcond)
                        Else
                            UpdateTriggerDIV(state, evRef, grpcond)
                        End If
                        result2 = True
                    End If
                Catch ex As Exception

                End Try

            ' edit_then: the same pattern for actions. Fields are read only while MiscCheck
            ' reports Unconfigured, and otherwise the flag is only set.
            Case "edit_then"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim grpact As Boolean = False
                    Dim tmp As Classes.EvAct_BASE
                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try
                    If grpact Then
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(index)
                    Else
                        Dim groupIndex As Integer = Convert.ToInt32(parts("groupindex"))
                        tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupIndex).GetOne(index)
                    End If
                    If Not tmp Is Nothing Then
                        If tmp.MiscCheck(Classes.evActMISC.Unconfigured) Then
                            Select Case tmp.Action_Type
                                Case Classes.ACTION_TYPE.WAIT
                                    ' Missing fields convert to 0, and the wait becomes hours,
                                    ' minutes and seconds.
                                    Dim hours As Integer = Convert.ToInt32(parts("hours"))
                                    Dim minutes As Integer = Convert.ToInt32(parts("minutes"))
                                    Dim seconds As Integer = Convert.ToInt32(parts("seconds"))
                                    Dim waitAct As Classes.EvACT_WAIT = CType(tmp, Classes.EvACT_WAIT)
                                    waitAct.WaitPeriod = New TimeSpan(hours, minutes, seconds)
                                Case Classes.ACTION_TYPE.SPEAK
                                    Dim phrase As String = parts("phrase")
                                    ' An empty phrase leaves EventPost with a warning before any
                                    ' change, redraw or save.
                                    If phrase Is Nothing OrElse phrase = "" Then
                                        pageCommands.Add("popwarningmessage", "A phrase must be entered.")
                                        Exit Sub
                                    End If
                                    Dim manualClient As String = parts("manual_client_name")
                                    Dim speakAct As Classes.EvACT_SPEAK = CType(tmp, Classes.EvACT_SPEAK)
                                    speakAct.speak_string = phrase
                                    speakAct.audio_wait = False
                                    If Not StringIsNullOrEmpty(parts("check_speak_wait")) Then speakAct.audio_wait = True
                                    speakAct.SCListReset()
                                    Dim clients As List(Of Classes.clsSpeakerClientInfo) = GetSpeakerClientList()
                                    For keyIndex As Integer = 0 To parts.Count - 1
                                        name = parts.GetKey(keyIndex)
                                        Try
                                            valString = parts(name).Trim
                                        Catch ex As Exception
                                            Continue For
                                        End Try
                                        If StringIsNullOrEmpty(name) Then Continue For
                                        ' Destinations come from keys containing ":" whose value
                                        ' is "on" in any letter case, split at the first ":".
                                        ' Example: "den:2" gives host "den" and instance "2". The
                                        ' list is reset first, so clients no longer checked drop
                                        ' out.
                                        If name.Contains(":") And valString.ToLower = "on" Then
                                            Dim client As New Classes.clsSpeakerClientInfo
                                            client.Host = name.Substring(0, name.IndexOf(":")).Trim
                                            client.Instance = name.Substring(name.IndexOf(":") + 1).Trim
                                            speakAct.AddDestination(client)
                                        End If
                                    Next
                                    ' A typed client must contain ":" and is split at its first
                                    ' ":" without trimming. Without ":" a warning is shown, but
                                    ' the rest of the form is still applied.
                                    If manualClient IsNot Nothing AndAlso manualClient <> "" Then
                                        If Not manualClient.Contains(":") Then
                                            pageCommands.Add("popwarningmessage", "Speaker Client name must be in the format HOST:INSTANCE.")
                                        Else
                                            Dim client As New Classes.clsSpeakerClientInfo
                                            client.Host = manualClient.Substring(0, manualClient.IndexOf(":"))
                                            client.Instance = manualClient.Substring(manualClient.IndexOf(":") + 1)
                                            speakAct.AddDestination(client)
                                        End If
                                    End If
                                Case Classes.ACTION_TYPE.DEVICE
                                    ' The delay is built from days, hours, minutes and seconds,
                                    ' with missing fields as 0.
                                    Dim days As Integer = Convert.ToInt32(parts("days"))
                                    Dim hours As Integer = Convert.ToInt32(parts("hours"))
                                    Dim minutes As Integer = Convert.ToInt32(parts("minutes"))
                                    Dim seconds As Integer = Convert.ToInt32(parts("seconds"))
                                    Dim devAct As Classes.EvACT_DEVICE = CType(tmp, Classes.EvACT_DEVICE)
                                    devAct.delay = New TimeSpan(days, hours, minutes, seconds)
                                    Dim deviceStatus As String = parts("device_status")
                                    For keyIndex As Integer = 0 To parts.Count - 1
                                        name = parts.GetKey(keyIndex)
                                        Try
                                            valString = parts(name).Trim
                                        Catch ex As Exception
                                            Continue For
                                        End Try
                                        If StringIsNullOrEmpty(name) Then Continue For
                                        Try
                                            ' Keys containing "select_color" carry a device
                                            ' position after the 12-letter name and one separator,
                                            ' so "select_color_3" gives 3. The value's first
                                            ' character is dropped before HexToDec. An error in
                                            ' one key is caught, so the loop goes on.
                                            If name.Contains("select_color") Then
                                                Dim devIndex As Integer = Convert.ToInt32(name.Substring(13))
                                                Dim colorAct As Classes.EvACT_DEVICE = CType(tmp, Classes.EvACT_DEVICE)
                                                Dim da As Classes.EvACT_DEVICE.clsDevAction = CType(colorAct.devices(devIndex), Classes.EvACT_DEVICE.clsDevAction)
                                                If Not da Is Nothing Then
                                                    da.ControlLabel = "Custom Color"
                                                    da.ControlValue = SyvoNia.Global_Utils.HexToDec(valString.Substring(1))
                                                End If
                                            End If
                                        Catch ex As Exception

                                        End Try
                                        Try
                                            If name.Contains("device_status") Then
                                                ' "device_status_2" gives position 2 by skipping 14
                                                ' characters. The plain "device_status" key also
                                                ' contains that text; Substring(14) throws on it,
                                                ' the inner Catch skips it, and it is handled after
                                                ' the loop.
                                                Dim devIndex As Integer = Convert.ToInt32(name.Substring(14))
                                                Dim statusAct As Classes.EvACT_DEVICE = CType(tmp, Classes.EvACT_DEVICE)
                                                Dim da As Classes.EvACT_DEVICE.clsDevAction = CType(statusAct.devices(devIndex), Classes.EvACT_DEVICE.clsDevAction)
                                                If Not da Is Nothing Then da.dvString = valString
                                            End If
                                        Catch ex As Exception

                                        End Try
                                    Next
                                    ' The plain "device_status" value goes to the device keyed "K"
                                    ' plus "dvref". A dvref of 0 or a missing dvref skips this
                                    ' step.
                                    If Not StringIsNullOrEmpty(deviceStatus) Then
                                        Dim statusAct As Classes.EvACT_DEVICE = CType(tmp, Classes.EvACT_DEVICE)
                                        Dim hsref As Integer = Convert.ToInt32(parts("dvref"))
                                        If hsref <> 0 Then
                                            Dim da As Classes.EvACT_DEVICE.clsDevAction = CType(statusAct.devices("K" & hsref.ToString), Classes.EvACT_DEVICE.clsDevAction)
                                            If Not da Is Nothing Then da.dvString = deviceStatus
                                        End If
                                    End If
                                Case Classes.ACTION_TYPE.TIMER
                                    Dim timerAct As Classes.EvACT_TIMER = CType(tmp, Classes.EvACT_TIMER)
                                    Dim days As Integer = Convert.ToInt32(parts("days"))
                                    Dim hours As Integer = Convert.ToInt32(parts("hours"))
                                    Dim minutes As Integer = Convert.ToInt32(parts("minutes"))
                                    Dim seconds As Integer = Convert.ToInt32(parts("seconds"))
                                    Dim timerAction As String = parts("timer_action")
                                    Dim timerName As String = parts("timer_name")
                                    If Not timerAct Is Nothing Then
                                        If Not StringIsNullOrEmpty(timerName) Then timerAct.TimerName = timerName
                                        If Not StringIsNullOrEmpty(timerAction) Then timerAct.TimerAction = CType(timerAction, Classes.EvACT_TIMER.TIMER_ACTION_TYPE)
                                        ' The reset span is set only when "days" is posted and
                                        ' timer_action is exactly "1".
                                        If Not StringIsNullOrEmpty(parts("days")) AndAlso timerAction = "1" Then timerAct.TimerActionResetTo = New TimeSpan(days, hours, minutes, seconds)
                                    End If
                                Case Classes.ACTION_TYPE.COUNTER
                                    Dim counterAct As Classes.EvACT_COUNTER = CType(tmp, Classes.EvACT_COUNTER)
                                    Dim counterAction As String = parts("counter_action")
                                    Dim counterName As String = parts("counter_name")
                                    ' Converted before the null check, so a missing value becomes
                                    ' 0 and is still assigned.
                                    Dim counterValue As Double = Convert.ToDouble(parts("counter_value"))
                                    If Not counterAct Is Nothing Then
                                        If Not StringIsNullOrEmpty(counterName) Then counterAct.CounterName = counterName
                                        If Not StringIsNullOrEmpty(counterAction) Then counterAct.CounterAction = CType(counterAction, Classes.EvACT_COUNTER.COUNTER_ACTION_TYPE)
                                        counterAct.CounterActionValue = counterValue
                                    End If
                                Case Classes.ACTION_TYPE.SEND_EMAIL
                                    Dim emailAct As Classes.EvACT_SEND_EMAIL = CType(tmp, Classes.EvACT_SEND_EMAIL)
                                    ' Every field is assigned directly, so a missing key sets
                                    ' Nothing.
                                    emailAct.email_to = parts("email_to")
                                    emailAct.email_cc = parts("email_cc")
                                    emailAct.email_bcc = parts("email_bcc")
                                    emailAct.email_subject = parts("email_subject")
                                    emailAct.email_body = parts("email_body")
                                    emailAct.email_attachment = parts("email_attachment")
                                Case Classes.ACTION_TYPE.RECORD_VIDEO
                                    ' Applied only when "camera_mac" is posted. The duration
                                    ' defaults to 10 unless "record_duration" is posted.
                                    If Not StringIsNullOrEmpty(parts("camera_mac")) Then
                                        Dim cameraMac As String = parts("camera_mac")
                                        Dim duration As Integer = 10
                                        If Not StringIsNullOrEmpty(parts("record_duration")) Then duration = Convert.ToInt32(parts("record_duration"))
                                        Dim videoAct As Classes.EvACT_RECORD_VIDEO = CType(tmp, Classes.EvACT_RECORD_VIDEO)
                                        videoAct.CameraMac = cameraMac
                                        videoAct.RecordDurationSeconds = duration
                                    End If
                                Case Classes.ACTION_TYPE.PLAYAUDIOFILE
                                    Try
                                        Dim audioAct As Classes.EvACT_PLAYAUDIOFILE = CType(tmp, Classes.EvACT_PLAYAUDIOFILE)
                                        audioAct.file_to_play = FixPath(parts("file_to_play"))
                                        Dim manualClient As String = parts("manual_client_name")
                                        audioAct.audio_wait = False
                                        If Not StringIsNullOrEmpty(parts("check_audio_wait")) Then audioAct.audio_wait = True
                                        audioAct.SCListReset()
                                        Dim clients As List(Of Classes.clsSpeakerClientInfo) = GetSpeakerClientList()
                                        For keyIndex As Integer = 0 To parts.Count - 1
                                            name = parts.GetKey(keyIndex)
                                            Try
                                                valString = parts(name).Trim
                                            Catch ex As Exception
                                                Continue For
                                            End Try
                                            If StringIsNullOrEmpty(name) Then Continue For
                                            ' Unlike SPEAK, every key containing ":" becomes a
                                            ' destination, whatever its value.
                                            If name.Contains(":") Then
                                                Dim client As New Classes.clsSpeakerClientInfo
                                                client.Host = name.Substring(0, name.IndexOf(":")).Trim
                                                client.Instance = name.Substring(name.IndexOf(":") + 1).Trim
                                                audioAct.AddDestination(client)
                                            End If
                                        Next
                                        If manualClient IsNot Nothing AndAlso manualClient <> "" Then
                                            If Not manualClient.Contains(":") Then
                                                pageCommands.Add("popwarningmessage", "Speaker Client name must be in the format HOST:INSTANCE.")
                                            Else
                                                Dim client As New Classes.clsSpeakerClientInfo
                                                client.Host = manualClient.Substring(0, manualClient.IndexOf(":"))
                                                client.Instance = manualClient.Substring(manualClient.IndexOf(":") + 1)
                                                audioAct.AddDestination(client)
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try
                                Case Classes.ACTION_TYPE.RUN_EVENT
                                    Try
                                        Dim runAct As Classes.EvACT_RUN_EVENT = CType(tmp, Classes.EvACT_RUN_EVENT)
                                        ' Check_Conditions and RunInSequence are cleared, then set
                                        ' again when their checkboxes are present. A failure
                                        ' anywhere in this block is swallowed.
                                        runAct.run_event_ref = Convert.ToInt32(parts("run_event_ref"))
                                        runAct.Delay_Time = New TimeSpan(CInt(parts("hours")), CInt(parts("minutes")), CInt(parts("seconds")))
                                        runAct.Check_Conditions = False
                                        If Not StringIsNullOrEmpty(parts("check_conditions")) Then runAct.Check_Conditions = True
                                        runAct.RunInSequence = False
                                        If Not StringIsNullOrEmpty(parts("run_in_sequence")) Then runAct.RunInSequence = True
                                    Catch ex As Exception

                                    End Try
                                Case Classes.ACTION_TYPE.eMail_COMMAND
                                    Try
                                        Dim emailCmd As Classes.EvACT_eMail_COMMAND = CType(tmp, Classes.EvACT_eMail_COMMAND)
                                        emailCmd.Enabled = False
                                        If Not StringIsNullOrEmpty(parts("email_enabled")) Then emailCmd.Enabled = True
                                    Catch ex As Exception

                                    End Try
                                Case Classes.ACTION_TYPE.LAUNCH
                                    Try
                                        Dim launchAct As Classes.EvACT_LAUNCH = CType(tmp, Classes.EvACT_LAUNCH)
                                        launchAct.launch_application = parts("command")
                                        launchAct.launch_application_params = parts("parameters")
                                    Catch ex As Exception

                                    End Try
                                Case Classes.ACTION_TYPE.CANCEL_EVENT
                                    Try
                                        Dim cancelAct As Classes.EvACT_CANCEL_EVENT = CType(tmp, Classes.EvACT_CANCEL_EVENT)
                                        Dim cancelRef As Integer = Convert.ToInt32(parts("evref"))
                                        ' -2 means cancel any event: Cancel_ANY_Event is set and
                                        ' the ref is stored as -2. Any other number is the ref of
                                        ' one specific event.
                                        If cancelRef = -2 Then
                                            cancelAct.Cancel_ANY_Event = True
                                            cancelAct.Cancel_evRef = -2
                                        Else
                                            cancelAct.Cancel_ANY_Event = False
                                            cancelAct.Cancel_evRef = cancelRef
                                        End If
                                    Catch ex As Exception

                                    End Try
                                Case Classes.ACTION_TYPE.REM_DEL_EVENT
                                    Try
                                        Dim removeAct As Classes.EvACT_REM_DEL_EVENT = CType(tmp, Classes.EvACT_REM_DEL_EVENT)
                                        Dim removeRef As Integer = Convert.ToInt32(parts("evref"))
                                        removeAct.evRef_Remove = removeRef
                                    Catch ex As Exception

                                    End Try
                                Case Classes.ACTION_TYPE.CHANGE_AUDIO
                                    Try
                                        Dim audioAct As Classes.EvACT_CHANGE_AUDIO = CType(tmp, Classes.EvACT_CHANGE_AUDIO)
                                        audioAct.audio_value = Convert.ToInt32(parts("audio_action"))
                                        audioAct.SCListReset()
                                        Dim clients As List(Of Classes.clsSpeakerClientInfo) = GetSpeakerClientList()
                                        For keyIndex As Integer = 0 To parts.Count - 1
                                            name = parts.GetKey(keyIndex)
                                            Try
                                                valString = parts(name).Trim
                                            Catch ex As Exception
                                                Continue For
                                            End Try
                                            If StringIsNullOrEmpty(name) Then Continue For
                                            If name.Contains(":") Then
                                                For Each client As Classes.clsSpeakerClientInfo In clients
                                                    Dim clientName As String = client.Host & ":" & client.Instance
                                                    If clientName = name Then audioAct.AddDestination(client)
                                                Next
                                            End If
                                        Next
                                    Catch ex As Exception

                                    End Try
                                Case Classes.ACTION_TYPE.PLUGIN
                                    Try
                                        Dim pluginAct As Classes.EvACT_PLUGIN = CType(tmp, Classes.EvACT_PLUGIN)
                                        ' Plugin actions read their own fields from the whole
                                        ' query string.
                                        tmp.ProcessPostUI(querystring, index)
                                    Catch ex As Exception

                                    End Try
                                Case Classes.ACTION_TYPE.SCRIPT
                                    Try
                                        Dim scriptAct As Classes.EvACT_SCRIPT = CType(tmp, Classes.EvACT_SCRIPT)
                                        Dim scriptFile As String = parts("script_file")
                                        ' A new script name must resolve inside the scripts folder
                                        ' and must not exist yet. Either failure shows a warning
                                        ' and leaves EventPost before any save.
                                        If Not StringIsNullOrEmpty(parts("new_script")) Then
                                            Dim newScript As String = parts("new_script")
                                            If newScript <> "" Then
                                                If Not IsPathInsideFolder(FixPath(Scheduler.Global_Vars2.gExePath & "\scripts"), FixPath(Scheduler.Global_Vars2.gExePath & "\scripts\" & newScript)) Then
                                                    pageCommands.Add("popwarningmessage", "Script name is not valid, pick a different name.")
                                                    Exit Sub
                                                End If
                                                If System.IO.File.Exists(Scheduler.Global_Vars2.gExePath & "\scripts\" & newScript) Then
                                                    pageCommands.Add("popwarningmessage", "Script exists, pick a different name.")
                                                    Exit Sub
                                                End If
                                                scriptFile = newScript
                                                Dim scriptPath As String = FixPath(Scheduler.Global_Vars2.gExePath & "\scripts\" & scriptFile)
                                                ' The stub written depends on the extension: .txt,
                                                ' .vb, .cs or .js. Any other extension writes no
                                                ' file, but the name is still stored below.
                                                If scriptFile.EndsWith(".txt") Then
                                                    System.IO.File.WriteAllText(scriptPath, "sub main" & vbCrLf & "End Sub" & vbCrLf)
                                                ElseIf scriptFile.EndsWith(".vb") Then
                                                    System.IO.File.WriteAllText(scriptPath, "Sub Main(parm as object)" & vbCrLf & "End Sub" & vbCrLf)
                                                ElseIf scriptFile.EndsWith(".cs") Then
                                                    System.IO.File.WriteAllText(scriptPath, "public Object Main(Object[] parm) {" & vbCrLf & "return null;" & vbCrLf & "}" & vbCrLf)
                                                ElseIf scriptFile.EndsWith(".js") Then
                                                    System.IO.File.WriteAllText(scriptPath, "function Main(parm)" & vbCrLf & "{" & vbCrLf & "}" & vbCrLf)
                                                End If
                                            End If
                                        End If
                                        ' Method and parameters are kept when not posted, while
                                        ' the two checkboxes are cleared and then set from their
                                        ' presence.
                                        If Not StringIsNullOrEmpty(parts("script_method")) Then scriptAct.ScriptMethod = parts("script_method")
                                        If Not StringIsNullOrEmpty(parts("script_parms")) Then scriptAct.ScriptParms = parts("script_parms")
                                        scriptAct.script_wait = False
                                        If Not StringIsNullOrEmpty(parts("script_wait")) Then scriptAct.script_wait = True
                                        scriptAct.script_single_instance = False
                                        If Not StringIsNullOrEmpty(parts("script_single_instance")) Then scriptAct.script_single_instance = True
                                        If Not StringIsNullOrEmpty(scriptFile) Then scriptAct.mvarScript = scriptFile
                                        ' A posted "script_command" is applied after the file name
                                        ' and so replaces it.
                                        If Not StringIsNullOrEmpty(parts("script_command")) Then scriptAct.mvarScript = parts("script_command")
                                    Catch ex As Exception

                                    End Try
                                Case Classes.ACTION_TYPE.NOTIFICATION
                                    Dim notifyAct As Classes.EvACT_NOTIFICATION = CType(tmp, Classes.EvACT_NOTIFICATION)
                                    notifyAct.mvarNotificationTitle = parts("n_title")
                                    notifyAct.mvarNotificationMessage = parts("n_message")
                            End Select
                            ' Unconfigured is cleared only when ActionConfigured is true. The save
                            ' is queued in either case once the fields were read.
                            If tmp.ActionConfigured Then tmp.Misc_Clear(Classes.evActMISC.Unconfigured)
                            result2 = True
                        Else
                            ' The action was not Unconfigured, so it is only flagged: no fields
                            ' are read and no save is queued.
                            tmp.Misc_Set(Classes.evActMISC.Unconfigured)
                        End If
                        UpdateActionDIV(state, evRef, grpact)
                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' select_trigger: sets or changes the type of a trigger or condition chosen from a
            ' type list. There is no Try, so a failed lookup or conversion throws out of
            ' EventPost.
            Case "select_trigger"

                Dim eventC As Classes.EventClass = Nothing
                Dim eventGroupC As Classes.EventGroup = Nothing
                Dim newTrig As Integer = 1

                Dim newPlugName As String = ""
                Dim newInstance As String = ""
                valString = parts("value")
                Dim newValueType As Integer

                ' - ":" cannot be in a control name, so it is only set by the server.
                ' - our trig for plugin specific value is now passed like this:
                'trig_0_55_5 for device trig since 230,  or trig_name:instance_5_2
                If valString.Contains("_") Then
                    'find the first"_" from the end, all remaining will be trigger number
                    Dim indexpos = valString.LastIndexOf("_")
                    ' Plugin entries end in "_" plus a number. Example: "Pool:2_5" gives plugin
                    ' "Pool", instance "2" and number 5, while "Pool_5" gives plugin "Pool" with
                    ' no instance.
                    Dim plugAndInstance As String = valString.Substring(0, indexpos)
                    If plugAndInstance.Contains(":") Then
                        newPlugName = MidString(plugAndInstance, 1, ":").Trim
                        newInstance = MidString(plugAndInstance, 2, ":").Trim
                    Else
                        newPlugName = plugAndInstance.Trim
                    End If
                    'get the trigger number off the end 1 to ???
                    newTrig = Convert.ToInt32(valString.Substring(indexpos + 1))
                    newValueType = Classes.TRIGGER_TYPE.TYPE_PLUGIN
                Else
                    ' A plain value is the trigger type, and newTrig stays 1 for it.
                    newValueType = Convert.ToInt32(parts("value"))
                End If

                'are we on a global condition?
                Dim grpcond As Boolean = False
                Try
                    grpcond = Convert.ToBoolean(parts("grpcond"))
                Catch ex As Exception

                End Try
                Dim actcond As Boolean = False
                Try
                    actcond = Convert.ToBoolean(parts("actcond"))
                Catch ex As Exception

                End Try
                Dim newIndex As Integer
                Dim newGroupIndex As Integer
                ' A missing index or group index counts as 0.
                If StringIsNullOrEmpty(parts("index")) Then newIndex = 0 Else newIndex = Convert.ToInt32(parts("index"))
                If StringIsNullOrEmpty(parts("groupindex")) Then newGroupIndex = 0 Else newGroupIndex = Convert.ToInt32(parts("groupindex"))
                Dim changeTriggerType As Boolean = False
                Dim actuallyNew As Boolean = False
                Dim tmp As Classes.EvTrig_BASE

                If (grpcond = True) Then
                    eventGroupC = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef)
                    tmp = eventGroupC.GlobalConditions.GetOne(newIndex, newGroupIndex)
                Else
                    eventC = Scheduler.Global_Vars2.EventManager.GetEvent(evRef)
                    If actcond = True Then
                        tmp = eventC.ConditionalActions(newGroupIndex).GetOneCondition(newIndex)
                    Else
                        tmp = eventC.Triggers.GetOne(newIndex, newGroupIndex)
                    End If

                End If
                If tmp IsNot Nothing Then


                    ' A plugin type always counts as a change. Because newTrig stays 1 for plain
                    ' types, an existing trigger of the same type whose sub-type is not 1 also
                    ' counts as a change.
                    If newValueType = Classes.TRIGGER_TYPE.TYPE_PLUGIN Or Not tmp.TriggerType = newValueType Or Not newTrig = tmp.TriggerSubType Then
                        changeTriggerType = True
                    End If
                Else

                    'it doesn't exist yet, so just create a new one.
                    actuallyNew = True
                End If

                ' If the trigger exists it is removed, and a new one is added later at the same
                ' index. If it is missing, the new one goes to position 0. With the same type and
                ' sub-type nothing changes, and only the redraw runs.
                If changeTriggerType Or actuallyNew Then

                    'remove it, then add it back in to satisfy HSPI->HSAPI actionList tree structure.
                    If changeTriggerType Then
                        If (grpcond = True) Then
                            eventGroupC.GlobalConditions.RemoveAt(newIndex, newGroupIndex)
                        Else
                            If actcond = True Then
                                eventC.ConditionalActions(newGroupIndex).RemoveConditionAt(newIndex)
                            Else
                                eventC.Triggers.RemoveAt(newIndex, newGroupIndex)
                            End If

                        End If
                    End If

                    tmp = Scheduler.Global_Vars2.EventManager.CreateTrigger(newValueType)

                    ' Choosing a recurring trigger on an event also sets the event's NoLog flag.
                    If tmp.TriggerType = Classes.TRIGGER_TYPE.RECURRING AndAlso eventC IsNot Nothing Then eventC.Misc_Set(Classes.evMISC.NoLog)

                    tmp.Misc_Set(Classes.evTrigMISC.Unconfigured)
                    tmp.Misc_Clear(Classes.evTrigMISC.Disabled)
                    tmp.TriggerGroupID = newGroupIndex

                    'make sure the new number is not left from the old trigger
                    tmp.TriggerSubType = -1

                    'make sure we tell the event it belongs to the trigger...
                    If grpcond = False Then tmp.evRef = eventC.evRef

                    If newValueType = Classes.TRIGGER_TYPE.TYPE_PLUGIN Then
                        Dim newTrigg As Classes.EvTrig_PLUGIN = Nothing
                        newTrigg = CType(tmp, Classes.EvTrig_PLUGIN)
                        If Not grpcond Then newTrigg.mvarTI.evRef = eventC.evRef
                        newTrigg.mvarTI.TANumber = newTrig
                        newTrigg.mvarPIName = newPlugName
                        newTrigg.mvarPIInstance = newInstance
                    End If

                    ' Group conditions and action conditions are always flagged as conditions.
                    ' Event triggers keep whatever Condition CreateTrigger gave them.
                    If grpcond = True Then

                        tmp.Condition = True
                        If changeTriggerType Then
                            eventGroupC.GlobalConditions.Add(tmp, newIndex)
                        Else
                            eventGroupC.GlobalConditions.Add(tmp, 0)
                        End If
                    Else
                        If actcond = True Then
                            tmp.Condition = True
                            If changeTriggerType Then
                                eventC.ConditionalActions(newGroupIndex).AddCondition(tmp, newIndex)
                            Else
                                eventC.ConditionalActions(newGroupIndex).AddCondition(tmp, 0)
                            End If
                        Else
                            If changeTriggerType Then
                                eventC.Triggers.Add(tmp, newIndex)
                            Else
                                eventC.Triggers.Add(tmp, 0)
                            End If
                        End If

                    End If


                Else

                End If


                ' select_trigger queues no save.
                If actcond = True Then
                    UpdateActionDIV(state, evRef, grpcond)
                Else
                    UpdateTriggerDIV(state, evRef, grpcond)
                End If

            ' update_jui_trig: passes the whole query string to a plugin trigger's ProcessPostUI.
            ' A non-empty reply is shown as a warning with no redraw, and an empty reply redraws.
            ' No save is queued.
            Case "update_jui_trig"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))
                    Dim grpcond As Boolean = False
                    Dim actcond As Boolean
                    Dim tmp As Classes.EvTrig_PLUGIN
                    Try
                        grpcond = Convert.ToBoolean(parts("grpcond"))
                    Catch ex As Exception

                    End Try
                    actcond = False
                    Try
                        actcond = Convert.ToBoolean(parts("actcond"))
                    Catch ex As Exception

                    End Try
                    tmp = Scheduler.Global_Vars2.EventManager.GetTrigger(evRef, index, groupindex, grpcond, actcond)
                    If Not tmp Is Nothing Then

                        Dim reply1 As String = tmp.ProcessPostUI(querystring, index)

                        If Not reply1 = "" Then
                            pageCommands.Add("popwarningmessage", $"Error while processing JUI trigger update: {reply1}")
                        Else
                            If actcond Then
                                UpdateActionDIV(state, evRef, grpcond)
                            Else
                                UpdateTriggerDIV(state, evRef, grpcond)
                            End If
                        End If

                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' save_jui_trig: same as update_jui_trig, but on success it clears Unconfigured when
            ' TriggerConfigured is true and queues a save.
            Case "save_jui_trig"


                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))
                    Dim grpcond As Boolean = False
                    Try
                        grpcond = Convert.ToBoolean(parts("grpcond"))
                    Catch ex As Exception

                    End Try
                    Dim actcond As Boolean = False
                    Try
                        actcond = Convert.ToBoolean(parts("actcond"))
                    Catch ex As Exception

                    End Try
                    Dim tmp As Classes.EvTrig_PLUGIN = Scheduler.Global_Vars2.EventManager.GetTrigger(evRef, index, groupindex, grpcond, actcond)
                    If Not tmp Is Nothing Then

                        Dim reply1 As String = tmp.ProcessPostUI(querystring, index)

                        If Not reply1 = "" Then
                            pageCommands.Add("popwarningmessage", $"Error while processing JUI trigger save: {reply1}")
                        Else
                            If tmp.TriggerConfigured Then tmp.Misc_Clear(Classes.evTrigMISC.Unconfigured)
                            result2 = True
                            If actcond Then
                                UpdateActionDIV(state, evRef, grpcond)
                            Else
                                UpdateTriggerDIV(state, evRef, grpcond)
                            End If

                        End If

                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' update_jui_act: the action counterpart of update_jui_trig. "groupindex" is read even
            ' for group actions, where it is not used.
            Case "update_jui_act"
                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try
                    Dim tmp As Classes.EvACT_PLUGIN = Nothing
                    If grpact Then tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(index) Else tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupindex).GetOne(index)
                    If Not tmp Is Nothing Then

                        Dim reply1 As String = tmp.ProcessPostUI(querystring, index)

                        If Not reply1 = "" Then
                            pageCommands.Add("popwarningmessage", $"Error while processing JUI action update: {reply1}")
                        Else
                            UpdateActionDIV(state, evRef, grpact)
                        End If

                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

            ' save_jui_act: same as update_jui_act, but on success it clears Unconfigured when
            ' ActionConfigured is true and queues a save.
            Case "save_jui_act"

                Try
                    Dim index As Integer = Convert.ToInt32(parts("index"))
                    Dim groupindex As Integer = Convert.ToInt32(parts("groupindex"))
                    Dim grpact As Boolean = False
                    Try
                        grpact = Convert.ToBoolean(parts("grpact"))
                    Catch ex As Exception

                    End Try
                    Dim tmp As Classes.EvACT_PLUGIN = Nothing
                    If grpact Then tmp = Scheduler.Global_Vars2.EventManager.GetEvGroup(evRef).GlobalActions.GetOne(index) Else tmp = Scheduler.Global_Vars2.EventManager.GetEvent(evRef).ConditionalActions(groupindex).GetOne(index)
                    If Not tmp Is Nothing Then

                        Dim reply1 As String = tmp.ProcessPostUI(querystring, index)

                        If Not reply1 = "" Then
                            pageCommands.Add("popwarningmessage", $"Error while processing JUI action save: {reply1}")
                        Else
                            If tmp.ActionConfigured Then tmp.Misc_Clear(Classes.evActMISC.Unconfigured)
                            result2 = True
                            UpdateActionDIV(state, evRef, grpact)
                        End If

                    End If
                Catch ex As Exception
                    pageCommands.Add("REFRESH", "TRUE")
                End Try

        End Select

        ' One save request for evRef. In the group-level cases, evRef is the group reference.
        If result2 Then
            Global_Vars2.HSDB.QueueEventSave(Classes.DBDoWhat.SaveSingleEvent, evRef)
        End If

    End Sub

    ''' <summary>
    ''' Returns True when candidate resolves to a path below folder. Both arguments go through
    ''' GetFullPath, so relative parts and ".." segments are resolved before the comparison.
    ''' </summary>
    Private Shared Function IsPathInsideFolder(ByVal folder As String, ByVal candidate As String) As Boolean
        ' Trailing separators are trimmed and exactly one is added, so "C:\app\Media" becomes
        ' "C:\app\Media\". Because of this, "C:\app\Media2\a.wav" does not match, and the folder
        ' itself, "C:\app\Media", returns False. The comparison ignores letter case.
        Dim baseFull As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim candidateFull As String = Path.GetFullPath(candidate)
        Return candidateFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
    End Function
End Class


End Namespace
