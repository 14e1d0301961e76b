#Region "Imports"

Imports System.Threading
Imports System.Collections.Concurrent
Imports Scheduler.Classes
Imports Scheduler
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Logging
Imports HomeSeer.PluginSdk.Systems
Imports SyvoNia.AlvoTra

#End Region

Namespace SyvoNia
Partial Module Trigger

    ''' <summary>
    ''' The single evaluator thread that runs EventTriggerEvalDequeueTh. StartEventThreads replaces
    ''' it only when it is Nothing or no longer alive, so repeated calls never leave two evaluators
    ''' draining the same queues.
    ''' </summary>
    Friend EventTriggerEvalThread As Thread

    Friend MREV_EventActionDone_EV As New ManualResetEvent(True)

    Friend AREV_EventQueued_EV As New AutoResetEvent(False)

    ''' <summary>
    ''' Wake-up signal for the evaluator. TriggerEvalEnqueue sets it after each enqueue, and one
    ''' WaitOne both releases the thread and resets the signal. Several enqueues before a wait
    ''' therefore collapse into one wake-up, which loses nothing because each wake-up drains both
    ''' queues completely.
    ''' </summary>
    Friend AREV_TriggerEvaluator_EV As New AutoResetEvent(False)


    ''' <summary>
    ''' Safe to call more than once. The queues are created only when missing, so reports already
    ''' queued survive a restart of the thread. A new thread is made only when none exists or the
    ''' earlier one has ended, for example after a ThreadAbortException ended its loop. Errors are
    ''' logged and not thrown.
    ''' </summary>
    Public Sub StartEventThreads()

        Dim first_start As Boolean
        Dim new_thread As Boolean

        Try

            first_start = False
            new_thread = False

            If gEventTriggerEvalQueue Is Nothing Then gEventTriggerEvalQueue = New ConcurrentQueue(Of clsEventTriggerEval_BASE)
            If gEventTriggerEvalPriorityQueue Is Nothing Then gEventTriggerEvalPriorityQueue = New ConcurrentQueue(Of clsEventTriggerEval_BASE)

            If EventTriggerEvalThread Is Nothing Then
                new_thread = True
            Else
                If Not EventTriggerEvalThread.IsAlive Then
                    new_thread = True
                End If
            End If
            If new_thread Then
                EventTriggerEvalThread = New Thread(New ThreadStart(AddressOf EventTriggerEvalDequeueTh))
                ' The name embeds the start time down to the ten-thousandth of a second, so a
                ' restarted evaluator has a different name from the thread it replaces.
                EventTriggerEvalThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Event Trigger Evaluator"
                EventTriggerEvalThread.Start()
            End If

        Catch ex As Exception
            WriteMon("Error", "Error starting the EventThreads, " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The trigger evaluator: waits for TriggerEvalEnqueue's signal (or 1 s), then hands every queued report to
    ''' ProcessEventTriggerEvalItem, the priority queue first. Ends at shutdown.
    ''' </summary>
    Private Sub EventTriggerEvalDequeueTh()
        ' Reused on every pass. TryDequeue fills it only on success, and it is handed on only
        ' after a successful dequeue, so a stale value is never processed twice.
        Dim TrigEval As Classes.clsEventTriggerEval_BASE = Nothing
        Do
            Try
                If gInShutDown Then Exit Do
                ' Returns on the enqueue signal or after one second, whichever comes first. The
                ' timeout means a report whose signal was already consumed is still picked up
                ' within a second, and the shutdown flag is rechecked at least once a second.
                AREV_TriggerEvaluator_EV.WaitOne(1000)
                ' Drains until both queues are empty. The priority queue is tried on every pass,
                ' so a priority report that arrives while normal reports are being worked through
                ' is handled before the next normal one. Reports are processed one at a time on
                ' this thread, in queue order.
                Do
                    If gInShutDown Then Exit Do
                    If gEventTriggerEvalPriorityQueue IsNot Nothing AndAlso gEventTriggerEvalPriorityQueue.TryDequeue(TrigEval) Then
                    ElseIf gEventTriggerEvalQueue IsNot Nothing AndAlso gEventTriggerEvalQueue.TryDequeue(TrigEval) Then
                    Else
                        Exit Do
                    End If
                    ProcessEventTriggerEvalItem(TrigEval)
                Loop
            Catch exta As ThreadAbortException
                ' A thread abort ends the evaluator. Any other exception is logged and the outer
                ' loop goes back to waiting, so one bad report does not stop later evaluations.
                Exit Do
            Catch ex As Exception
                WriteMon("Error", "In the event trigger evaluator: " & ex.Message)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Dispatches one trigger report by its type. Most branches follow the same pattern. They fetch
    ''' the events that have such a trigger and skip any event that is already executing, that
    ''' should not run during catch-up, or that is inside its retrigger period. Each configured main
    ''' trigger of the matching type is then tested with TriggerTrue, and the rest of its group with
    ''' TriggerEval_REMAINING. The first trigger that passes enqueues the event and stops the scan
    ''' of that event's triggers, so one report queues a given event at most once. An exception is
    ''' logged with the report type and ends the whole report.
    ''' </summary>
    Private Sub ProcessEventTriggerEvalItem(TrigEval As Classes.clsEventTriggerEval_BASE)

        If TrigEval Is Nothing Then Exit Sub

        Dim etevt As String = ""
        Dim ev As EventClass = Nothing

        Try

            ' Captured before the Select so that the error messages in the catch block can name
            ' the report type.
            etevt = TrigEval.EventTriggerEvalType.ToString

            Select Case TrigEval.EventTriggerEvalType

                Case TRIGGER_TYPE.trigDateDay

                    ' Assigning the base report to the derived variable is a narrowing conversion
                    ' checked at run time. A report whose class does not match its
                    ' EventTriggerEvalType throws here, and the outer catch logs it.
                    Dim eval_data As clsEventTriggerEval_DATE_DAY = TrigEval

                    Dim events As List(Of EventClass)
                    Dim tgd As EvTrig_DATE_DAY = Nothing

                    events = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.trigDateDay)
                    ' If no event has this trigger type, there is nothing to test and the report
                    ' is dropped.
                    If events Is Nothing Then Exit Sub
                    If events.Count < 1 Then Exit Sub

                    ' Three guards run before any trigger test. An event that is already executing
                    ' is not started again. During catch-up, only events marked DoesCatchup are
                    ' considered. RetriggerChkOK rejects an event still inside its retrigger
                    ' period, measured against the report's TimeVal rather than the current clock.
                    For Each ev In events
                        If ev Is Nothing Then Continue For
                        'Check MISC SECTION
                        If ev.MiscCheck(evMISC.CurrentlyExecuting) Then Continue For
                        If gCatchingUp And Not ev.MiscCheck(evMISC.DoesCatchup) Then Continue For 'IF WE ARE CATCHING UP AND EVENT DOES NOT NEED TO CATCH UP, MOVE ON
                        If ev.RetriggerChkOK(eval_data.TimeVal) = False Then Continue For 'IF OUT OF RETRIGGER PERIOD, MOVE ON

                        ' Only main triggers can start an event. The other triggers in the same
                        ' group act as conditions and are checked afterwards by
                        ' TriggerEval_REMAINING.
                        Dim triggers() As EvTrig_BASE = ev.Triggers.GetAllMains
                        If triggers Is Nothing Then Continue For
                        If triggers.Count < 1 Then Continue For

                        For Each etdd As EvTrig_BASE In triggers
                            If etdd Is Nothing Then Continue For
                            If etdd.TriggerType <> TRIGGER_TYPE.trigDateDay Then Continue For
                            ' The conversion to the derived trigger class throws if the object is
                            ' of another class. The catch turns that into Nothing, so the trigger
                            ' is skipped instead of the whole report being ended.
                            Try
                                tgd = etdd
                            Catch
                                tgd = Nothing
                            End Try
                            If tgd Is Nothing Then Continue For
                            ' A trigger that is not fully configured never fires.
                            If tgd.TriggerConfigured = False Then Continue For

                            'Check the trigger condition and device values
                            If tgd.TriggerTrue(TimeVal:=eval_data.TimeVal) = True Then
                                ' TriggerGroupID selects the group whose other triggers must also
                                ' hold. A negative group ID is rejected there, so such a trigger
                                ' never enqueues its event.
                                If TriggerEval_REMAINING(eval_data.TimeVal, ev, tgd.TriggerGroupID) = True Then
                                    EventEnqueue(ev, "Date/Day: " & eval_data.TimeVal.ToString, eval_data.TimeVal, eval_data.Host, eval_data.Phone_Line, eval_data.Voice_CMD)
                                    ' One enqueue per event per report, even when several of its
                                    ' main triggers would match.
                                    Exit For
                                End If
                            End If
                        Next
                    Next
                Case TRIGGER_TYPE.trigCount

                    Dim eval_data As clsEventTriggerEval_COUNTER = TrigEval

                    Dim events As List(Of EventClass)
                    Dim tgd As EvTrig_COUNTER = Nothing

                    ' Only events tied to the named counter are fetched, so the triggers of other
                    ' counters are not tested again for this report.
                    events = EventManager.GetEventsWithCounterTrigger(eval_data.CounterName)
                    If events Is Nothing Then Exit Sub

                    If events.Count > 0 Then
                        For Each ev In events
                            If ev Is Nothing Then Continue For
                            'Check MISC SECTION
                            If ev.MiscCheck(evMISC.CurrentlyExecuting) Then Continue For
                            If gCatchingUp And Not ev.MiscCheck(evMISC.DoesCatchup) Then Continue For 'IF WE ARE CATCHING UP AND EVENT DOES NOT NEED TO CATCH UP, MOVE ON
                            If ev.RetriggerChkOK(eval_data.TimeVal) = False Then Continue For 'IF OUT OF RETRIGGER PERIOD, MOVE ON

                            Dim triggers() As EvTrig_BASE = ev.Triggers.GetAllMains
                            If triggers Is Nothing Then Continue For
                            If triggers.Count < 1 Then Continue For

                            For Each etdd As EvTrig_BASE In triggers
                                If etdd Is Nothing Then Continue For
                                If etdd.TriggerType <> TRIGGER_TYPE.trigCount Then Continue For
                                Try
                                    tgd = etdd
                                Catch
                                    tgd = Nothing
                                End Try
                                If tgd Is Nothing Then Continue For
                                If tgd.TriggerConfigured = False Then Continue For

                                'Check the trigger condition and device values
                                If tgd.TriggerTrue = True Then
                                    If TriggerEval_REMAINING(eval_data.TimeVal, ev, tgd.TriggerGroupID) = True Then
                                        EventEnqueue(ev, "Counter: " & eval_data.CounterName, eval_data.TimeVal, eval_data.Host, eval_data.Phone_Line, eval_data.Voice_CMD)
                                        Exit For
                                    End If
                                End If
                            Next
                        Next
                    End If


                    'clear the new value set flag
                    Dim counters() As clsCOUNTER
                    ' Runs after every event for this report has been tested. It clears the
                    ' new-value flag on every counter, not just the one named in the report. If
                    ' fetching the counter list throws, the list is treated as absent.
                    Try
                        counters = EventManager.GetCounters
                    Catch
                        counters = Nothing
                    End Try
                    If Not counters Is Nothing Then
                        If counters.Count > 0 Then
                            For Each c As clsCOUNTER In counters
                                If c Is Nothing Then Continue For
                                c.Clear_New_Value_Set()
                            Next
                        End If
                    End If
                Case TRIGGER_TYPE.trigDevice

                    Dim eval_data As clsEventTriggerEval_DEVICE = TrigEval
                    ' Debug output is produced only when the DebugEventsGen bit is set in gDebug.
                    If (gDebug And DMess.DebugEventsGen) = DMess.DebugEventsGen Then
                        fDEBUG_EVENTS("ProcessEventTriggerEvalItem, device value change, ref,name: " & eval_data.dvRef.ToString & "," & DeviceName(eval_data.dvRef))
                    End If

                    Dim events As List(Of EventClass)
                    Dim tgd As EvTrig_DEVICE_VALUE = Nothing

                    ' Only events tied to this device reference are examined.
                    events = EventManager.GetEventsWithDeviceTrigger(eval_data.dvRef)
                    If events Is Nothing Then Exit Sub

                    If events.Count < 1 Then
                        Exit Sub
                    End If

                    For Each ev In events
                        If ev Is Nothing Then Continue For
                        'Check MISC SECTION
                        If ev.MiscCheck(evMISC.CurrentlyExecuting) Then Continue For
                        If gCatchingUp And Not ev.MiscCheck(evMISC.DoesCatchup) Then Continue For 'IF WE ARE CATCHING UP AND EVENT DOES NOT NEED TO CATCH UP, MOVE ON
                        If ev.RetriggerChkOK(eval_data.TimeVal) = False Then Continue For 'IF OUT OF RETRIGGER PERIOD, MOVE ON
                        Dim triggers() As EvTrig_BASE = ev.Triggers.GetAllMains
                        If triggers Is Nothing Then Continue For
                        If triggers.Count < 1 Then Continue For
                        For Each etdd As EvTrig_BASE In triggers
                            If etdd.TriggerType <> TRIGGER_TYPE.trigDevice Then Continue For
                            Try
                                tgd = etdd
                            Catch
                                tgd = Nothing
                            End Try
                            If tgd Is Nothing Then Continue For
                            If tgd.TriggerConfigured = False Then Continue For

                            'Check the trigger condition and device values
                            If tgd.TriggerTrue(eval_data.dvRef, eval_data.Old_Value, eval_data.New_Value, eval_data.Old_InvalidValue, eval_data.New_InvalidValue, eval_data.TimeVal) = True Then
                                ' The old and new values, their invalid flags and the time all
                                ' come from the report, not from the live device record.
                                If TriggerEval_REMAINING(eval_data.TimeVal, ev, tgd.TriggerGroupID) = True Then
                                    EventEnqueue(ev, "Device Value", eval_data.TimeVal, eval_data.Host, eval_data.Phone_Line, eval_data.Voice_CMD)
                                    Exit For
                                End If
                            End If
                        Next
                    Next

                    'Clear old value flags
                    Dim dv As DeviceClass = Nothing

                    ' Commits the reported change to the device record only after every event has
                    ' been tested. Conditions in CheckConditions read HSdevValue and NewDevValue
                    ' from this same record, so while they run they still see the stored value
                    ' next to the pending one. The record is keyed by "K" plus the reference, e.g.
                    ' reference 123 becomes key K123. A missing key leaves nothing to commit.
                    Try
                        dv = DeviceListSL.Item("K" & eval_data.dvRef.ToString)
                    Catch
                        dv = Nothing
                    End Try

                    If dv Is Nothing Then Exit Sub

                    ' The pending value and string become the current ones.
                    dv.HSdevValue = dv.NewDevValue
                    dv.HSdevString = dv.NewDevString

                    ' A device flagged SET_DOES_NOT_CHANGE_LAST_CHANGE keeps its previous
                    ' last-change time. Otherwise the last-change time becomes the report's
                    ' TimeVal, not the moment of this commit.
                    If dv.dvMISC_Check(Enums.dvMISC.SET_DOES_NOT_CHANGE_LAST_CHANGE) Then
                        'dont set the last changed time
                    Else
                        dv.HSLast_Change = eval_data.TimeVal
                    End If
                    ' Resets the changed flag so the next report starts from a clean state.
                    dv.ChangedValueORString = False

                Case Classes.TRIGGER_TYPE.trigPOP_MAIL

                    fDEBUG_EVENTS("Checking POP MAIL trigger")
                    Dim eval_data As clsEventTriggerEval_EMAIL = TrigEval

                    Dim events As List(Of EventClass)
                    Dim tgd As EvTrig_EMAIL = Nothing

                    events = EventManager.GetEventsWithTrigger(Classes.TRIGGER_TYPE.trigPOP_MAIL)
                    If events Is Nothing Then Exit Sub
                    If events.Count < 1 Then Exit Sub

                    For Each ev In events
                        If ev Is Nothing Then Continue For
                        'Check MISC SECTION
                        If ev.MiscCheck(evMISC.CurrentlyExecuting) Then Continue For
                        If gCatchingUp And Not ev.MiscCheck(evMISC.DoesCatchup) Then Continue For 'IF WE ARE CATCHING UP AND EVENT DOES NOT NEED TO CATCH UP, MOVE ON
                        If ev.RetriggerChkOK(eval_data.TimeVal) = False Then Continue For 'IF OUT OF RETRIGGER PERIOD, MOVE ON
                        ' Unlike the other branches, this one takes every POP mail trigger of the
                        ' event from GetAllOf, not only its main triggers.
                        Dim triggers As List(Of EvTrig_BASE) = ev.Triggers.GetAllOf(TRIGGER_TYPE.trigPOP_MAIL)
                        If triggers Is Nothing Then Continue For
                        If triggers.Count < 1 Then Continue For

                        For Each etdd As EvTrig_BASE In triggers
                            If etdd Is Nothing Then Continue For
                            If etdd.TriggerType <> TRIGGER_TYPE.trigPOP_MAIL Then Continue For
                            Try
                                tgd = etdd
                            Catch
                                tgd = Nothing
                            End Try
                            If tgd Is Nothing Then Continue For
                            If tgd.TriggerConfigured = False Then Continue For
                            'Check the trigger condition and device values
                            If tgd.TriggerTrue(eval_data.mEntry, eval_data.TimeVal) = True Then
                                ' The mail entry and the report time decide the trigger; the rest
                                ' of the group must then hold as usual.
                                If TriggerEval_REMAINING(eval_data.TimeVal, ev, tgd.TriggerGroupID) = True Then
                                    EventEnqueue(ev, "E-Mail Received", eval_data.TimeVal, eval_data.Host, eval_data.Phone_Line, eval_data.Voice_CMD)
                                    Exit For
                                End If
                            End If
                        Next
                    Next
                    fDEBUG_EVENTS("Done Checking POP MAIL trigger")

                Case TRIGGER_TYPE.trigMANUAL

                    ' A manual report names its event directly. The event is enqueued with no
                    ' executing, catch-up, retrigger or trigger-group checks in this branch. An
                    ' unknown or failing reference ends the report quietly.
                    Dim eval_data As clsEventTriggerEval_MANUAL = TrigEval
                    ev = Nothing

                    Try
                        ev = EventManager.GetEvent(eval_data.evRef)
                    Catch
                        ev = Nothing
                    End Try
                    If ev Is Nothing Then Exit Sub
                    EventEnqueue(ev, "Manually Triggered", eval_data.TimeVal, eval_data.Host, eval_data.Phone_Line, eval_data.Voice_CMD)

                Case TRIGGER_TYPE.trigPLUGIN

                    ' A plugin report carries the trigger that fired and its event reference, so
                    ' only that one event is examined, and the usual guards end the report rather
                    ' than skip to the next event.
                    Dim eval_data As clsEventTriggerEval_PLUGIN = TrigEval
                    Dim evtr As EvTrig_PLUGIN = Nothing
                    ev = Nothing
                    Try
                        ev = EventManager.GetEvent(eval_data.PlugTrigger.evRef)
                    Catch ex As Exception
                        ev = Nothing
                    End Try
                    If ev Is Nothing Then Exit Sub
                    'Check MISC SECTION
                    If ev.MiscCheck(evMISC.CurrentlyExecuting) Then Exit Sub
                    If gCatchingUp And Not ev.MiscCheck(evMISC.DoesCatchup) Then Exit Sub 'IF WE ARE CATCHING UP AND EVENT DOES NOT NEED TO CATCH UP, MOVE ON
                    If ev.RetriggerChkOK(eval_data.TimeVal) = False Then Exit Sub 'IF OUT OF RETRIGGER PERIOD, MOVE ON
                    Dim triggers() As EvTrig_BASE = ev.Triggers.GetAllMains
                    If triggers Is Nothing Then Exit Sub
                    If triggers.Count < 1 Then Exit Sub
                    For Each etdd As EvTrig_BASE In triggers
                        If Not etdd Is Nothing Then
                            If etdd.TriggerType = TRIGGER_TYPE.trigPLUGIN Then
                                Try
                                    evtr = etdd
                                Catch
                                    evtr = Nothing
                                End Try
                                If evtr Is Nothing Then Continue For
                                ' All three of UID, TANumber and SubTANumber must equal the
                                ' reported values. TriggerTrue is not called on the matching
                                ' trigger; only the rest of its group is checked through
                                ' TriggerEval_REMAINING.
                                If evtr.mvarTI.UID <> eval_data.PlugTrigger.UID Then Continue For
                                If evtr.mvarTI.TANumber <> eval_data.PlugTrigger.TANumber Then Continue For
                                If evtr.mvarTI.SubTANumber <> eval_data.PlugTrigger.SubTANumber Then Continue For
                                If evtr.TriggerConfigured = False Then Continue For
                                'Check the trigger condition and device values
                                If TriggerEval_REMAINING(eval_data.TimeVal, ev, evtr.TriggerGroupID) Then
                                    ' The reason names the plugin and appends the instance only
                                    ' when pi_Instance is not blank after trimming. For example,
                                    ' plugin Foo with instance 2 gives "Trigger from Plugin: Foo,
                                    ' Inst=2".
                                    EventEnqueue(ev, "Trigger from Plugin: " & evtr.pi_Name & IIf(String.IsNullOrEmpty(evtr.pi_Instance.Trim), "", ", Inst=" & evtr.pi_Instance), eval_data.TimeVal, eval_data.Host, eval_data.Phone_Line, eval_data.Voice_CMD)
                                    Exit For
                                End If


                            End If
                        End If
                    Next

                ' One time report is tested against four kinds of trigger in turn: time of day,
                ' recurring, timer, and time-based device triggers. Each of the first three blocks
                ' sits in an If True block so its locals can be declared again in the next block.
                ' When no event has that trigger type, the block jumps to the next label instead
                ' of leaving the Sub, so the later kinds are still evaluated.
                Case TRIGGER_TYPE.trigTIME

                    If True Then
                        Dim eval_data As clsEventTriggerEval_TIME = TrigEval

                        Dim events As List(Of EventClass)
                        Dim tgd As EvTrig_TIME = Nothing

                        events = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.trigTIME)
                        If events Is Nothing Then GoTo NEXTBLOCK
                        If events.Count < 1 Then GoTo NEXTBLOCK

                        For Each ev In events
                            If ev Is Nothing Then Continue For
                            'Check MISC SECTION
                            If ev.MiscCheck(evMISC.CurrentlyExecuting) Then Continue For
                            If gCatchingUp And Not ev.MiscCheck(evMISC.DoesCatchup) Then Continue For 'IF WE ARE CATCHING UP AND EVENT DOES NOT NEED TO CATCH UP, MOVE ON
                            If ev.RetriggerChkOK(eval_data.TimeVal) = False Then Continue For 'IF OUT OF RETRIGGER PERIOD, MOVE ON

                            Dim triggers() As EvTrig_BASE = ev.Triggers.GetAllMains
                            If triggers Is Nothing Then Continue For
                            If triggers.Count < 1 Then Continue For

                            For Each etdd As EvTrig_BASE In triggers
                                If etdd Is Nothing Then Continue For
                                If etdd.TriggerType <> TRIGGER_TYPE.trigTIME Then Continue For
                                Try
                                    tgd = etdd
                                Catch
                                    tgd = Nothing
                                End Try
                                If tgd Is Nothing Then Continue For
                                If tgd.TriggerConfigured = False Then Continue For

                                'Check the trigger condition and device values
                                If tgd.TriggerTrue(eval_data.TimeVal) = True Then
                                    If TriggerEval_REMAINING(eval_data.TimeVal, ev, tgd.TriggerGroupID) = True Then
                                        EventEnqueue(ev, "Time of Day Trigger: " & eval_data.TimeVal.TimeOfDay.ToString(), eval_data.TimeVal, eval_data.Host, eval_data.Phone_Line, eval_data.Voice_CMD)
                                        Exit For
                                    End If
                                End If
                            Next
                        Next
                    End If
' Recurring triggers, tested against the same whole-second TimeVal as the time-of-day block above.
NEXTBLOCK:
                    If True Then
                        Dim eval_data As clsEventTriggerEval_TIME = TrigEval

                        Dim events As List(Of EventClass)
                        Dim tgd As EvTrig_RECURRING = Nothing

                        events = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.trigRECURRING_TIME)
                        If events Is Nothing Then GoTo NEXTBLOCK1
                        If events.Count < 1 Then GoTo NEXTBLOCK1

                        For Each ev In events
                            If ev Is Nothing Then Continue For
                            'Check MISC SECTION
                            If ev.MiscCheck(evMISC.CurrentlyExecuting) Then Continue For
                            If gCatchingUp And Not ev.MiscCheck(evMISC.DoesCatchup) Then Continue For 'IF WE ARE CATCHING UP AND EVENT DOES NOT NEED TO CATCH UP, MOVE ON
                            If ev.RetriggerChkOK(eval_data.TimeVal) = False Then Continue For 'IF OUT OF RETRIGGER PERIOD, MOVE ON

                            Dim triggers() As EvTrig_BASE = ev.Triggers.GetAllMains
                            If triggers Is Nothing Then Continue For
                            If triggers.Count < 1 Then Continue For

                            For Each etdd As EvTrig_BASE In triggers
                                If etdd Is Nothing Then Continue For
                                If etdd.TriggerType <> TRIGGER_TYPE.trigRECURRING_TIME Then Continue For
                                Try
                                    tgd = etdd
                                Catch
                                    tgd = Nothing
                                End Try
                                If tgd Is Nothing Then Continue For
                                If tgd.TriggerConfigured = False Then Continue For

                                'Check the trigger condition and device values
                                If tgd.TriggerTrue(eval_data.TimeVal) = True Then
                                    If TriggerEval_REMAINING(eval_data.TimeVal, ev, tgd.TriggerGroupID) = True Then
                                        EventEnqueue(ev, "Recurring Trigger: " & eval_data.TimeVal.TimeOfDay.ToString(), eval_data.TimeVal, eval_data.Host, eval_data.Phone_Line, eval_data.Voice_CMD)
                                        Exit For
                                    End If
                                End If
                            Next
                        Next
                    End If
' Timer triggers are evaluated here, which is why the separate trigTimer case further down is
' empty.
NEXTBLOCK1:
                    If True Then
                        Dim eval_data As clsEventTriggerEval_TIME = TrigEval

                        Dim events As List(Of EventClass)
                        Dim tgd As EvTrig_TIMER = Nothing

                        events = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.trigTimer)
                        If events Is Nothing Then GoTo NEXTBLOCK2
                        If events.Count < 1 Then GoTo NEXTBLOCK2

                        For Each ev In events
                            If ev Is Nothing Then Continue For
                            'Check MISC SECTION
                            If ev.MiscCheck(evMISC.CurrentlyExecuting) Then Continue For
                            If gCatchingUp And Not ev.MiscCheck(evMISC.DoesCatchup) Then Continue For 'IF WE ARE CATCHING UP AND EVENT DOES NOT NEED TO CATCH UP, MOVE ON
                            If ev.RetriggerChkOK(eval_data.TimeVal) = False Then Continue For 'IF OUT OF RETRIGGER PERIOD, MOVE ON

                            Dim triggers() As EvTrig_BASE = ev.Triggers.GetAllMains
                            If triggers Is Nothing Then Continue For
                            If triggers.Count < 1 Then Continue For

                            For Each etdd As EvTrig_BASE In triggers
                                If etdd Is Nothing Then Continue For
                                If etdd.TriggerType <> TRIGGER_TYPE.trigTimer Then Continue For
                                Try
                                    tgd = etdd
                                Catch
                                    tgd = Nothing
                                End Try
                                If tgd Is Nothing Then Continue For
                                If tgd.TriggerConfigured = False Then Continue For

                                'Check the trigger condition and device values
                                If tgd.TriggerTrue(eval_data.TimeVal) = True Then
                                    If TriggerEval_REMAINING(eval_data.TimeVal, ev, tgd.TriggerGroupID) = True Then
                                        EventEnqueue(ev, "Timer Trigger: " & eval_data.TimeVal.TimeOfDay.ToString(), eval_data.TimeVal, eval_data.Host, eval_data.Phone_Line, eval_data.Voice_CMD)
                                        Exit For
                                    End If
                                End If
                            Next
                        Next
                    End If
' Device triggers that depend on time are tested again every processed second, even when the
' device value has not changed.
NEXTBLOCK2:
                    'Time eval also looks for Device Time Triggers: find events with time-based device triggers
                    Dim eebt As List(Of EventClass) = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.trigDevice)
                    If eebt Is Nothing Then Exit Sub
                    If eebt.Count < 1 Then Exit Sub

                    'create a new eval type because we are going to simulate a device value change
                    Dim eval_databy_type As New Classes.clsEventTriggerEval_DEVICE
                    eval_databy_type.Voice_CMD = TrigEval.Voice_CMD
                    eval_databy_type.Phone_Line = TrigEval.Phone_Line
                    eval_databy_type.TimeVal = TrigEval.TimeVal
                    eval_databy_type.Host = TrigEval.Host

                    Dim ived As EvTrig_DEVICE_VALUE = Nothing

                    For Each ev In eebt
                        If ev Is Nothing Then Continue For
                        'Check MISC SECTION
                        If ev.MiscCheck(evMISC.CurrentlyExecuting) Then Continue For
                        If gCatchingUp And Not ev.MiscCheck(evMISC.DoesCatchup) Then Continue For 'IF WE ARE CATCHING UP AND EVENT DOES NOT NEED TO CATCH UP, MOVE ON
                        ' The retrigger period is measured against the copied report time.
                        If ev.RetriggerChkOK(eval_databy_type.TimeVal) = False Then Continue For 'IF OUT OF RETRIGGER PERIOD, MOVE ON

                        Dim triggers() As EvTrig_BASE = ev.Triggers.GetAllMains
                        If triggers Is Nothing Then Continue For
                        If triggers.Count < 1 Then Continue For

                        For Each etdd As EvTrig_BASE In triggers

                            If etdd.TriggerType <> TRIGGER_TYPE.trigDevice Then Continue For
                            Try
                                ived = etdd
                            Catch
                                ived = Nothing
                            End Try
                            If ived Is Nothing Then Continue For
                            If ived.TriggerConfigured = False Then Continue For
                            'do we care about this device?
                            If ived.IsTimeTrigger = False Then Continue For

                            'Do we care about this time?
                            eval_databy_type.dvRef = ived.ev_trig_dvRef
                            ' Both old and new are the device's current value from GetDeviceValue,
                            ' so the report describes a device that has not changed and the
                            ' trigger's own time rules decide.
                            eval_databy_type.Old_Value = GetDeviceValue(ived.ev_trig_dvRef) 'current value is old value
                            eval_databy_type.New_Value = eval_databy_type.Old_Value 'current value is old value
                            'Check the trigger condition and device values
                            If ived.TriggerTrue(eval_databy_type.dvRef, eval_databy_type.Old_Value, eval_databy_type.New_Value, eval_databy_type.Old_InvalidValue, eval_databy_type.New_InvalidValue, eval_databy_type.TimeVal) = True Then
                                If TriggerEval_REMAINING(eval_databy_type.TimeVal, ev, ived.TriggerGroupID) = True Then
                                    EventEnqueue(ev, "Device Value", eval_databy_type.TimeVal, eval_databy_type.Host, eval_databy_type.Phone_Line, eval_databy_type.Voice_CMD)
                                    Exit For
                                End If
                            End If
                        Next
                    Next

                Case TRIGGER_TYPE.trigVoice_Recognized
                    'Run thru all events and find any with a voice command trigger

                    Dim eval_data As clsEventTriggerEval_VOICEREC = TrigEval

                    Dim events As List(Of EventClass)
                    Dim tgd As EvTrig_VOICE_REC = Nothing

                    ' Voice reports pass the phrase, command, recognizer ID, host, source and
                    ' phone line to each trigger's TriggerTrue. The guards appear in a different
                    ' order here, but all three still apply.
                    events = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.trigVoice_Recognized)
                    If events Is Nothing Then Exit Sub
                    If events.Count < 1 Then Exit Sub
                    For Each ev In events
                        If ev Is Nothing Then Continue For
                        'Check MISC SECTION
                        If gCatchingUp And Not ev.MiscCheck(evMISC.DoesCatchup) Then Continue For 'IF WE ARE CATCHING UP AND EVENT DOES NOT NEED TO CATCH UP, MOVE ON
                        If ev.MiscCheck(evMISC.CurrentlyExecuting) Then Continue For 'if it is already running skip it
                        If ev.RetriggerChkOK(eval_data.TimeVal) = False Then Continue For 'IF OUT OF RETRIGGER PERIOD, MOVE ON
                        Dim triggers() As EvTrig_BASE = ev.Triggers.GetAllMains
                        If triggers Is Nothing Then Continue For
                        If triggers.Count < 1 Then Continue For

                        For Each etdd As EvTrig_BASE In triggers
                            If etdd Is Nothing Then Continue For
                            If etdd.TriggerType <> TRIGGER_TYPE.trigVoice_Recognized Then Continue For
                            Try
                                tgd = etdd
                            Catch
                                tgd = Nothing
                            End Try
                            If tgd Is Nothing Then Continue For
                            If tgd.TriggerConfigured = False Then Continue For

                            'Check the trigger condition and device values
                            If tgd.TriggerTrue(eval_data.Phrase, eval_data.Voice_CMD, eval_data.RecID, eval_data.Host, eval_data.VRFrom, eval_data.Phone_Line) = True Then
                                If TriggerEval_REMAINING(eval_data.TimeVal, ev, tgd.TriggerGroupID) = True Then
                                    EventEnqueue(ev, "Voice Rec: " & eval_data.RecID.ToString, eval_data.TimeVal, eval_data.Host, eval_data.Phone_Line, eval_data.Voice_CMD)
                                    Exit For
                                End If
                            End If
                        Next
                    Next

                Case TRIGGER_TYPE.trigTimer
                    'Timer triggers are handled together with the time evaluation above

                Case TRIGGER_TYPE.trigNotification

                    Dim eval_data As clsEventTriggerEval_NOTIFICATION = TrigEval

                    Dim events As List(Of EventClass)
                    Dim tgd As EvTrig_NOTIFICATION = Nothing

                    ' Notification triggers are matched by NotificationType alone, then the rest
                    ' of their group is checked as usual.
                    events = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.trigNotification)
                    If events Is Nothing Then Exit Sub
                    If events.Count < 1 Then Exit Sub
                    For Each ev In events

                        If ev Is Nothing Then Continue For
                        ' Check if we are Catching up
                        If gCatchingUp And Not ev.MiscCheck(evMISC.DoesCatchup) Then Continue For
                        If ev.MiscCheck(evMISC.CurrentlyExecuting) Then Continue For 'if it is already running skip it
                        If ev.RetriggerChkOK(eval_data.TimeVal) = False Then Continue For
                        Dim triggers() As EvTrig_BASE = ev.Triggers.GetAllMains
                        If triggers Is Nothing Then Continue For
                        If triggers.Count < 1 Then Continue For

                        For Each etdd As EvTrig_BASE In triggers
                            If etdd Is Nothing Then Continue For
                            If etdd.TriggerType <> TRIGGER_TYPE.trigNotification Then Continue For
                            Try
                                tgd = etdd
                            Catch
                                tgd = Nothing
                            End Try
                            If tgd Is Nothing Then Continue For
                            If tgd.TriggerConfigured = False Then Continue For
                            'Check the trigger condition and device values
                            If tgd.TriggerTrue(eval_data.NotificationType) = True Then
                                If TriggerEval_REMAINING(eval_data.TimeVal, ev, tgd.TriggerGroupID) = True Then
                                    EventEnqueue(ev, "Notification: " & eval_data.NotificationType.ToString, eval_data.TimeVal, eval_data.Host, eval_data.Phone_Line, eval_data.Voice_CMD)
                                    Exit For
                                End If
                            End If
                        Next
                    Next

                Case Else
                    ' Report types without a branch are only written to the event debug output. No
                    ' event runs.
                    fDEBUG_EVENTS("ProcessEventTriggerEvalItem - Type not yet handled (CASE ELSE): " & etevt)
            End Select

        Catch ex As Exception
            WriteMon("Error", "Exception evaluating event trigger data (" & etevt & "): " & ex.Message)
            fDEBUG_EVENTS("Exception evaluating event trigger data (" & etevt & "): " & ex.Message)
        End Try

    End Sub

    '''''UTIL'''''

    ''' <summary>
    ''' Evaluates conditions for all triggers except the trigger that started this 
    ''' </summary>
    ''' <param name="TimeVal">Time value to evaluate</param>
    ''' <param name="ev">Event class to process.</param>
    ''' <param name="TriggerGroup">The Trigger Group ID of the trigger calling this function</param>
    ''' <returns>True or False</returns>
    ''' <remarks></remarks>
    Function TriggerEval_REMAINING(TimeVal As Date, ByRef ev As Classes.EventClass, TriggerGroup As Short) As Boolean

        ' The starting trigger has already been checked. This returns True only if every other
        ' trigger in its group holds, and a negative group ID is never accepted. A disabled event
        ' is never triggered.
        If ev Is Nothing Then Return False
        If ev.MiscCheck(evMISC.Event_Disabled) Then Return False
        If TriggerGroup < 0 Then Return False
        ' Example: a group with a time-of-day main trigger and one device-value condition passes
        ' only if CheckConditions finds that device condition true at TimeVal. A group whose only
        ' trigger is the main one passes at once.
        Dim triggers() As EvTrig_BASE = ev.Triggers.GetAllButMain(TriggerGroup)

        'Return the CheckConditions() function with the triggers array
        Return CheckConditions(TimeVal, triggers)

    End Function

    ''' <summary>
    ''' Returns True only when every condition in the array holds at timeVal; the first failing
    ''' condition returns False at once. Nothing or an empty array means there are no conditions, so
    ''' it returns True. A condition type without a Case passes. An exception while testing one
    ''' condition is swallowed and the loop moves on, so that condition does not block. Used both
    ''' for trigger groups and for the condition lists of action groups in EventProcess.
    ''' </summary>
    Function CheckConditions(timeVal As Date, conditions() As Classes.EvTrig_BASE) As Boolean
        ' Check triggers with conditions
        If conditions Is Nothing Then Return True
        If conditions.Length < 1 Then Return True

        ' Cycle thru each of the triggers with conditions

        For Each evt As EvTrig_BASE In conditions
            If evt Is Nothing Then Continue For

            Try
                Select Case evt.TriggerType
                    Case Classes.TRIGGER_TYPE.trigMOON_PHASE

                        Dim eval_data As EvTrig_MOON_PHASE = evt
                        ' A moon-phase condition is tested against the evaluation time.
                        If eval_data.TriggerTrue(timeVal) = False Then Return False


                    Case Classes.TRIGGER_TYPE.trigDateDay
                        Dim eval_data As EvTrig_DATE_DAY = evt
                        If eval_data.TriggerTrue(timeVal) Then
                            'we are good to go
                            Continue For
                        Else
                            'exit as false
                            Return False
                        End If

                    Case Classes.TRIGGER_TYPE.trigCount

                        Dim eval_data As EvTrig_COUNTER = evt
                        ' A counter trigger counts as a condition only when it has conditions of
                        ' its own to test. One without them fails, and so blocks the whole group.
                        If eval_data.HasConditions Then
                            If eval_data.TriggerTrue Then
                                'we are good to go
                                Continue For
                            Else
                                'exit as false
                                Return False
                            End If
                        Else
                            Return False
                        End If

                    Case Classes.TRIGGER_TYPE.trigGlobalCondition

                        Dim eval_data As EvTrig_GLOBAL_CONDITIONS = evt
                        If eval_data.TriggerTrue(timeVal) Then
                            'we are good to go
                            Continue For
                        Else
                            'exit as false
                            Return False
                        End If

                    Case Classes.TRIGGER_TYPE.trigManual
                        'Exit as false because this condition can not be true automatically
                        Return False

                    Case Classes.TRIGGER_TYPE.trigPLUGIN

                        Dim eval_data As EvTrig_PLUGIN = evt
                        ' A plugin condition is tested against its own stored trigger info,
                        ' mvarTI, not against anything from the current report.
                        If eval_data.TriggerTrue(eval_data.mvarTI) Then
                            'we are good to go
                            Continue For
                        Else
                            'exit as false
                            Return False
                        End If

                    Case Classes.TRIGGER_TYPE.trigPOP_MAIL
                        'Exit as false because this condition can not be true automatically
                        Return False
                    Case Classes.TRIGGER_TYPE.trigRECURRING_TIME
                        'Exit as false because this condition can not be true automatically
                        Return False

                    Case Classes.TRIGGER_TYPE.trigTIME
                        Dim eval_data As EvTrig_TIME = evt
                        If eval_data.TriggerTrue(timeVal) Then
                            'we are good to go
                            Continue For
                        Else
                            'exit as false
                            Return False
                        End If


                    Case Classes.TRIGGER_TYPE.trigTimer
                        Dim eval_data As EvTrig_TIMER = evt
                        If eval_data.TriggerTrue(timeVal) Then
                            'we are good to go
                            Continue For
                        Else
                            'exit as false
                            Return False
                        End If

                    Case Classes.TRIGGER_TYPE.trigDevice
                        Dim eval_data As EvTrig_DEVICE_VALUE = evt
                        ' A condition on one specific device reads the live record. The stored
                        ' value is passed as old and the pending NewDevValue as new, together with
                        ' both invalid flags. A missing device fails the condition. A condition on
                        ' any device has no record to read, so it passes its stored reference with
                        ' zero values and False flags.
                        If eval_data.AnyDevice = False Then
                            'RunEvent from Timer Process (for time, duration etc)
                            Dim dv As DeviceClass = Nothing
                            Try
                                ' The device list is keyed by "K" plus the reference, as in the
                                ' device branch of ProcessEventTriggerEvalItem.
                                dv = DeviceListSL.Item("K" & eval_data.ev_trig_dvRef)
                            Catch ex As Exception
                                dv = Nothing
                            End Try
                            If dv Is Nothing Then Return False
                            If eval_data.TriggerTrue(dv.HSRef, dv.HSdevValue, dv.NewDevValue, dv.InvalidValue, dv.NEW_InvalidValue, timeVal) Then
                                'we are good to go
                                Continue For
                            Else
                                'exit as false
                                Return False
                            End If
                        Else
                            'RunEvent from Timer Process (for time, duration etc)
                            If eval_data.TriggerTrue(eval_data.ev_trig_dvRef, 0, 0, False, False, timeVal) Then
                                'we are good to go
                                Continue For
                            Else
                                'exit as false
                                Return False
                            End If
                        End If
                    Case Classes.TRIGGER_TYPE.trigVoice_Recognized
                        'Exit as false because this condition can not be true automatically
                        Return False

                    Case Else

                End Select
            Catch ex As Exception
            End Try

        Next
        ' We Get Here if this event passed the conditions test, add it to the event table
        Return True
    End Function



    ''' <summary>
    ''' Processes an EventItem found in the grEventQueue Queue
    ''' </summary>
    ''' <param name="ei"></param>
    ''' <remarks></remarks>
    Public Sub ProcessEventItem(ei As Classes.EventItem, Optional AllowThreading As Boolean = True)

        ' Takes one queued EventItem to execution. The event is looked up again by reference
        ' because it may have been deleted after it was queued. An event with no actions of its
        ' own, and none among its group's global actions, is skipped with a warning. Nothing runs
        ' while gStartingUp is set. An event with a wait action gets its own named thread when
        ' AllowThreading is True, so a long wait does not tie up the calling thread. Other events
        ' run on the calling thread.
        Dim ev As Classes.EventClass
        Dim evname As String = ei.event_name

        Try
            ev = EventManager.GetEvent(ei.evref)
        Catch
            ev = Nothing
            ' Only a lookup that throws is logged. A lookup that returns Nothing is skipped
            ' quietly on the next line.
            WriteMon("Warning", "In ProcessEventItem, Cannot process event " & ei.event_name & ", it was deleted")
        End Try
        If ev Is Nothing Then Exit Sub

        'Check for Actions.
        If ev.EvGroup Is Nothing Then
            If ev.GetEventActions.Count < 1 Then
                WriteMon("Warning", "In ProcessEventItem, Cannot process event " & ei.event_name & ", there are no actions.")
                Exit Sub
            End If
        Else
            ' Creates an empty global-action list with GroupActionIndex -1 when the group has
            ' none, so the count below never reads Nothing.
            If ev.EvGroup.GlobalActions Is Nothing Then ev.EvGroup.GlobalActions = New Classes.clsActionsInEvent(GroupActionIndex:=-1)
            If ev.GetEventActions.Count + ev.EvGroup.GlobalActions.Count < 1 Then
                WriteMon("Warning", "In ProcessEventItem, Cannot process event " & ei.event_name & ", there are no actions.")
                Exit Sub
            End If
        End If

        If gStartingUp Then Exit Sub


        'Fire off the event
        Dim MyEEObject As New EventHandlerObject(ei.t_time, "", ei.host, ei.voice_command, ei.Phone_Line)

        ' The run message is left empty. The time, host, voice command and phone line come from
        ' the queued item.
        MyEEObject.evToRun = ev

        ' EventContainsWaitAction inspects the queued item. Only when it reports a wait action,
        ' and the caller allows threading, is a dedicated thread used.
        If EventContainsWaitAction(ei) And AllowThreading Then
            'Launch thread to run the event
            Try
                Dim MyThread As New Thread(New ThreadStart(AddressOf MyEEObject.EventProcess))
                ' The thread is registered by name in gEventThreads under gEventThreadsLock, and
                ' EventProcess removes that entry by Thread.CurrentThread.Name when it finishes.
                ' If the name is already present, Add throws, the error is logged, and the thread
                ' is still started.
                MyThread.Name = "Event_" & GTS() & "_" & ev.Name
                SyncLock (gEventThreadsLock)
                    Try
                        gEventThreads.Add(MyThread.Name, MyThread)
                    Catch ex As Exception
                        WriteMon("Error", evname & " In ProcessEventItem: " & ex.Message)
                    End Try
                End SyncLock
                MyThread.Priority = ThreadPriority.Normal
                MyThread.Start()
            Catch ex As Exception
                WriteMon("Error", "In ProcessEventItem, threading event: " & ex.Message)
            End Try
        Else
            'This event is running in a threadpool thread, a wait will lock pool thread so no threading just run 
            'as in scheduler if no thread is needed (also test for no retrigger period)
            Try
                ' force_retrigger, which TriggerEvent_local sets after its own check, bypasses the
                ' retrigger period. Otherwise RetriggerChkOK is checked against the item's time.
                ' The dedicated-thread branch above does not make this check.
                If ei.force_retrigger Or ev.RetriggerChkOK(ei.t_time) Then
                    MyEEObject.EventProcess()
                End If
            Catch ex As Exception
                WriteMon("Error", "In ProcessEventItem, processing event: " & ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' EventObject to run when a trigger event is processed
    ''' </summary>
    ''' <remarks></remarks>
    Public Class EventHandlerObject
        ''' <summary>
        ''' The event to run. The creator sets it after construction, and EventProcess reads it
        ''' throughout.
        ''' </summary>
        Public evToRun As Classes.EventClass = Nothing
        Private msg As String = ""
        Private host As String = ""
        ''' <summary>
        ''' Only a default; the constructor always overwrites it.
        ''' </summary>
        Private ev_time As DateTime = #12:00:00 AM#
        Private voice_command As String = ""
        Private Phone_Line As Integer = 0

        ''' <summary>
        ''' Normalizes the inputs. Strings that are Nothing become empty. A time equal to
        ''' DateTime.MinValue or DateTime.MaxValue is replaced by Now, so a missing time still
        ''' yields a real trigger time. PhoneLine is stored as given.
        ''' </summary>
        Public Sub New(ByVal EventTime As Date, ByVal RunMsg As String, ByVal FromHost As String, VoiceCMD As String, PhoneLine As Integer)
            msg = RunMsg
            If msg Is Nothing Then msg = ""
            host = FromHost
            If host Is Nothing Then host = ""

            If EventTime = DateTime.MinValue Then EventTime = Now
            If EventTime = DateTime.MaxValue Then EventTime = Now
            ev_time = EventTime
            voice_command = VoiceCMD
            If voice_command Is Nothing Then voice_command = ""
            Me.Phone_Line = PhoneLine
        End Sub

        ''' <summary>
        ''' Runs the actions of one triggered event. It first shifts the last-triggered globals, so
        ''' the current values become the PRE values, and records the trigger time on the event. It
        ''' then walks the conditional action groups in order; a group runs only when it is enabled,
        ''' has actions, and all its conditions pass CheckConditions at the event time. Each action
        ''' goes through Exec.EventActionExec, and a True return ends all remaining actions and
        ''' groups. Afterwards Triggered is set, which TriggerEvent_local waits for, and an
        ''' AllowOnce event is deleted.
        ''' </summary>
        Public Sub EventProcess()

            Dim A As Classes.EvAct_BASE
            Dim process_event As Boolean
            Dim ev_name As String = ""
            Dim all_ga() As EvAct_BASE = Nothing
            Dim not_stopped As Boolean
            Dim aborted As Boolean = False

            Try
                gPRELastEventTriggered = gLastEventTriggeredFull
                gPRELastEventTriggeredTime = gLastEventTriggeredTime
                gLastEventTriggered = evToRun.Name
                gLastEventTriggeredTime = ev_time
                gLastEventTriggeredFull = If(evToRun.EvGroup Is Nothing, "", evToRun.EvGroup.Group & " ") & evToRun.Name
                If gPRELastEventTriggered Is Nothing Or gPRELastEventTriggered = "" Then SetLastEventVariables(gPRELastEventTriggered, gPRELastEventTriggeredTime)

                evToRun.Last_Trigger_Time = ev_time

                ' Logged unless the event has NO_LOG set.
                If evToRun.MiscCheck(evMISC.NO_LOG) = False Then WriteMon(ELogType.Info, "HomeSeer", "Event Trigger " & Chr(34) & EventName(evToRun.evRef) & Chr(34), 0, evToRun.evRef)
                If (gDebug And DMess.DebugEventsGen) = DMess.DebugEventsGen Then fDEBUG_EVENTS("Event Trigger Event " & evToRun.Name)

                not_stopped = False

                Dim g1 As Classes.clsActionsInEvent

                For Each g1 In evToRun.ConditionalActions
                    ' A True return from an action in an earlier group stops the run before the
                    ' next group.
                    If not_stopped Then Exit For

                    If g1 Is Nothing Then Continue For

                    If g1.Disabled = True Then Continue For

                    all_ga = g1.GetAll
                    ' A group without actions is skipped before its conditions are even evaluated.
                    If all_ga.Length() < 1 Then Continue For

                    'Check conditional trigger condition

                    Dim ct_check() As Classes.EvTrig_BASE = g1.GetAllConditions.ToArray()

                    ' Builds the list of condition names used only in the debug messages below.
                    Dim ev_test As String = ""
                    For Each atest As Classes.EvTrig_BASE In ct_check
                        ev_test = ev_test & " Condition: " & atest.SubTriggerName
                    Next

                    ' An empty condition list passes, so a group without conditions always runs.
                    If CheckConditions(ev_time, ct_check) = False Then
                        If (gDebug And DMess.DebugEventsGen) = DMess.DebugEventsGen Then fDEBUG_EVENTS("Event Trigger Conditional Action is FALSE, not running actions " & evToRun.Name & " " & ev_test)
                        Continue For
                    Else
                        If (gDebug And DMess.DebugEventsGen) = DMess.DebugEventsGen Then fDEBUG_EVENTS("Event Trigger Conditional Action is TRUE, running actions " & evToRun.Name & " " & ev_test)
                    End If

                    For Each A In all_ga
                        If not_stopped = True Then Exit For
                        If A Is Nothing Then Continue For
                        process_event = True

                        Try
                            ' The return value decides whether processing stops: True ends this
                            ' group and every later group.
                            not_stopped = Exec.EventActionExec(evToRun, A, host, ev_time, voice_command, "Event: " & evToRun.Name, "SYSTEM", Phone_Line, 2, False)
                        Catch exta As System.Threading.ThreadAbortException
                            ' A thread abort during an action is logged here. The runtime raises
                            ' ThreadAbortException again at the end of this Catch, so it still
                            ' reaches the outer handler, which sets aborted.
                            WriteMon("Event", "Event " & evToRun.Name & " cancelled by request")
                        Catch ex As Exception
                            WriteMon("Event", "Event " & evToRun.Name & " cancelled due to error: " & ex.Message)
                            ' Any other action error ends this group's actions, but later groups
                            ' are still evaluated.
                            Exit For
                        End Try
                    Next
                Next


                ' Set whether or not any group ran. TriggerEvent_local polls this flag.
                evToRun.Triggered = True

                ' One-shot events are deleted after their run. EvLog's result decides whether the
                ' deletion is logged. The event is removed from the database first, then from the
                ' event manager.
                If evToRun.MiscCheck(evMISC.AllowOnce) Then
                    process_event = EvLog(evToRun)
                    ev_name = If(evToRun.EvGroup Is Nothing, "", evToRun.EvGroup.Group & " ") & evToRun.Name
                    Database_Utils.DoDBConfigItem(DBDoWhat.EventDelete, evToRun, evToRun.evRef)
                    EventManager.RemoveEvent(evToRun.evRef)
                    If process_event Then WriteMon("Event", "Deleting event after run: " & Chr(34) & ev_name & Chr(34))
                End If

            Catch exta As System.Threading.ThreadAbortException
                ' Recorded so the Finally block skips the registry cleanup.
                aborted = True
            Catch ex As Exception
                WriteMon("Error", gLastEventTriggered & " Exception " & ex.Message & " at " & ex.StackTrace)
            Finally
                'remove thread from thread management dictionary
                Try
                    ' Not after an abort: the canceller holds the lock while it waits for this thread.
                    If aborted Then Exit Try
                    SyncLock (gEventThreadsLock)
                        ' A thread without a name is left alone. Otherwise the entry under this
                        ' thread's name is removed if present.
                        If Not Thread.CurrentThread.Name Is Nothing Then
                            If gEventThreads.ContainsKey(Thread.CurrentThread.Name) Then
                                gEventThreads.Remove(Thread.CurrentThread.Name)
                            End If
                        End If
                    End SyncLock
                Catch
                End Try
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Marks the two times of day at which HandleTimeChange assigns new random offsets: midnight
    ''' and noon.
    ''' </summary>
    Private Enum enumSpecialProcessing
        No_Processing
        Morning
        Noon
    End Enum

    ''' <summary>
    ''' Runs SchedulerThreadProc and is created by InitScheduler.
    ''' </summary>
    Friend SchedulerThread As Thread
    ''' <summary>
    ''' gLastEventTime is the last whole second handed to HandleTimeChange by the scheduler.
    ''' gAuditTime is the time of the previous HandleTimeChange call and is used to detect clock
    ''' jumps.
    ''' </summary>
    Private gLastEventTime, gAuditTime As Date

    ''' <summary>
    ''' Caps the number of generated expression files: the index wraps after this many and the table
    ''' is cleared.
    ''' </summary>
    Private Const MAX_VBNET_SCRIPTS As Integer = 50
    ''' <summary>
    ''' Maps keys such as K3 to the expression text written to the file of that name, so a repeated
    ''' expression reuses its file. Accessed under its SyncRoot.
    ''' </summary>
    Private immediate_script_table As New SortedList
    ''' <summary>
    ''' Number used for the next generated file name.
    ''' </summary>
    Private immediate_script_index As Integer = 1

    ''' <summary>
    ''' Starts the scheduler thread. gLastEventTime is set one second before the current second from
    ''' DateTimeRound, so the first tick sees a difference of one and processes the current second.
    ''' gAuditTime starts at the same value, so that first call is not logged as a clock change.
    ''' </summary>
    Public Sub InitScheduler()
        Try
            gLastEventTime = DateTimeRound(System.DateTime.Now, DateInterval.Second)

            gLastEventTime = gLastEventTime.AddSeconds(-1)
            gAuditTime = gLastEventTime
            SchedulerThread = New Thread(New ThreadStart(AddressOf SchedulerThreadProc))
            SchedulerThread.Name = "(System)_" & Format(Now, "dd-MMM-yyyy HH:mm:ss.ffff") & "_Scheduler Timer"
            SchedulerThread.Start()
        Catch ex As Exception
            WriteMon("Error", "Initializing scheduler threads: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Polls the clock every 400 ms and calls HandleTimeChange once for each new whole second,
    ''' replaying missed seconds when it falls behind. Nothing happens while starting up, catching
    ''' up, shutting down or paused. gLastEventTime then stays where it was, so the first active
    ''' tick afterwards sees the gap and replays it if it is short enough.
    ''' </summary>
    Private Sub SchedulerThreadProc()
        Dim diff As Integer
        Dim timeval As Date
        Do
            Try

                If gInShutDown Then Exit Do
                If gStartingUp = False And gInShutDown = False And gCatchingUp = False And gPauseSystem = False Then

                    'check time, and queue events
                    timeval = DateTime.Now
                    ' Drops the fraction of a second, e.g. 10:15:30.700 becomes 10:15:30.000, so
                    ' all comparisons are between whole seconds.
                    timeval = timeval.AddTicks(-(timeval.Ticks Mod TimeSpan.TicksPerSecond))
                    Try
                        diff = DateDiff(DateInterval.Second, gLastEventTime, timeval)
                    Catch
                    End Try
                    ' The normal case: one second after the last processed second. With a 400 ms
                    ' poll, each second is seen two or three times, and only the first poll that
                    ' sees it acts.
                    If diff = 1 Then
                        'If already processed this time, skip it
                        If timeval > gLastEventTime Then
                            HandleTimeChange(timeval)
                            gLastEventTime = timeval
                        End If
                    ElseIf diff > 1 And diff < 5400 Then
                        ' Behind by 2 to 5399 seconds, that is, under 90 minutes. Each missed
                        ' second is handed to HandleTimeChange in order, with a 10 ms pause
                        ' between calls. Example: last 10:00:00 and now 10:00:04 gives calls for
                        ' 10:00:01 to 10:00:04, then stops when the gap to the current time
                        ' reaches 0.
                        If (gDebug And DMess.DebugEventsGen) = DMess.DebugEventsGen Then WriteMon("Warning", "Lost " & diff.ToString & " seconds, maybe system busy, catching up...")
                        Do
                            timeval = DateAdd(DateInterval.Second, 1, gLastEventTime)
                            HandleTimeChange(timeval)
                            gLastEventTime = timeval
                            Call Thread.Sleep(10)
                            diff = DateDiff(DateInterval.Second, gLastEventTime, DateAndTime.Now)
                        Loop While diff > 0 And diff <= 5400
                    ElseIf diff = 0 Then
                        'most likely no work needed
                    ElseIf diff < 0 Then
                        'most likely bad last event time due to a crash or system time changed
                        gLastEventTime = DateTimeRound(System.DateTime.Now, DateInterval.Second)
                    End If
                    ' A gap of 5400 seconds or more is not replayed. The scheduler jumps straight
                    ' to the current second.
                    If diff >= 5400 Then gLastEventTime = DateTimeRound(System.DateTime.Now, DateInterval.Second)
                Else
                    'most likely bad last event time due to startup, shutdown, or control applet
                End If

                Call Thread.Sleep(400)
            Catch ex As Exception
                Try
                    WriteMon("Error", "In scheduler thread: " & ex.Message)
                Catch
                End Try
            End Try
        Loop
    End Sub


    ''' <summary>
    ''' Runs a script reference and returns the script's result when it waits, otherwise Nothing.
    ''' The reference can be an inline expression (starting with &amp; and not ending with ;),
    ''' inline text for clsRunScriptCSharp (starting with &amp; and ending with ;), or a file name
    ''' optionally followed by a function name and parameter in parentheses. VB.NET and C# files run
    ''' on cached engine threads that are reused until the file changes. Other scripts run through
    ''' clsRunScript. Nothing runs during catch-up when PowerfailNoScripts is set.
    ''' </summary>
    Public Function TriggerRunScript(ByVal scr As String, ByVal single_instance As Boolean, ByVal phone_line As Integer, ByVal host As String,
                              ByVal wait_here As Boolean, Optional ByVal CalledFrom As String = "", Optional ByVal UName As String = "",
                               Optional ByVal URights As Integer = -1, Optional passedfunc As String = "", Optional ByVal passedparam As Object = Nothing, Optional evref As Integer = 0, Optional DoSetEvent As Boolean = True) As Object

        If gCatchingUp Then If PowerfailNoScripts Then Return Nothing

        'A special case is the & runs the script immediatly 
        'but intercepts the a vb.net one liner to run as a function prior to execution of the script
        'more of a run & calc a vb.net expression form
        If (scr.StartsWith("&") Or scr.StartsWith("&N")) And Not scr.TrimEnd.EndsWith(";") Then
            '& option is RUN & MAIN WITH: RETURN function
            Dim r As String
            ' &N or &n strips two characters and a plain & strips one, so "&N1+2" and "&1+2" both
            ' give the expression 1+2.
            If scr.StartsWith("&n") Or scr.StartsWith("&N") Then
                r = scr.Substring(2)
            Else
                r = scr.Substring(1)
            End If

            Dim x As DictionaryEntry
            Dim found As Boolean = False
            ' Searches the table for the same expression text. When found, x still holds that
            ' entry after Exit For.
            SyncLock immediate_script_table.SyncRoot
                For Each x In immediate_script_table
                    If x.Value = r Then
                        found = True
                        Exit For
                    End If
                Next
            End SyncLock

            If found Then
                ' Points scr at the file generated earlier for this expression.
                scr = "/tmp/" & x.Key.ToString & ".vb"
            End If

            ' When the expression wasn't in the table, scr still holds the "&" text, which is not
            ' an existing file, so a new file is written. An expression found in the table whose
            ' file has been removed or no longer holds that expression is also written again.
            ' For the expression 1+2 the file holds these lines: Function Main(parm as
            ' object), dim result as object, result=1+2, return(result), End Function.
            Dim s As New System.Text.StringBuilder
            s.Append("Function Main(parm as object)" & vbCrLf)
            s.Append("dim result as object" & vbCrLf)
            s.Append("result=" & r & vbCrLf)
            s.Append("return(result)" & vbCrLf)
            s.Append("End Function")
            ' The file is reused only if it exists and still holds exactly this function text.
            ' Otherwise a new numbered file is written and recorded.
            If System.IO.File.Exists(scr) AndAlso System.IO.File.ReadAllText(scr) = s.ToString Then
            Else
                SyncLock (immediate_script_table.SyncRoot)
                ' The new file takes its name from the current index, e.g. index 3 gives K3.vb in
                ' /tmp.
                scr = "/tmp/K" & immediate_script_index.ToString & ".vb"

                System.IO.File.WriteAllText(scr, s.ToString)
                SyncLock (immediate_script_table.SyncRoot)
                    ' Both locks are on the same SyncRoot. Monitor locks are re-entrant, so the
                    ' inner SyncLock does not block the thread that already holds the outer one.
                    immediate_script_table.Add("K" & immediate_script_index.ToString, r)
                    immediate_script_index = immediate_script_index + 1
                    ' The index runs up to MAX_VBNET_SCRIPTS - 1. After K49 is added the index
                    ' reaches 50, is reset to 0 and the table is emptied. Later expressions then
                    ' write K0, K1 and so on, and the old entries can no longer be found for
                    ' reuse.
                    If immediate_script_index >= MAX_VBNET_SCRIPTS Then
                        immediate_script_index = 0
                        immediate_script_table.Clear()
                    End If
                End SyncLock
                End SyncLock
            End If

            ' An expression is always run and waited for, so its value can be returned.
            wait_here = True
        End If

        ' Only text ending in ; can still start with & here, because every other & form was turned
        ' into a file path above.
        If scr.StartsWith("&") Then
            If single_instance And CheckScriptRunning(scr) Then
                'Don't run another copy of the script if it's already running
                Dim evname As String = ""
                Dim grname As String = ""

                ' When evref is not zero, the event name and group are logged and Nothing is
                ' returned. When evref is 0, the If does nothing and execution continues with the
                ' general path below.
                If evref Then
                    evname = EventName(evref)
                    grname = Event_Info_Real(evref).GroupName
                    WriteMon("Warning", "Not running script since its already running: " & scr & " Single instance option enabled in event properties. Name: " & evname & " Group: " & grname, "", 0, "", 0, DoSetEvent)
                    Return Nothing
                End If

            ElseIf scr.TrimEnd.EndsWith(";") Then
                ' Text ending in ; goes to clsRunScriptCSharp and runs synchronously on this
                ' thread. Its result is returned directly.
                Dim rs As New clsRunScriptCSharp
                rs._evref = evref
                rs._name = scr
                rs._func = ""
                rs._parm1 = ""
                rs._state = Nothing
                rs._phone_line = phone_line
                rs._host = host

                rs.RunHSScript()

                Return rs._result

            End If
        End If
        Dim s2 As String
        Dim index, index1 As Integer
        Dim i As Integer
        'find, get, and cut out the params
        Try
            Dim length, ipar As Integer
            Dim compiled_ok As Boolean
            Dim runnername As String
            Dim runnercs As clsRunVBNetScript
            Dim rs As clsRunScript
            Dim script_thread As Thread = Nothing
            Dim scstring As String = ""
            Dim ul As Integer
            Dim msg_loc As String
            Dim parm() As String
            Dim scriptret As Object = Nothing 'what the script will return
            i = 1
            s2 = scr
            ' Finds where the file part ends by looking for a known extension, checked in the
            ' order .txt, .vb, .vben, .cs, .js. The first one found wins.
            index = s2.ToLower.IndexOf(".txt")
            If index = -1 Then
                index = s2.ToLower.IndexOf(".vb")
                If index = -1 Then
                    index = s2.ToLower.IndexOf(".vben")
                    If index = -1 Then
                        index = s2.ToLower.IndexOf(".cs")
                        If index = -1 Then
                            index = s2.ToLower.IndexOf(".js")
                        End If
                    End If
                End If
            End If
            ' The parameter list starts at the first ( after the extension, or anywhere in the
            ' string when no extension was found. Example: myscript.vb("Main","abc") gives s2 =
            ' myscript.vb, passedfunc = Main and passedparam = abc.
            index1 = s2.IndexOf("(", Math.Max(index, 0))
            If index1 >= 0 Then
                s2 = s2.Substring(0, index1)
                Dim psearch As String = scr.Substring(index1)
                psearch = psearch.Trim
                ' The text after ( is parsed only when it ends with ). Otherwise the caller's
                ' passedfunc and passedparam are kept, but s2 is still cut at the (.
                If psearch.EndsWith(")") Then
                    passedfunc = psearch.Substring(1)
                    Dim ipar1 As Integer = passedfunc.IndexOf(",")
                    ' With a comma, the function is the text before it with all quotes removed.
                    ' The parameter is everything after the first comma, with one leading quote
                    ' and the trailing ) and quote trimmed. Trace: ("Main","abc") gives "Main" and
                    ' then Main; "abc") gives abc.
                    If ipar1 >= 0 Then
                        passedfunc = passedfunc.Substring(0, ipar1)
                        passedfunc = passedfunc.Replace(Chr(34), "")
                        psearch = psearch.Substring(psearch.IndexOf(",") + 1)
                        psearch = psearch.TrimStart(Chr(34))
                        psearch = psearch.TrimEnd(")")
                        psearch = psearch.TrimEnd(Chr(34))
                        passedparam = psearch
                    Else
                        ' Without a comma, the whole content is the function name, so ("Main")
                        ' becomes Main and passedparam is left as the caller passed it.
                        psearch = passedfunc.TrimStart(Chr(34))
                        psearch = psearch.TrimEnd(")")
                        psearch = psearch.TrimEnd(Chr(34))
                        passedfunc = psearch
                    End If
                End If
            Else
                'no params passed
            End If

            ' Nothing from the caller becomes an empty string, so the runners below always receive
            ' strings.
            If passedparam Is Nothing Then passedparam = ""
            If passedfunc Is Nothing Then passedfunc = ""

            ' Single-instance check on the bare file name. Leaving here returns Nothing.
            If single_instance And CheckScriptRunning(s2) Then
                'Don't run another copy of the script if it's already running
                WriteMon("Warning", "Not running script since its already running: " & s2 & " Single instance option enabled in event properties", "", 0, "", 0, DoSetEvent)
                Exit Function
            End If
            If IsVBNetScript(s2) Then
                Dim se As Global_Vars2.ScriptNetItems = Nothing 'script engine record
                compiled_ok = False
                runnername = ExtractVBNetFileName(s2)
                'this will see if any running instance of the script
                If Not gScriptNetEngines Is Nothing Then
                    SyncLock gScriptNetEnginesLock
                        ' Slots 0 to UBound - 1 hold entries. The append below always leaves the
                        ' last slot empty, so the loop stops before it.
                        For ul = 0 To UBound(gScriptNetEngines) - 1
                            se = gScriptNetEngines(ul)
                            If Not se Is Nothing Then
                                If se.valid And se.th.ThreadState = System.Threading.ThreadState.Aborted Then se.valid = False
                                If se.valid = True And se.se.running = False Then
                                    If se.sc_name.ToLower = runnername.ToLower Then
                                        Dim fdt As DateTime
                                        fdt = FileDateTime(se.se.fpath)
                                        If fdt > se.se.file_date Then
                                            'compile again
                                            se.se.abort_now = True
                                            'Added 8/15/2013 for freeze on recomplie when script locked up in a shell
                                            se.se.MREV_Run.Set()
                                            se.valid = False
                                            Exit For
                                        End If
                                        ' Same name, idle and not outdated: the cached engine is
                                        ' reused, and se still points at it after Exit For.
                                        compiled_ok = True
                                        Exit For
                                    End If
                                End If
                            End If
                        Next
                    End SyncLock
                End If
                ' No reusable engine, so a new one is compiled. A failed compile returns Nothing.
                If compiled_ok = False Then
                    runnercs = New clsRunVBNetScript
                    runnercs._evref = evref
                    runnercs._func = passedfunc
                    runnercs._host = host
                    runnercs._name = FixPath(s2)
                    runnercs._parm1 = passedparam 'parm
                    runnercs._phone_line = phone_line
                    runnercs._state = Nothing
                    runnercs.Init()
                    If runnercs.compiled = False Then
                        Exit Function
                    Else
                        SyncLock gScriptNetEnginesLock
                            compiled_ok = False
                            ' Slot reuse and growth keep the last slot empty. From Nothing, the
                            ' array gets one slot, the new entry goes into slot 0, and the array
                            ' grows to two, leaving slot 1 empty. The next append into a full
                            ' array puts the entry in the old last slot 1 and grows the array to
                            ' three.
                            If gScriptNetEngines Is Nothing Then
                                ReDim gScriptNetEngines(0)
                                gScriptNetEngines(0) = New Global_Vars2.ScriptNetItems
                                length = 0
                            Else
                                length = UBound(gScriptNetEngines) - 1
                                ipar = 0
                                Do While ipar <= length
                                    ' An invalidated slot is reused in place. compiled_ok is
                                    ' reused here as the found-a-free-slot flag.
                                    If gScriptNetEngines(ipar).valid = False Then
                                        compiled_ok = True 'Reusing an empty slot.  No need to ReDim the gScriptNetEngines tbl.
                                        Exit Do
                                    End If
                                    ipar = ipar + 1
                                Loop
                            End If
                            If compiled_ok Then
                                se = gScriptNetEngines(ipar)
                            Else
                                se = New Global_Vars2.ScriptNetItems
                            End If
                            se.sc_name = runnername
                            se.se = runnercs
                            se.valid = True
                            If compiled_ok = False Then
                                ipar = UBound(gScriptNetEngines)
                                ReDim Preserve gScriptNetEngines(ipar + 1)
                                gScriptNetEngines(ipar) = se
                            End If
                        End SyncLock
                        ' Each new engine gets its own thread running ExecuteScript. MREV_Done is
                        ' reset before the start so a waiter sees only the signal from this run.
                        script_thread = New Thread(New ThreadStart(AddressOf runnercs.ExecuteScript))
                        script_thread.Priority = ThreadPriority.Normal
                        script_thread.Name = "Script.NET_" & GTS() & "_" & runnername
                        ' Stored on the entry so later calls can tell whether the thread was
                        ' aborted or suspended.
                        se.th = script_thread
                        runnercs.MREV_Done.Reset()
                        script_thread.Start()
                        If wait_here = False Then
                            scriptret = Nothing
                        Else
                            ' A first run is waited for at most 120 seconds (120000 ms). After
                            ' that, _result is read in whatever state it is.
                            runnercs.MREV_Done.WaitOne(120000, False)
                            scriptret = runnercs._result
                        End If
                    End If
                Else
                    ' Reusing a cached engine: wait with no limit if it is still running, resume
                    ' its thread if suspended, load the new name, function, parameter and event
                    ' reference, then reset Done and set Run to start the next run on the existing
                    ' thread.
                    runnercs = se.se
                    If runnercs.running = True Then
                        WriteMon("Script", "Script " & s2 & " is currently running, waiting for it complete before its run again", "", 0, "", 0, DoSetEvent)
                        runnercs.MREV_Done.WaitOne()
                    End If
                    If (se.th.ThreadState And System.Threading.ThreadState.Suspended) = System.Threading.ThreadState.Suspended Then
                        se.th.Resume()
                    End If
                    runnercs._name = FixPath(s2)
                    runnercs._func = passedfunc
                    runnercs._parm1 = passedparam
                    runnercs._evref = evref
                    If wait_here = False Then
                        runnercs.MREV_Done.Reset()
                        runnercs.MREV_Run.Set()
                    Else
                        runnercs.MREV_Done.Reset()
                        runnercs.MREV_Run.Set()
                        ' Waits with no timeout, unlike the 120-second wait used for a first run.
                        runnercs.MREV_Done.WaitOne()
                        scriptret = runnercs._result
                    End If
                End If


            ElseIf IsCSharpScript(s2) Then
                ' C# files follow the same cache and slot pattern, using their own table and lock
                ' on clsRunScriptCSharp. Here the scan covers every slot up to Count - 1 and skips
                ' empty ones, and errors reading a cache entry are logged per entry.
                Dim se As Global_Vars2.ScriptNetItems = Nothing 'script engine record
                compiled_ok = False
                runnername = ExtractVBNetFileName(s2)
                'this will see if any running instance of the script
                SyncLock clsRunScriptCSharp.gScriptNetEnginesLock
                    If Not clsRunScriptCSharp.gScriptNetEngines Is Nothing Then
                        For i = 0 To clsRunScriptCSharp.gScriptNetEngines.Count - 1
                            se = clsRunScriptCSharp.gScriptNetEngines(i)
                            If Not se Is Nothing Then
                                Try
                                    If se.valid = True AndAlso se.th.ThreadState = System.Threading.ThreadState.Aborted Then se.valid = False
                                    If se.valid = True AndAlso se.sec.running = False Then
                                        If se.sc_name.ToLower = runnername.ToLower Then
                                            Dim fdt As DateTime
                                            fdt = FileDateTime(se.sec.fpath)
                                            If fdt > se.sec.file_date Then
                                                'compile again
                                                se.sec.abort_now = True
                                                'Added 8/15/2013 for freeze on recomplie when script locked up in a shell
                                                se.sec.MREV_Run.Set()
                                                se.valid = False
                                                Exit For
                                            End If
                                            compiled_ok = True
                                            Exit For
                                        End If
                                    End If
                                Catch ex As Exception
                                    WriteMon("Error", "Running script from cache: " & ex.Message, "", 0, "", 0, DoSetEvent)
                                End Try
                            End If
                        Next
                    End If
                End SyncLock
                If compiled_ok = False Then
                    Dim runner_cs As New clsRunScriptCSharp
                    runner_cs._evref = evref
                    runner_cs._func = passedfunc
                    runner_cs._host = host
                    runner_cs._name = FixPath(s2)
                    runner_cs._parm1 = passedparam 'parm
                    runner_cs._phone_line = phone_line
                    runner_cs._state = Nothing
                    runner_cs.Init()
                    If runner_cs.compiled = False Then
                        Exit Function
                    Else
                        SyncLock clsRunScriptCSharp.gScriptNetEnginesLock
                            compiled_ok = False
                            If clsRunScriptCSharp.gScriptNetEngines Is Nothing Then
                                ReDim clsRunScriptCSharp.gScriptNetEngines(0)
                                clsRunScriptCSharp.gScriptNetEngines(0) = New Global_Vars2.ScriptNetItems()
                            Else
                                Dim length1 As Integer = clsRunScriptCSharp.gScriptNetEngines.Count - 1
                                i = 0
                                Do While i <= length1
                                    se = clsRunScriptCSharp.gScriptNetEngines(i)
                                    If Not se Is Nothing Then
                                        If se.valid = False Then
                                            compiled_ok = True 'Reusing an empty slot.  No need to ReDim the gScriptNetEngines tbl.
                                            Exit Do
                                        End If
                                    End If
                                    i += 1
                                Loop
                            End If
                            If compiled_ok Then
                                se = clsRunScriptCSharp.gScriptNetEngines(i)
                            Else
                                se = New Global_Vars2.ScriptNetItems
                            End If
                            se.sc_name = runnername
                            se.sec = runner_cs
                            se.valid = True
                            If compiled_ok = False Then
                                i = UBound(clsRunScriptCSharp.gScriptNetEngines)
                                ReDim Preserve clsRunScriptCSharp.gScriptNetEngines(i + 1)
                                clsRunScriptCSharp.gScriptNetEngines(i) = se
                            End If
                        End SyncLock
                        script_thread = New Thread(New ThreadStart(AddressOf runner_cs.ExecuteScript))
                        script_thread.Priority = ThreadPriority.Normal
                        script_thread.Name = "Script.NET_" & GTS() & "_" & runnername
                        se.th = script_thread
                        runner_cs.MREV_Done.Reset()
                        script_thread.Start()
                        If wait_here = False Then
                            scriptret = Nothing
                        Else
                            runner_cs.MREV_Done.WaitOne(120000, False)
                            scriptret = runner_cs._result
                        End If
                    End If
                Else
                    Dim runner_cs As clsRunScriptCSharp = se.sec
                    If runner_cs.running = True Then
                        WriteMon("Script", "Script " & s2 & " is currently running, waiting for it complete before its run again", "", 0, "", 0, DoSetEvent)
                        runner_cs.MREV_Done.WaitOne()
                    End If
                    If (se.th.ThreadState And System.Threading.ThreadState.Suspended) = System.Threading.ThreadState.Suspended Then
                        se.th.Resume()
                    End If
                    runner_cs._name = FixPath(s2)
                    runner_cs._func = passedfunc
                    runner_cs._parm1 = passedparam
                    runner_cs._evref = evref
                    If wait_here = False Then
                        runner_cs.MREV_Done.Reset()
                        runner_cs.MREV_Run.Set()
                    Else
                        runner_cs.MREV_Done.Reset()
                        runner_cs.MREV_Run.Set()
                        runner_cs.MREV_Done.WaitOne()
                        scriptret = runner_cs._result
                    End If
                End If

            Else 'everything else (vbs,jscript, & NPP)
                ' Other script types go through clsRunScript with a 30-second timeout, or none
                ' (-1) when gNoScriptTimeout is set.
                rs = New clsRunScript
                rs._evref = evref
                rs._name = s2
                rs._func = passedfunc
                rs._parm1 = passedparam
                rs._state = Nothing
                rs._phone_line = phone_line
                rs._host = host
                rs._allow_ui = True
                If gNoScriptTimeout Then
                    rs._timeout = -1 'running without timeout
                Else
                    rs._timeout = 30000 '30 seconds
                End If
                ' Without waiting, the runner is queued on the thread pool with _Threaded set and
                ' the result is Nothing. With waiting, it runs on this thread and its result is
                ' returned.
                If wait_here = False Then
                    'run various other scripts
                    rs._Threaded = True
                    fDEBUG_THREADPOOL("Launching thread from TriggerRunScript script: " & scr)
                    ThreadPool.QueueUserWorkItem(AddressOf rs.RunScriptProc)
                    scriptret = Nothing
                Else
                    rs._Threaded = False
                    rs.RunHSScript()
                    scriptret = rs._result
                End If
            End If
            Return scriptret
        Catch ex As Exception
            WriteMon("Error", "Running script: " & ex.Message & "->" & ex.StackTrace, "", 0, "", 0, DoSetEvent)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the file name part of a path, e.g. scripts\a.vb gives a.vb. When that part is empty,
    ''' as for a path ending in a separator, the input is returned unchanged.
    ''' </summary>
    Private Function ExtractVBNetFileName(ByVal script_name As String) As String
        Dim runnername As String
        runnername = System.IO.Path.GetFileName(script_name)
        If runnername <> "" Then
            ExtractVBNetFileName = runnername
        Else
            ExtractVBNetFileName = script_name
        End If
    End Function
    Public Sub InitScripting()

    End Sub

    Public Sub ShutdownScripting()

    End Sub

    ''' <summary>
    ''' Triggers an event to run after a certain number of seconds.  Not precisely the number of seconds you specify, but within a couple of seconds of the specified time.
    ''' </summary>
    ''' <param name="secs">Number of seconds to delay the trigger.  Three or less will basically run as soon as possible.  Numbers larger than three will start to become a little unreliable ranging from a dead on trigger at the specified time, to a delay of a few seconds.</param>
    ''' <param name="evRef">The number of the event to run.  You can get this by running the "get event list" command.</param>
    ''' <remarks>
    ''' To use this call it like this:<br/><br/>
    '''   "Call DelayTriggerLocal(15, 14)"<br/><br/>
    '''  This would trigger the event number 14 in 15 seconds.  You could (carefully) use this to create something similar to a home grown scheduler.
    ''' </remarks>
    Public Sub DelayTriggerLocal(secs As Integer, evRef As Integer)

        ' Zero or negative delays are ignored.
        If secs < 1 Then Exit Sub

        ' Looks up the event by reference and hands it to the overload that builds the delayed
        ' event. An unknown reference does nothing.
        Dim evToRun As EventClass = Nothing
        Try
            evToRun = EventManager.GetEvent(evRef)
        Catch
            evToRun = Nothing
        End Try
        If evToRun Is Nothing Then Exit Sub

        DelayTriggerLocal(secs, evToRun)

    End Sub

    ''' <summary>
    ''' Builds and registers a new one-shot event rather than starting a timer. It has one
    ''' specific-time trigger at now plus secs and a single action that runs the target event, and
    ''' it is flagged AllowOnce and DeleteAtTrigger. The scheduler's time evaluation fires it, and
    ''' EventProcess deletes it after the run because of AllowOnce. Example: secs 15 at 10:00:00
    ''' gives a trigger time of 10:00:15.
    ''' </summary>
    Public Sub DelayTriggerLocal(secs As Integer, evToRun As EventClass)

        If secs < 1 Then Exit Sub

        If evToRun Is Nothing Then Exit Sub
        Dim r_ev As New EvACT_RUN_EVENT

        '////////////////////////////////////////////
        'Add the event to run to the reschedule event
        Dim ev As New EventClass()
        ev.evRef = EventManager.GenEvRef
        'Add the Time Trigger
        Dim bt As New EvTrig_TIME
        Dim tmpTriggerTime As DateTime = Now.AddSeconds(secs)

        bt.TriggerSubType = Classes.evSubTypeTIME.SpecificTime
        bt.ev_time = tmpTriggerTime
        'Misc.

        ev.Triggers.Add(bt)
        Dim ok As Boolean = bt.TriggerConfigured

        ev.Misc_Set(evMISC.AllowOnce)
        ev.Misc_Set(evMISC.DeleteAtTrigger)
        ' When created during catch-up it must carry DoesCatchup. Otherwise the evaluator would
        ' skip it while gCatchingUp is set, and HandleTimeChange's catch-up pass would delete it
        ' once its time came due.
        If gCatchingUp Then ev.Misc_Set(evMISC.DoesCatchup)

        'add group that event will start with
        Dim grp As Classes.EventGroup = Nothing
        ' Reuses the group named "Delayed Event" or creates it with a fresh ID. AddGroup is called
        ' either way, and its exceptions are ignored.
        Try
            grp = EventManager.GetEvGroup("Delayed Event")
        Catch ex As Exception
            grp = Nothing
        End Try
        If grp Is Nothing Then
            grp = New EventGroup
            grp.Group = "Delayed Event"
            grp.Ref = EventManager.GetUniqueEvGroupID
        End If

        Try
            EventManager.AddGroup(grp)
        Catch ex As Exception
        End Try
        ev.SetEvGroup = grp.Ref
        ev.EvGroup.Group = "Delayed Actions"

        ' Named after the target with " (Delayed Event)" appended and passed through
        ' MakeNameUnique, so several delays of the same event can exist at once.
        ev.Name = EventManager.MakeNameUnique(evToRun.Name & " (Delayed Event)")

        r_ev.Action_Order = 0
        r_ev.run_event_ref = evToRun.evRef

        ' The run-event action goes into the first conditional action group, and no conditions are
        ' added to it here.
        ev.ConditionalActions(0).Add(r_ev)

        EventManager.AddEvent(ev)

        ' Announces the new event as a configuration change, passing the new event count.
        SetConfigChangeEvent(EConfigChangeTarget.Event, EventManager.Count, ev.evRef, EConfigChangeAction.Added, "Event Added")
    End Sub

    ''' <summary>
    ''' Triggers an event
    ''' </summary>
    ''' <param name="evRef"></param>
    ''' <param name="reason"></param>
    ''' <param name="line"></param>
    ''' <param name="voice_command"></param>
    ''' <param name="wait"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TriggerEvent_local(evRef As Integer, Optional reason As String = "", Optional line As Short = 0, Optional voice_command As String = "", Optional wait As Boolean = False) As Boolean

        ' Queues an event to run now on request. The retrigger period is checked here against the
        ' current time, and the event is then queued with force_retrigger True, so the inline path
        ' of ProcessEventItem does not check it again. With wait True it polls Triggered every 10
        ' ms for up to 60 seconds while pumping UI messages, and returns False if the flag was not
        ' set in time. An unknown event or any exception returns False.
        Dim ev As EventClass = Nothing

        Try
            ev = EventManager.GetEvent(evRef)
        Catch
            ev = Nothing
        End Try

        If ev Is Nothing Then Return False

        Dim origevname As String = ""

        'TEST IF THE RETRIGGER RULES would ALLOW THIS EVENT TO RUN!
        If ev.RetriggerChkOK(DateTime.Now) = False Then Return False

        Try


            ' The reason, or "External Trigger" when empty, is followed by EventName in
            ' parentheses to form the queued message.
            If Not reason = "" Then
                origevname = reason
            Else
                origevname = "External Trigger"
            End If
            ' Cleared first so the wait below only sees the flag that EventProcess sets for this
            ' run.
            ev.Triggered = False
            EventEnqueue(ev, origevname & " (" & EventName(ev) & ")", Now, "", line, voice_command, True)

            If wait Then
                WriteMon("Event", "START WAIT")
                'need to watch triggered and have a timeout on the loop as well
                Dim start As DateTime = Now

                Do
                    If ev.Triggered Then
                        Exit Do
                    Else
                        Application.DoEvents()
                        Thread.Sleep(10)
                    End If
                Loop While DateDiff(DateInterval.Second, start, Now) < 60 ' 60 seconds
                WriteMon("Event", "DONE WAIT")



                ' Reached after the 60-second limit, or sooner once Triggered is set; only the
                ' flag decides the result.
                If ev.Triggered = False Then Return False
            End If

            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Queue events to run
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EventEnqueue(ByRef ev As Classes.EventClass, ByVal reason As String, ByVal ref_time As DateTime, ByVal host As String, ByVal Phone_Line As Integer, ByVal voice_command As String, Optional ByVal force_retrigger As Boolean = False)


        ' Builds an EventItem and starts it; nothing happens while gEnableEventProcessing is off.
        ' An IsPriority event runs through ProcessEventItem on the caller's thread. For trigger
        ' reports that is the evaluator thread, so later reports wait until it returns. Any other
        ' event is queued on the thread pool.
        If gEnableEventProcessing = False Then Exit Sub

        Dim qsize As Integer
        Dim worker_threads As Integer
        If (gDebug And DMess.DebugEventsGen) = DMess.DebugEventsGen Then
            ' Debug only: logs how many worker threads are free.
            Call Threading.ThreadPool.GetAvailableThreads(worker_threads, qsize)
            fDEBUG_EVENTS("Available threads for events: " & worker_threads.ToString)
        End If

        If voice_command Is Nothing Then voice_command = ""

        Try
            'Comparing a DateTime object on its low value tells you that it is uninitialized
            If ref_time = Nothing Then ref_time = Now
            ' MaxValue is treated as no time as well, so both extremes become Now.
            If ref_time = DateTime.MaxValue Then ref_time = Now

            Dim ei As New Classes.EventItem(ev.evRef, ref_time, host, voice_command, Phone_Line)
            ei.msg = reason
            ei.force_retrigger = force_retrigger
            ei.event_name = ev.Name

            If ev.MiscCheck(evMISC.IsPriority) Then
                If (gDebug And DMess.DebugEventsGen) = DMess.DebugEventsGen Then fDEBUG_EVENTS("Executing Priority Event " & ev.Name)
                ProcessEventItem(ei)
            Else
                If (gDebug And DMess.DebugEventsGen) = DMess.DebugEventsGen Then fDEBUG_EVENTS("Executing Event " & ev.Name)
                fDEBUG_THREADPOOL("Launching thread from EventEnqueue ev.evref: " & ev.evRef.ToString)
                ' QueueUserWorkItem passes ei as the state object, and ProcessEventItem runs with
                ' AllowThreading at its default of True.
                ThreadPool.QueueUserWorkItem(AddressOf ProcessEventItem, ei)
            End If

        Catch ex As Exception
            WriteMon("Error", "Queueing event: " & ex.Message)
        End Try

    End Sub

    'Created because two existing global variables were having issues due to being accessed by multiple threads.
    Public Sub TriggerEvalEnqueue(TrigEval As Classes.clsEventTriggerEval_BASE, Optional Priority As Boolean = False)

        ' Entry point for every trigger report. The report is dropped when it is Nothing, when the
        ' automation engine is paused, or when event processing is off. Otherwise it goes on the
        ' priority or normal queue, created here if needed, and the evaluator is woken.
        If TrigEval Is Nothing Then Exit Sub

        'not processing events, exit
        If gAutomationEnginePaused Then Exit Sub
        If gEnableEventProcessing = False Then Exit Sub

        If (gDebug And DMess.DebugEventsGen) = DMess.DebugEventsGen Then fDEBUG_EVENTS("Queuing Trigger Evaluation: " & TrigEval.EventTriggerEvalType.ToString & " Queue size is: " & gEventTriggerEvalQueue.Count.ToString())

        Try
            If gEventTriggerEvalQueue Is Nothing Then gEventTriggerEvalQueue = New ConcurrentQueue(Of clsEventTriggerEval_BASE)
            If gEventTriggerEvalPriorityQueue Is Nothing Then gEventTriggerEvalPriorityQueue = New ConcurrentQueue(Of clsEventTriggerEval_BASE)

            If Priority Then
                gEventTriggerEvalPriorityQueue.Enqueue(TrigEval)
            Else
                gEventTriggerEvalQueue.Enqueue(TrigEval)
            End If
            ' Set after the enqueue, so the woken evaluator is sure to find the item.
            AREV_TriggerEvaluator_EV.Set()

        Catch ex As Exception
            WriteMon("Error", "Queueing event trigger evaluation: " & ex.Message)
        End Try

    End Sub

    Public Sub HandlePOP(m1 As eMailEntry)

        ' A received mail becomes a normal-priority report stamped with the current time. The
        ' evaluator matches its entry against POP mail triggers.
        If m1 Is Nothing Then Exit Sub

        Dim new_entry As New clsEventTriggerEval_EMAIL
        new_entry.TimeVal = Now
        new_entry.mEntry = m1
        TriggerEvalEnqueue(new_entry)

    End Sub


    ''' <summary>
    ''' Queues the time trigger evaluation and runs the periodic maintenance.  Acts as a component of the scheduler that is run every second. 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub HandleTimeChange(timeval As Date)

        ' Called for each processed second by the scheduler and for each replayed minute by
        ' CatchUp. The time report is only queued here, so trigger matching happens later on the
        ' evaluator thread. Everything else is housekeeping on this thread, most of it only at
        ' second 0 of a minute.
        Dim time_eval As New Classes.clsEventTriggerEval_TIME
        time_eval.TimeVal = timeval
        TriggerEvalEnqueue(time_eval)
        EventManager.UpdateTimerDevices()

        Dim ev As Classes.EventClass = Nothing
        Dim ev_et As DateTime
        Dim ed As New Classes.clsNoLog
        Dim local_ev As List(Of Classes.EventClass)
        Dim ei As Classes.EvTrig_BASE
        Dim special_processing As enumSpecialProcessing = enumSpecialProcessing.No_Processing

        'this explains why the time change is being triggered
        'i.e. changed to different time zone or Daylight Savings Time or manual clock change
        If gCatchingUp = False Then
            ' Outside catch-up, any step other than exactly one second from the previous call is
            ' logged as a clock change, e.g. 10:00:00 followed by 11:00:01 after a daylight-saving
            ' jump.
            If DateAdd(DateInterval.Second, 1, gAuditTime) <> timeval Then
                WriteMon("System", "System clock changed from: " & gAuditTime & " to: " & timeval)
            End If
        End If

        gAuditTime = timeval

        'CATCH UP CHECK - RUN THROUGH ALL EVENTS THAT NEED TO CATCH UP, AND REMOVE ANY PAST DUE EVENTS
        If gCatchingUp Then
            ' During catch-up, one-shot time events (AllowOnce) that are not marked DoesCatchup
            ' are deleted once their trigger and group come true at the replayed time, because the
            ' evaluator will not run them. Events marked DoesCatchup are left to normal
            ' evaluation.
            Dim events As List(Of EventClass) = Nothing
            'Collect all the delayed triggers that we're waiting for and store them here.
            Dim eventsStorage As New List(Of EventClass)
            Dim gett As EvTrig_TIME = Nothing
            Dim eval_data As New clsEventTriggerEval_TIME
            eval_data.TimeVal = timeval

            events = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.trigTIME)
            If Not events Is Nothing Then

                If events.Count > 0 Then
                    For Each ev In events
                        If ev Is Nothing Then Continue For
                        'Check MISC SECTION
                        If Not ev.MiscCheck(evMISC.AllowOnce) Then Continue For
                        If ev.MiscCheck(evMISC.DoesCatchup) Then Continue For

                        Dim triggers() As EvTrig_BASE = ev.Triggers.GetAllMains
                        If triggers Is Nothing Then Continue For
                        If triggers.Count < 1 Then Continue For

                        For Each ei In triggers
                            If ei Is Nothing Then Continue For
                            If ei.TriggerType <> TRIGGER_TYPE.trigTIME Then Continue For
                            Try
                                gett = ei
                            Catch ex As Exception
                                gett = Nothing
                            End Try
                            If gett Is Nothing Then Continue For
                            If gett.TriggerConfigured = False Then Continue For


                            'Check the trigger condition and device values
                            If gett.TriggerTrue(TimeVal:=eval_data.TimeVal) = True Then
                                If TriggerEval_REMAINING(eval_data.TimeVal, ev, gett.TriggerGroupID) = True Then
                                    ' Collected here and deleted in a second pass after the scan
                                    ' over the lookup results has ended.
                                    eventsStorage.Add(ev)
                                    Exit For
                                End If
                            End If
                        Next
                    Next
                End If

            End If
            'Remove the past due events collected above
            If eventsStorage IsNot Nothing Then
                If eventsStorage.Count > 0 Then
                    For Each ev In eventsStorage
                        If ev Is Nothing Then Continue For

                        If ev.MiscCheck(evMISC.NO_LOG) = False Then
                            WriteMon("Warning", "Removing delayed event that did not get run perhaps due to HomeSeer being shut down: " & EventName(ev))
                        End If

                        ' Deleted from the database first, then from the event manager, matching
                        ' the order used for one-shot events in EventProcess.
                        Database_Utils.DoDBConfigItem(DBDoWhat.EventDelete, Nothing, ev.evRef)
                        EventManager.RemoveEvent(ev.evRef)

                    Next

                End If

            End If

        End If

        ' Uses the current clock rather than timeval, so during catch-up this follows real time.
        ' Runs at second 50 of every tenth minute, e.g. 10:20:50.
        If Minute(Now) Mod 10 = 0 And Second(Now) = 50 Then
            'REMOVE OLD ITEMS DELETED OR EDITED FROM LOGS
            'Keep an eye on gcolNoLog if this is kept the stuff will be kept forever
            If gcolNoLog.Count > 0 Then
                Try
                    Dim lstNoLogEnum As IDictionaryEnumerator = gcolNoLog.GetEnumerator
                    ' Keys are collected into a queue first and removed afterwards, so the
                    ' collection is not changed while its enumerator is in use.
                    Dim q As New System.Collections.Queue, s As String = ""
                    Do While lstNoLogEnum.MoveNext()
                        ed = CType(lstNoLogEnum.Value, clsNoLog)
                        ' An entry is dropped when DateDiff counts more than one hour boundary
                        ' between its date and now, in either direction. For example, 10:59 to
                        ' 12:00 counts 2 and is dropped, while 10:05 to 11:55 counts 1 and is
                        ' kept.
                        If Math.Abs(DateDiff(DateInterval.Hour, ed.dteDate, Now)) > 1 Then
                            s = CStr(lstNoLogEnum.Key)
                            q.Enqueue(s)
                        End If
                    Loop
                    Do While q.Count > 0
                        s = CStr(q.Dequeue)
                        gcolNoLog.Remove(s)
                    Loop
                Catch ex As Exception
                End Try

            End If
        End If
        ' Everything below runs only at second 0 of a minute.
        If timeval.Second <> 0 Then
            Exit Sub
        End If
        If Not gCatchingUp Then
            ' Each live minute is saved to powerfail.ini as last_event_time; this is skipped
            ' during catch-up.
            SaveSettingWithFile("Settings", "last_event_time", DateToStringHSFormat(timeval), "powerfail.ini")
            ' At 3:00, outside catch-up, stops and one second later restarts through
            ' gPISC_Ref.MyHSStartStop. Failures are logged as warnings.
            If timeval.Minute = 0 AndAlso timeval.Hour = 3 Then
                Try
                    gPISC_Ref.MyHSStartStop(False, False)
                    Thread.Sleep(1000)
                    gPISC_Ref.MyHSStartStop(True, True)
                Catch ex As Exception
                    WriteMon(CStr(ELogType.Warning), "Error restarting MyHS connection: " & ex.Message)
                End Try
            End If
        End If

        Try

            If timeval.Minute = 0 AndAlso timeval.Hour = 1 Or timeval.Hour = 4 Then
                GetSunRiseSunSet()
            End If
        Catch ex As Exception
            WriteMon("Error", "HandleTimeChange 1:00/4:00 Section: " & ex.Message)
        End Try

        ' Every fifth minute, the log database is checked and, if DBLogNeedsPrune says so, pruned
        ' on a thread-pool thread.
        If timeval.Minute Mod 5 = 0 Then

            'if needed compress the hslog.db file
            If DBLogNeedsPrune() Then
                Try
                    fDEBUG_THREADPOOL("Launching thread from HandleTimeChange Prune HS Log")
                    ThreadPool.QueueUserWorkItem(AddressOf PruneHSLog)
                Catch ex As Exception
                    WriteMon("Log Error", "Failed to launch log pruning procedure from HTC: " & ex.Message)
                End Try
            End If
        End If

        If Not HSDBEnergy Is Nothing Then

            ' Runs at minute 6 of hours 1, 5, 9, 13, 17 and 21; the double negative is true
            ' exactly for the first five, and 21 is added by the Or. At those times, energy
            ' database compaction is queued, notifications are refreshed, an update check runs,
            ' and marked notifications are deleted.
            If timeval.Minute = 6 Then
                If Not (Not timeval.Hour = 1 And Not timeval.Hour = 5 And Not timeval.Hour = 9 And
                   Not timeval.Hour = 13 And Not timeval.Hour = 17) Or timeval.Hour = 21 Then

                    Try
                        fDEBUG_THREADPOOL("Launching thread from HandleTimeChange Compact Energy DB")
                        ThreadPool.QueueUserWorkItem(AddressOf CompactEnergyDatabase)
                    Catch ex As Exception
                        WriteMon("Energy Error", "Failed to launch Energy database compaction procedure from HTC: " & ex.Message)
                    End Try

                    'Time to refresh any notifications (just error states for now)
                    gNotificationManager.RefreshNotifications(force_update:=True)

                    Dim V As String = ""
                    CheckUpdateAvailable(V)

                    gNotificationManager.DeleteMarked()

                End If

            End If

        End If

        ' Minutes 2, 7, 12 and so on up to 57, since (2 - 2) Mod 5 = 0 and (7 - 2) Mod 5 = 0.
        ' Minute 0 gives -2 because VB Mod keeps the sign. Pruning is skipped while gEnergySizeMB
        ' is 0.
        If (timeval.Minute - 2) Mod 5 = 0 Then
            If gEnergySizeMB = 0 Then
                'db not created exit
            Else
                If DBEnergyNeedsPrune() Then
                    Try
                        fDEBUG_THREADPOOL("Launching thread from HandleTimeChange Prune Energy DB Log")
                        ThreadPool.QueueUserWorkItem(AddressOf PruneEnergyDatabase)
                    Catch ex As Exception
                        WriteMon("Energy Error", "Failed to launch Energy database pruning procedure from HTC: " & ex.Message)
                    End Try
                End If
            End If
        End If

        'SPECIAL EVENTS SECTION
        Try
            ' Midnight selects day-time triggers and noon selects night-time triggers for a new
            ' random offset, so each offset is set at least six hours before its trigger time.
            If TimeSpan.Equals(timeval.TimeOfDay, #12:00:00 AM#.TimeOfDay) Then
                special_processing = enumSpecialProcessing.Morning
            ElseIf TimeSpan.Equals(timeval.TimeOfDay, #12:00:00 PM#.TimeOfDay) Then
                special_processing = enumSpecialProcessing.Noon
            Else
                special_processing = enumSpecialProcessing.No_Processing
            End If
            If special_processing = enumSpecialProcessing.Morning Or special_processing = enumSpecialProcessing.Noon Then
                Try
                    local_ev = EventManager.GetEvents("All Groups", "All Types")
                    Try
                        For Each ev In local_ev
                            If ev Is Nothing Then Continue For
                            ' Only events flagged InsertRandomDelay are touched, and only their
                            ' time-of-day triggers.
                            If Not ev.MiscCheck(evMISC.InsertRandomDelay) Then Continue For
                            Dim all_triggers() As Classes.EvTrig_BASE = ev.Triggers.GetAll
                            For Each ei In all_triggers
                                If ei Is Nothing Then Continue For
                                Select Case ei.TriggerType
                                    Case TRIGGER_TYPE.trigTIME
                                        Dim eit As EvTrig_TIME = CType(ei, EvTrig_TIME)
                                        Try
                                            ev_et = eit.ev_time
                                            If special_processing = enumSpecialProcessing.Morning Then
                                                'INSERT A DELAY IF APPROPRIATE
                                                If ev_et.TimeOfDay >= CDate("6:00 AM").TimeOfDay And ev_et.TimeOfDay < CDate("6:00 PM").TimeOfDay Then
                                                    eit.security_offset = GenerateSecurityOffset()
                                                End If
                                            ElseIf special_processing = enumSpecialProcessing.Noon Then
                                                'INSERT A DELAY IF APPROPRIATE
                                                If ev_et.TimeOfDay >= CDate("6:00 PM").TimeOfDay Or ev_et.TimeOfDay < CDate("6:00 AM").TimeOfDay Then
                                                    eit.security_offset = GenerateSecurityOffset()
                                                End If
                                            End If
                                        Catch ex As Exception
                                            WriteMon("Warning", "Possible exception on 12M/TIME section of HandleTimeChange: " & ex.Message)
                                        End Try
                                End Select
                            Next
                        Next
                    Catch ex As Exception
                        WriteMon("Warning", "Possible exception on 12AM/PM section of HandleTimeChange: " & ex.Message)
                    End Try
                Catch ex As Exception
                    WriteMon("Error", "HandleTimeChange error (EE-2), " & ex.Message)
                End Try
            End If
            'Run BackupManager code to backup if necessary
            BackupManager.CheckTimeToBackup(timeval)
        Catch ex As Exception
            WriteMon("Error", "In special time processing: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Replays missed time in one-minute steps. gCatchingUp stays set for the whole replay, which
    ''' idles the scheduler thread and limits the evaluator to events marked DoesCatchup. It is
    ''' cleared afterwards even if an exception ended the loop.
    ''' </summary>
    Public Sub CatchUp(ByVal old_time As Date)
        Dim cur_time As Date = old_time
        Dim diff As Long
        gCatchingUp = True
        Try
            Dim timeval As Date = DateTime.Now
            timeval = timeval.AddTicks(-(timeval.Ticks Mod TimeSpan.TicksPerSecond))
            ' The start is PowerfailHours before the current whole second. Example: with
            ' PowerfailHours 2 at 14:30:12, the replay starts at 12:30:12 and calls
            ' HandleTimeChange for 12:30:12, 12:31:12 and so on.
            cur_time = DateAdd(DateInterval.Hour, -PowerfailHours, timeval)
            WriteMon("System", "Synchronizing events from " & cur_time.ToString & " until now")

            Do
                ' Keeps the UI message loop responsive during a long replay.
                Application.DoEvents()

                HandleTimeChange(cur_time)

                cur_time = DateAdd(DateInterval.Minute, 1, cur_time)
                ' Stops when no minute boundary separates the next step from now. Continuing the
                ' example, the step 14:30:12 against a clock of 14:30:40 gives 0, so the last
                ' replayed time was 14:29:12.
                diff = DateDiff(DateInterval.Minute, cur_time, DateTime.Now)
            Loop While diff > 0
        Catch ex As Exception
            WriteMon("Error", "Event CatchUp, " & ex.Message & " at " & ex.StackTrace)

        End Try
        gCatchingUp = False
    End Sub

End Module
End Namespace
