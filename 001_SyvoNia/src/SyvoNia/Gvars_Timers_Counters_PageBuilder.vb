Imports Scheduler
Imports Scheduler.Classes
Imports Scheduler.PageBuilderAndMenu
Imports System.Text
Imports Scheduler.clsJQuery
Imports HomeSeerAPI
Imports System.Web

Namespace SyvoNia
''' <summary>
''' Page builder for the global variable, timer and counter page. GetPage renders the full page
''' once, and postBackProc handles every later AJAX post. The three Content_ functions are shared by
''' both paths, so a postback can rebuild a whole tab by writing fresh HTML into the div that
''' GetPage gave that tab. Control ids carry the action as a prefix and the item name as a suffix.
''' postBackProc takes those ids apart again, so the prefixes and substring lengths on both sides
''' must stay in step.
''' </summary>
Class GVars_Timers_Counters_PageBuilder
    Inherits clsPageBuilder

    ''' <summary>
    ''' The page name passed to the base class becomes PageName. Every button, text box, drop list
    ''' and AJAX handler below targets PageName, so posts from those controls come back to this
    ''' instance's postBackProc.
    ''' </summary>
    Public Sub New(ByVal pagename As String)
        MyBase.New(pagename)
    End Sub

    'Handles Postbacks
    Public Overrides Function postBackProc(ByRef state As StateObject, ByVal Data As String) As String

        ' Parses the posted form data and walks every key once. Actions that need only their own
        ' key run at once: stop, resume, reset, restart, delete, increment, decrement, new timer
        ' and new counter. Actions that need values from other keys only set flags during the
        ' loop: update, clear and add of a variable, and reset-to of a timer. Those run after the
        ' loop, because the other keys can come in any order. At the end, each tab that was
        ' touched is rebuilt.
        Dim parts As Specialized.NameValueCollection
        Dim pName As String = ""
        Dim pValue As String = ""
        Dim GVarName As String = ""
        Dim GVarValue As String = ""

        Dim NewGlobalVarTypeInt As Integer
        Dim NewGlobalVarAdd As Boolean = False
        Dim ClearGvar As Boolean = False
        Dim Updategvar As Boolean = False

        ' Keyed by the lowercased, decoded variable name taken from a Value_ text box. It holds
        ' that box's text until the deferred Update step looks it up by the same lowercased name.
        Dim gvValueColl As New SortedList  'Global variable values
        Dim timerName As String = ""
        Dim resetTo As Boolean = False
        ' Keyed by the decoded timer name from a TimeSpan_ picker. It holds the parsed TimeSpan
        ' until the deferred reset-to step runs.
        Dim tSpanColl As New SortedList  'TimeSpan values
        Dim resetToTimerName As String = ""

        Dim counterName As String = ""
        Dim IncrementValue As Double

        Dim tEvent As Classes.clsEventTriggerEval_COUNTER

        ' These three flags pick which tab contents are regenerated and pushed back to the browser
        ' at the end of the method. Setting one even when an action failed still redraws that tab.
        Dim UpdateGlobalVars As Boolean = False
        Dim UpdateTimers As Boolean = False
        Dim UpdateCounters As Boolean = False

        ' ParseQueryString URL-decodes keys and values. If a key appears more than once, indexing
        ' it returns all its values joined by commas.
        parts = HttpUtility.ParseQueryString(Data)

        If parts IsNot Nothing Then
            For idx As Integer = 0 To parts.Count - 1
                pName = parts.GetKey(idx)
                If pName Is Nothing Then pName = ""
                ' Entries with a null or blank key carry no action, so they are skipped before any
                ' prefix test.
                If pName.Trim = "" Then Continue For
                pValue = parts(pName).Trim
                If pValue Is Nothing Then pValue = ""

                If pName.StartsWith("TNAME") Then
                ElseIf pName.StartsWith("NewTimer") Then
                    'add a new timer
                    pName = pName.Replace("101", "")
                    ' A blank name adds nothing. A name containing "(" is skipped silently with no
                    ' message. An existing name produces a pop-up message instead of a second
                    ' timer. UpdateTimers is set even when the add fails, so the tab is redrawn
                    ' either way.
                    If Not StringIsNullOrEmpty(pValue.Trim) Then
                        If pValue.Contains("(") Then Continue For
                        Try
                            If EventManager.TimerExists(pValue.Trim) Then
                                pageCommands.Add("popmessage", "The new timer name provided (" & pValue.Trim & ") already exists as a timer.  Please choose another.")
                            Else
                                If Not EventManager.AddTimer(New Classes.clsTIMER(pValue.Trim)) Then
                                    pageCommands.Add("popmessage", "Failed to add the new timer to the system.  Please try again.")
                                End If
                            End If
                            UpdateTimers = True
                        Catch ex As Exception
                        End Try
                    End If
                End If

                If pName.StartsWith("NewCounter") Then
                    'add a new counter
                    pName = pName.Replace("101", "")
                    ' Same rules as a new timer: blank names are ignored, names with "(" are
                    ' dropped silently, and duplicates raise a pop-up. The Counters tab is redrawn
                    ' even when the add fails.
                    If Not StringIsNullOrEmpty(pValue.Trim) Then
                        If pValue.Contains("(") Then Continue For
                        Try
                            If EventManager.CounterExists(pValue.Trim) Then
                                pageCommands.Add("popmessage", "The new counter name provided (" & pValue.Trim & ") already exists as a counter.  Please choose another.")
                            Else
                                If Not EventManager.AddCounter(New Classes.clsCOUNTER(pValue.Trim)) Then
                                    pageCommands.Add("popmessage", "Failed to add the new counter to the system.  Please try again.")
                                End If
                            End If
                            UpdateCounters = True
                        Catch ex As Exception
                        End Try
                    End If
                End If

                'Update Timers Current Times on page
                If pName.Trim = "action" And pValue.Trim = "updatetime" Then

                    ' This branch answers the "action=updatetime" post that GetPage's AJAX handler
                    ' sends every 1000 ms. It rewrites only the small per-item divs, never whole
                    ' tabs, so typing in other fields is not disturbed.
                    Dim tTimers As Classes.clsTIMER() = EventManager.GetTimers
                    Dim MV As String
                    Dim tCounters As Classes.clsCOUNTER()

                    If tTimers IsNot Nothing Then
                        For Each tTimer As Classes.clsTIMER In tTimers

                            If tTimer Is Nothing Then Continue For

                            MV = tTimer.TimerName
                            If MV Is Nothing Then Continue For
                            If MV.Trim = "" Then Continue For

                            ' The div id is "CurrentTimer_" plus EncodeHex of the trimmed name.
                            ' This is the same id Content_Timers gives the value cell, so the new
                            ' elapsed text lands in that row.
                            divToUpdate.Add("CurrentTimer_" & EncodeHex(MV.Trim), FormatTimeSpan(tTimer.T_Elapsed(Now), True, True, True))

                            If tTimer.Running Then
                                divToUpdate.Add("RunStatus_" & EncodeHex(MV.Trim), "Running")
                            Else
                                ' Writing an empty string to the status div clears the "Running"
                                ' label once a timer has stopped.
                                divToUpdate.Add("RunStatus_" & EncodeHex(MV.Trim), "")
                            End If

                        Next
                    End If

                    'Update Counters Current Values on page
                    tCounters = EventManager.GetCounters
                    If tCounters IsNot Nothing Then
                        For Each tCounter As Classes.clsCOUNTER In tCounters

                            If tCounter Is Nothing Then Continue For

                            MV = tCounter.CounterName
                            If MV Is Nothing Then Continue For
                            If MV.Trim = "" Then Continue For

                            ' Counter values are sent as plain ToString text into the
                            ' CurrentCounter_ div of the matching row, using the same id rule as
                            ' Content_Counters.
                            divToUpdate.Add("CurrentCounter_" & EncodeHex(MV.Trim), tCounter.Value.ToString)

                        Next
                    End If

                End If

                'NEW global variable Name, must post back to get type and correct value display
                If pName.Trim = "NewVar" Then
                    ' The typed name goes through the same HtmlDecode and "___"-to-space step as
                    ' names taken from control ids. So a typed "a___b" becomes the name "a b".
                    If pValue.Trim <> "" Then
                        GVarName = pValue.Trim
                        GVarName = HttpUtility.HtmlDecode(GVarName)
                        GVarName = Replace(GVarName, "___", " ")
                    End If
                    'NEW global variable Type
                ElseIf pName.Trim = "NewVar_GVType" Then
                    ' A blank type value leaves NewGlobalVarTypeInt at 0. A non-numeric value
                    ' gives 0 from Val, and the next line replaces that 0.
                    If pValue.Trim <> "" Then
                        UpdateGlobalVars = True
                        NewGlobalVarTypeInt = Val(pValue.Trim)
                        If NewGlobalVarTypeInt = 0 Then NewGlobalVarTypeInt = 3 'Set to type Object if type not defined
                    End If
                    'NEW Global Var value
                ElseIf pName.Trim = "NewVar_Value" Then
                    ' The initial value is kept as posted, apart from the Trim at the top of the
                    ' loop. GlobalVarUpdate parses it later against the chosen type.
                    GVarValue = pValue
                    'EXIST global variable VALUE change
                ElseIf pName.Trim.StartsWith("Value_") Then

                    Dim gvVarName As String = ""
                    ' Substring(6) drops "Value_". The name is lowercased before it is decoded, so
                    ' "Value_My___Var" becomes "my___var" and then "my var". That is the same key
                    ' the Update step builds from "Update_My___Var" with Trim and ToLower.
                    gvVarName = pName.Trim.Substring(6).ToLower
                    gvVarName = HttpUtility.HtmlDecode(gvVarName) 'so var with spaces work
                    gvVarName = Replace(gvVarName, "___", " ") 'so var with spaces work
                    If gvVarName.Trim <> "" Then
                        UpdateGlobalVars = True
                        Try
                            ' SortedList.Add throws on a duplicate key. The empty Catch then keeps
                            ' the first value posted for that name and drops the later one.
                            gvValueColl.Add(gvVarName, pValue)
                        Catch ex As Exception
                        End Try
                    End If
                ElseIf pName.Trim.StartsWith("TimeSpan_") Then
                    'update timer time by time span
                    timerName = DecodeHex(pName.Trim.Substring(9))
                    Try
                        ' TimeSpan.Parse expects text such as "1.02:03:04". When parsing fails,
                        ' nothing is stored, and the deferred reset-to step reports that the time
                        ' span could not be read.
                        tSpanColl.Add(timerName, TimeSpan.Parse(pValue))
                    Catch ex As Exception
                    End Try

                ElseIf pName.Trim.ToLower = "id" Then

                    'This section gets complicated from here as there are multiple ID keys possible
                    'Each is handled in a slightly different way
                    If pValue.Trim = "NewVar_Add" Then
                        'ADD new global var
                        UpdateGlobalVars = True
                        ' Only a flag is set here. The name, type and initial value may come in
                        ' keys after this one, so the variable is created after the loop.
                        NewGlobalVarAdd = True
                    ElseIf pValue.Trim.StartsWith("Update_") Then
                        'update existing global var by setting its value
                        UpdateGlobalVars = True
                        ' Substring(7) removes "Update_". The rest is decoded the same way as a
                        ' Value_ key, so that after ToLower both give the same gvValueColl key.
                        GVarName = pValue.Trim.Substring(7)
                        GVarName = HttpUtility.HtmlDecode(GVarName) 'so var with spaces work
                        GVarName = Replace(GVarName, "___", " ") 'so var with spaces work
                        Updategvar = True
                    ElseIf pValue.Trim.StartsWith("Delete_") Then
                        'delete existing global var
                        UpdateGlobalVars = True
                        ' Delete runs immediately because it needs no other key. A blank name is
                        ' skipped. On success the message div is emptied, which removes any
                        ' earlier error text.
                        GVarName = pValue.Trim.Substring(7)
                        GVarName = HttpUtility.HtmlDecode(GVarName) 'so var with spaces work
                        GVarName = Replace(GVarName, "___", " ") 'so var with spaces work
                        Dim sres As String = ""
                        Try
                            If GVarName.Trim <> "" Then
                                Global_Utils.DeleteVar_Real(GVarName)
                            End If
                        Catch ex As Exception
                            sres = "Exception Deleting Global Variable (" & GVarName & "): " & ex.Message
                        End Try
                        If sres.Trim <> "" Then
                            Dim sOut As String = ""
                            sOut &= "<b>" & HTML_StartFont("#FF0000") & sres
                            sOut &= "</font></b><br>" & vbCrLf

                            divToUpdate.Add("Global_Var_Message", sOut)
                        Else
                            divToUpdate.Add("Global_Var_Message", "")
                        End If
                    ElseIf pValue.Trim.StartsWith("Clear_") Then
                        'update existing global var by clearing its value
                        UpdateGlobalVars = True
                        ' Clearing is deferred like Update. The name is decoded here, and the
                        ' reset to a type default happens after the loop.
                        GVarName = pValue.Trim.Substring(6)
                        GVarName = HttpUtility.HtmlDecode(GVarName) 'so var with spaces work
                        GVarName = Replace(GVarName, "___", " ") 'so var with spaces work
                        ClearGvar = True

                    ElseIf pValue.Trim.StartsWith("Stop_") Then
                        'stop a timer
                        UpdateTimers = True
                        ' The suffix after "Stop_" is the EncodeHex form of the timer name that
                        ' Content_Timers put into the button id. DecodeHex is applied to it before
                        ' the lookup. Missing timers and exceptions are both shown in red in
                        ' Timer_Message.
                        timerName = DecodeHex(pValue.Trim.Substring(5))
                        If timerName.Trim <> "" Then
                            Dim sErr As String = ""
                            Dim sTimer As Classes.clsTIMER = Nothing

                            Try
                                sTimer = EventManager.TimerGet(timerName.Trim)
                                If sTimer IsNot Nothing Then
                                    sTimer.T_Stop(Now)
                                Else
                                    sErr = "Timer " & timerName & " was not found."
                                End If
                            Catch ex As Exception
                                sErr = "Exception with STOP on Timer (" & timerName & "): " & ex.Message
                            End Try

                            If sErr.Trim <> "" Then
                                Dim sOut As String = ""
                                sOut &= "<b>" & HTML_StartFont("#FF0000") & sErr
                                sOut &= "</font></b><br>" & vbCrLf

                                divToUpdate.Add("Timer_Message", sOut)
                            Else
                                divToUpdate.Add("Timer_Message", "")
                            End If

                        End If
                    ElseIf pValue.Trim.StartsWith("Resume_") Then
                        'resume a timer
                        UpdateTimers = True
                        ' Same pattern as Stop, with a 7-character prefix. The timer's T_Resume
                        ' receives the current time.
                        timerName = DecodeHex(pValue.Trim.Substring(7))
                        If timerName.Trim <> "" Then
                            Dim sErr As String = ""
                            Dim sTimer As Classes.clsTIMER = Nothing

                            Try
                                sTimer = EventManager.TimerGet(timerName.Trim)
                                If sTimer IsNot Nothing Then
                                    sTimer.T_Resume(Now)
                                Else
                                    sErr = "Timer " & timerName & " was not found."
                                End If
                            Catch ex As Exception
                                sErr = "Exception with RESUME on Timer (" & timerName & "): " & ex.Message
                            End Try

                            If sErr.Trim <> "" Then
                                Dim sOut As String = ""
                                sOut &= "<b>" & HTML_StartFont("#FF0000") & sErr
                                sOut &= "</font></b><br>" & vbCrLf

                                divToUpdate.Add("Timer_Message", sOut)
                            Else
                                divToUpdate.Add("Timer_Message", "")
                            End If

                        End If
                    ElseIf pValue.Trim.StartsWith("Reset_") Then
                        'reset a timer
                        UpdateTimers = True
                        ' Reset sets the timer to a zero TimeSpan at the current time. Unlike the
                        ' other timer actions, it neither checks for a blank name nor writes
                        ' anything to Timer_Message, so a missing timer or an exception passes
                        ' without notice.
                        timerName = DecodeHex(pValue.Trim.Substring(6))
                        Dim sTimer As Classes.clsTIMER = Nothing

                        Try
                            sTimer = EventManager.TimerGet(timerName.Trim)
                            If sTimer IsNot Nothing Then
                                sTimer.T_ResetTo(New TimeSpan(0, 0, 0), Now)
                            End If
                        Catch ex As Exception
                            'no need to alert the user here
                        End Try


                    ElseIf pValue.Trim.StartsWith("Restart_") Then
                        'restart a timer
                        UpdateTimers = True
                        ' "Restart_" is 8 characters. The named timer gets T_Start_Restart with
                        ' the current time, and errors go to Timer_Message as for Stop.
                        timerName = DecodeHex(pValue.Trim.Substring(8))
                        If timerName.Trim <> "" Then
                            Dim sErr As String = ""
                            Dim sTimer As Classes.clsTIMER = Nothing

                            Try
                                sTimer = EventManager.TimerGet(timerName.Trim)
                                If sTimer IsNot Nothing Then
                                    sTimer.T_Start_Restart(Now)
                                Else
                                    sErr = "Timer " & timerName & " was not found."
                                End If
                            Catch ex As Exception
                                sErr = "Exception with START/RESTART on Timer (" & timerName & "): " & ex.Message
                            End Try

                            If sErr.Trim <> "" Then
                                Dim sOut As String = ""
                                sOut &= "<b>" & HTML_StartFont("#FF0000") & sErr
                                sOut &= "</font></b><br>" & vbCrLf

                                divToUpdate.Add("Timer_Message", sOut)
                            Else
                                divToUpdate.Add("Timer_Message", "")
                            End If

                        End If

                    ElseIf pValue.Trim.StartsWith("ResetTo_") Then
                        'reset a timer to a specified value

                        UpdateTimers = True

                        ' Only the name is recorded here. The matching TimeSpan_ key may come
                        ' later in the collection, so the reset waits until tSpanColl is complete.
                        timerName = DecodeHex(pValue.Trim.Substring(8))
                        resetToTimerName = timerName
                        resetTo = True

                    ElseIf pValue.Trim.StartsWith("Increment_") Then
                        'increment a counter, can be by a set value or by '1' if value is not set
                        UpdateCounters = True
                        ' "Increment_" is 10 characters. If the row's Amount_ box holds a number,
                        ' for example "5", the counter is incremented by 5.0. If the box is blank
                        ' or not numeric, the no-argument Increment is used.
                        counterName = DecodeHex(pValue.Trim.Substring(10))

                        If counterName.Trim <> "" Then
                            Dim sErr As String = ""
                            Dim sCounter As Classes.clsCOUNTER = Nothing

                            Try
                                sCounter = EventManager.CounterGet(counterName.Trim)
                                If sCounter IsNot Nothing Then
                                    If Get_Counter_Action_Value(parts, counterName, IncrementValue) Then
                                        sCounter.Increment(IncrementValue)
                                    Else
                                        sCounter.Increment()
                                    End If

                                    'trigger a counter check
                                    tEvent = New Classes.clsEventTriggerEval_COUNTER()
                                    ' After the value changes, an evaluation item carrying the
                                    ' counter name and current time is queued on Trigger. This
                                    ' lets triggers that depend on this counter see the new value.
                                    tEvent.TimeVal = Now
                                    tEvent.CounterName = counterName
                                    Trigger.TriggerEvalEnqueue(tEvent, False)


                                Else
                                    sErr = "Counter " & counterName & " was not found."
                                End If
                            Catch ex As Exception
                                sErr = "Exception with Increment on Counter (" & counterName & "): " & ex.Message
                            End Try

                            If sErr.Trim <> "" Then
                                Dim sOut As String = ""
                                sOut &= "<b>" & HTML_StartFont("#FF0000") & sErr
                                sOut &= "</font></b><br>" & vbCrLf

                                divToUpdate.Add("Counter_Message", sOut)
                            Else
                                divToUpdate.Add("Counter_Message", "")
                            End If

                        End If
                    ElseIf pValue.Trim.StartsWith("Decrement_") Then
                        'decrement a counter, can be by a set value or by '1' if value is not set
                        UpdateCounters = True
                        ' Mirrors Increment, with the same 10-character prefix length and the same
                        ' Amount_ lookup. Decrement also queues a counter trigger evaluation.
                        counterName = DecodeHex(pValue.Trim.Substring(10))

                        If counterName.Trim <> "" Then
                            Dim sErr As String = ""
                            Dim sCounter As Classes.clsCOUNTER = Nothing

                            Try
                                sCounter = EventManager.CounterGet(counterName.Trim)
                                If sCounter IsNot Nothing Then
                                    If Get_Counter_Action_Value(parts, counterName, IncrementValue) Then
                                        sCounter.Decrement(IncrementValue)
                                    Else
                                        sCounter.Decrement()
                                    End If

                                    'trigger a counter check
                                    tEvent = New Classes.clsEventTriggerEval_COUNTER()
                                    tEvent.TimeVal = Now
                                    tEvent.CounterName = counterName
                                    Trigger.TriggerEvalEnqueue(tEvent, False)

                                Else
                                    sErr = "Counter " & counterName & " was not found."
                                End If
                            Catch ex As Exception
                                sErr = "Exception with Decrement on Counter (" & counterName & "): " & ex.Message
                            End Try

                            If sErr.Trim <> "" Then
                                Dim sOut As String = ""
                                sOut &= "<b>" & HTML_StartFont("#FF0000") & sErr
                                sOut &= "</font></b><br>" & vbCrLf

                                divToUpdate.Add("Counter_Message", sOut)
                            Else
                                divToUpdate.Add("Counter_Message", "")
                            End If

                        End If

                    ElseIf pValue.Trim.StartsWith("ResetCTo_") Then
                        'reset a counter, can be to a set value or back to '0' (default)
                        UpdateCounters = True
                        ' "ResetCTo_" is 9 characters. A numeric Amount_ value, for example "10",
                        ' becomes the reset target. Otherwise the no-argument Reset is called. A
                        ' trigger evaluation is queued afterwards, as for Increment.
                        counterName = DecodeHex(pValue.Trim.Substring(9))

                        If counterName.Trim <> "" Then

                            Dim sErr As String = ""
                            Dim sCounter As Classes.clsCOUNTER = Nothing
                            Try
                                sCounter = EventManager.CounterGet(counterName.Trim)
                                If sCounter IsNot Nothing Then
                                    If Get_Counter_Action_Value(parts, counterName, IncrementValue) Then
                                        sCounter.Reset(IncrementValue)
                                    Else
                                        sCounter.Reset()
                                    End If

                                    'trigger a counter check
                                    tEvent = New Classes.clsEventTriggerEval_COUNTER()
                                    tEvent.TimeVal = Now
                                    tEvent.CounterName = counterName
                                    Trigger.TriggerEvalEnqueue(tEvent, False)

                                Else
                                    sErr = "Counter " & counterName & " was not found."
                                End If
                            Catch ex As Exception
                                sErr = "Exception with Reset on Counter (" & counterName & "): " & ex.Message
                            End Try

                            If sErr.Trim <> "" Then
                                Dim sOut As String = ""
                                sOut &= "<b>" & HTML_StartFont("#FF0000") & sErr
                                sOut &= "</font></b><br>" & vbCrLf

                                divToUpdate.Add("Counter_Message", sOut)
                            Else
                                divToUpdate.Add("Counter_Message", "")
                            End If

                        End If
                    ElseIf pValue.Trim.StartsWith("DeleteTimer_") Then
                        'delete a timer
                        timerName = DecodeHex(pValue.Trim.Substring(12))
                        ' A False result from TimerRemove is always reported as "in use by an
                        ' event", whatever caused it. The Timers tab is redrawn either way.
                        If Not EventManager.TimerRemove(timerName) Then
                            pageCommands.Add("popmessage", "Timer is in use by an event so it cannot be deleted.")
                        End If
                        UpdateTimers = True
                    ElseIf pValue.Trim.StartsWith("DeleteCounter_") Then
                        'delete a counter
                        counterName = DecodeHex(pValue.Trim.Substring(14))
                        ' Same handling as timer deletion. A False result from CounterRemove
                        ' produces the "in use" pop-up, and the Counters tab is rebuilt.
                        If Not EventManager.CounterRemove(counterName) Then
                            pageCommands.Add("popmessage", "Counter is in use by an event so it cannot be deleted.")
                        End If
                        UpdateCounters = True
                    End If

                End If

            Next
        End If


        'deal with timers

        If resetTo AndAlso resetToTimerName.Trim <> "" Then
            ' Example: ids "ResetTo_" and "TimeSpan_" with the same encoded suffix both decode to
            ' "Porch". tSpanColl("Porch") then holds the parsed span, and the timer is reset to
            ' it. If parsing failed earlier, no key exists, and the "could not be read" message is
            ' shown.
            If resetToTimerName.Trim <> "" Then
                UpdateTimers = True
                Dim sErr As String = ""
                Dim sTimer As Classes.clsTIMER = Nothing

                Try
                    sTimer = EventManager.TimerGet(resetToTimerName.Trim)
                    If sTimer IsNot Nothing Then
                        If tSpanColl.ContainsKey(resetToTimerName) Then
                            sTimer.T_ResetTo(tSpanColl.Item(resetToTimerName), Now)
                        Else
                            sErr = "The time span entered for Timer " & resetToTimerName & " could not be read."
                        End If
                    Else
                        sErr = "Timer " & resetToTimerName & " was not found."
                    End If
                Catch ex As Exception
                    sErr = "Exception with RESET TO on Timer (" & resetToTimerName & "): " & ex.Message
                End Try

                If sErr.Trim <> "" Then
                    Dim sOut As String = ""
                    sOut &= "<b>" & HTML_StartFont("#FF0000") & sErr
                    sOut &= "</font></b><br>" & vbCrLf

                    divToUpdate.Add("Timer_Message", sOut)
                Else
                    divToUpdate.Add("Timer_Message", "")
                End If

            End If
        End If

        'deal with global variables

        'Update an existing variable by assigning it a value
        If Updategvar AndAlso GVarName.Trim <> "" Then
            ' The value comes from gvValueColl under the trimmed, lowercased name. If no Value_
            ' box was posted, or the box was blank, GVarValue is "". In that case nothing is saved
            ' and no message is written.
            UpdateGlobalVars = True
            GVarValue = ""

            Try
                GVarValue = gvValueColl.Item(GVarName.Trim.ToLower).ToString
            Catch ex As Exception
                GVarValue = ""
            End Try

            If GVarValue.Trim <> "" Then
                Dim objGVar As Object = Nothing
                Dim sres As String = ""
                Dim gvType As Classes.GlobalVariableTypes = Nothing

                Try
                    ' The variable's current object decides the target type. GlobalVarUpdate first
                    ' saves that object back, then parses GVarValue into the same type and saves
                    ' it again. A variable holding an Integer therefore accepts only text that
                    ' Integer.TryParse accepts.
                    objGVar = SyvoNia.Global_Utils.GetVar_Real(GVarName)
                    If objGVar IsNot Nothing Then
                        gvType = GlobalVariableType(objGVar)
                        GlobalVarUpdate(sres, objGVar, gvType, GVarValue, GVarName)
                    End If


                Catch ex As Exception
                    sres = "Exception applying update to Global Variable (" & GVarName & "): " & ex.Message
                End Try

                If sres.Trim <> "" Then
                    Dim sOut As String = ""
                    sOut &= "<b>" & HTML_StartFont("#FF0000") & sres
                    sOut &= "</font></b><br>" & vbCrLf

                    divToUpdate.Add("Global_Var_Message", sOut)
                Else
                    divToUpdate.Add("Global_Var_Message", "")
                End If

            End If
        End If


        'Update an existing variable by clearing its value
        If ClearGvar AndAlso GVarName.Trim <> "" Then
            ' Clearing writes a fresh default of the variable's current type straight into
            ' GlobalSysVariables under the trimmed, lowercased name. For example, an Integer
            ' becomes 0 and a String becomes "". If no entry has that key, nothing changes and the
            ' message div is simply emptied.
            UpdateGlobalVars = True

            Dim objGVar As Object = Nothing
            Dim sres As String = ""
            Dim gvType As Classes.GlobalVariableTypes = Nothing

            Try
                objGVar = SyvoNia.Global_Utils.GetVar_Real(GVarName)
                If objGVar IsNot Nothing Then
                    gvType = GlobalVariableType(objGVar)

                    Dim NewVarObj As Object = Nothing
                    NewVarObj = CreateGlobalVariableObject(gvType)
                    If GlobalSysVariables IsNot Nothing AndAlso GlobalSysVariables.Count > 0 Then
                        If GlobalSysVariables.ContainsKey(GVarName.Trim.ToLower) Then
                            GlobalSysVariables(GVarName.Trim.ToLower) = NewVarObj
                        End If
                    End If
                End If
            Catch ex As Exception
                sres = "Exception clearing Global Variable (" & GVarName & "): " & ex.Message
            End Try

            If sres.Trim <> "" Then
                Dim sOut As String = ""
                sOut &= "<b>" & HTML_StartFont("#FF0000") & sres
                sOut &= "</font></b><br>" & vbCrLf

                divToUpdate.Add("Global_Var_Message", sOut)
            Else
                divToUpdate.Add("Global_Var_Message", "")
            End If

        End If


        'Add new variable to global variables with type and set value if applicable
        If NewGlobalVarAdd Then
            ' An undefined type number falls back to the value 3, in the same way as the fallback
            ' used during parsing.
            UpdateGlobalVars = True
            If Not [Enum].IsDefined(GetType(Classes.GlobalVariableTypes), NewGlobalVarTypeInt) Then
                NewGlobalVarTypeInt = 3 'default to Object on an undefined type
            End If

            If GVarName.Trim <> "" Then
                Dim res As String = ""

                Try
                    ' CreateVar_Real reports through its return string: an empty string means the
                    ' variable was created. Any text, or an exception message, is shown in red,
                    ' and the type and initial value are then not applied.
                    res = Global_Utils.CreateVar_Real(GVarName)
                Catch ex As Exception
                    res = ex.Message
                End Try

                If res.Trim <> "" Then
                    Dim sOut As String = ""
                    sOut &= "<b>" & HTML_StartFont("#FF0000") & res
                    sOut &= "</font></b><br>" & vbCrLf

                    divToUpdate.Add("Global_Var_Message", sOut)
                Else
                    ' The type number is cast to the enum, and a default object of that type is
                    ' made. GlobalVarUpdate saves that default first, then tries the posted
                    ' initial value. So the variable keeps the default if the initial value does
                    ' not parse.
                    Dim eType As Classes.GlobalVariableTypes = CType(NewGlobalVarTypeInt, Classes.GlobalVariableTypes)
                    Dim obj As Object = CreateGlobalVariableObject(eType)

                    GlobalVarUpdate(res, obj, eType, GVarValue, GVarName)

                End If
            End If
        End If

        ' These div ids are the tabDIVID values set in GetPage. The regenerated HTML replaces a
        ' whole tab's contents, so new, deleted or changed rows appear without a full page reload.
        If UpdateGlobalVars Then divToUpdate.Add("Slide_GlobalVars_content", Content_Global_Variables())
        If UpdateTimers Then divToUpdate.Add("Slide_Timers_content", Content_Timers())
        If UpdateCounters Then divToUpdate.Add("Slide_Counters_content", Content_Counters())

        ' After the div updates and page commands are queued, handling passes to the base class
        ' postBackProc with the same state and data.
        Return MyBase.postBackProc(state, Data)

    End Function

    ''' <summary>
    ''' Scans all posted keys for an "Amount_" box whose decoded suffix equals CName, ignoring case
    ''' and surrounding spaces. The first such box decides the result. True means CVal holds its
    ''' parsed number. False means the box was absent, blank or non-numeric, and the caller then
    ''' uses the no-argument counter method.
    ''' </summary>
    Private Function Get_Counter_Action_Value(ByRef parts As Specialized.NameValueCollection, ByVal CName As String, ByRef CVal As Double) As Boolean

        If parts Is Nothing Then Return False
        If parts.Count < 1 Then Return False

        If CName Is Nothing Then Return False
        If CName.Trim = "" Then Return False

        ' CVal is reset before scanning, so a False return after this point leaves it at 0.0
        ' rather than a value from an earlier counter.
        CVal = 0.0

        Dim Anamekey As String = ""
        Dim Avalue As String = ""
        Dim sTempName As String = ""

        Try
            For i As Integer = 0 To parts.Count - 1
                Anamekey = parts.GetKey(i)
                If Anamekey Is Nothing Then Anamekey = ""
                If Anamekey.Trim = "" Then Continue For

                Avalue = parts(Anamekey).Trim

                If Anamekey.Trim.StartsWith("Amount_") Then
                    sTempName = Anamekey.Trim.Substring(7)
                    sTempName = DecodeHex(sTempName) 'amount box is named by the hex encoded counter name

                    ' Boxes of other counters are skipped. Amounts in other rows of the same form
                    ' therefore never affect this counter.
                    If sTempName.Trim.ToLower <> CName.Trim.ToLower Then Continue For

                    If Avalue Is Nothing Then Return False
                    If Avalue.Trim = "" Then Return False
                    ' The text must pass both IsNumeric and Double.TryParse. If either rejects it,
                    ' the caller falls back to the default step.
                    If Not IsNumeric(Avalue.Trim) Then Return False

                    If Double.TryParse(Avalue.Trim, CVal) Then
                        Return True
                    Else
                        Return False
                    End If

                End If
            Next


        Catch ex As Exception
            ' Any exception during the scan is logged through WriteMon with the "Error" type, and
            ' the method then reports no amount.
            WriteMon("Error", "Exception getting value from Counter Action in Counters web page: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
            Return False
        End Try

        Return False


    End Function

    ''' <summary>
    ''' Saves obj under VarName, then, if VarValueHold is not Nothing, parses that text into the
    ''' type given by GVT and saves the parsed value. Each failure text is returned through sRes and
    ''' also written in red to Global_Var_Message. Success empties that div.
    ''' </summary>
    Private Sub GlobalVarUpdate(ByRef sRes As String, ByRef obj As Object, ByRef GVT As Classes.GlobalVariableTypes, ByRef VarValueHold As String, ByVal VarName As String)

        Try
            ' With no object there is nothing to save. The method returns without changing sRes or
            ' any div, which is what happens when CreateGlobalVariableObject returns Nothing.
            If obj Is Nothing Then Exit Sub

            sRes = ""

            Try
                ' This first save stores the object as-is, either the default or the current
                ' value. The variable has that type even if the parse that follows fails.
                sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, obj)

            Catch ex As Exception
                sRes = ex.Message
            End Try

            ' A non-empty result from SaveVar_Real counts as a failure. It is displayed, and no
            ' value parsing is tried.
            If sRes.Trim <> "" Then
                Dim sOut As String = ""
                sOut &= "<b>" & HTML_StartFont("#FF0000") & sRes
                sOut &= "</font></b><br>" & vbCrLf

                divToUpdate.Add("Global_Var_Message", sOut)
                Exit Sub
            Else
                ' The add and update paths always pass a String, so this branch is taken for them.
                ' The final Else only empties the message div.
                If VarValueHold IsNot Nothing Then
                    sRes = ""

                    'try to set value

                    Select Case GVT
                        ' Object and Invalid have no parse rule. sRes stays "", no second save
                        ' happens, and the message div is cleared.
                        Case Classes.GlobalVariableTypes.System_Object
                        Case Classes.GlobalVariableTypes.Invalid
                        Case Classes.GlobalVariableTypes.System_Boolean
                            Dim bOut As Boolean
                            ' Boolean.TryParse accepts "True" or "false" in any letter case, but
                            ' not "1" or "yes". Those values show the "could not be parsed"
                            ' message.
                            If Boolean.TryParse(VarValueHold, bOut) Then
                                Try
                                    sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, bOut)

                                Catch ex As Exception
                                    sRes = ex.Message
                                End Try
                            Else
                                sRes = "The initial value could not be parsed into the variable type created."
                            End If
                        Case Classes.GlobalVariableTypes.System_Byte
                            Dim bOut As Byte
                            If Byte.TryParse(VarValueHold, bOut) Then
                                Try
                                    sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, bOut)

                                Catch ex As Exception
                                    sRes = ex.Message
                                End Try
                            Else
                                sRes = "The initial value could not be parsed into the variable type created."
                            End If
                        Case Classes.GlobalVariableTypes.System_DateTime
                            Dim bOut As DateTime
                            ' DateTime.TryParse uses the current culture. The same text can
                            ' therefore be accepted or rejected depending on the server's regional
                            ' settings.
                            If DateTime.TryParse(VarValueHold, bOut) Then
                                Try
                                    sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, bOut)

                                Catch ex As Exception
                                    sRes = ex.Message
                                End Try
                            Else
                                sRes = "The initial value could not be parsed into the variable type created."
                            End If
                        Case Classes.GlobalVariableTypes.System_Decimal
                            Dim bOut As Decimal
                            If Decimal.TryParse(VarValueHold, bOut) Then
                                Try
                                    sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, bOut)

                                Catch ex As Exception
                                    sRes = ex.Message
                                End Try
                            Else
                                sRes = "The initial value could not be parsed into the variable type created."
                            End If
                        Case Classes.GlobalVariableTypes.System_Double
                            Dim bOut As Double
                            If Double.TryParse(VarValueHold, bOut) Then
                                Try
                                    sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, bOut)

                                Catch ex As Exception
                                    sRes = ex.Message
                                End Try
                            Else
                                sRes = "The initial value could not be parsed into the variable type created."
                            End If
                        Case Classes.GlobalVariableTypes.System_Integer
                            Dim bOut As Integer
                            ' Values outside the type's range fail TryParse. For example,
                            ' "3000000000" fails for Integer and shows the parse message, while
                            ' the previously saved object stays in place.
                            If Integer.TryParse(VarValueHold, bOut) Then
                                Try
                                    sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, bOut)

                                Catch ex As Exception
                                    sRes = ex.Message
                                End Try
                            Else
                                sRes = "The initial value could not be parsed into the variable type created."
                            End If
                        Case Classes.GlobalVariableTypes.System_Long
                            Dim bOut As Long
                            If Long.TryParse(VarValueHold, bOut) Then
                                Try
                                    sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, bOut)

                                Catch ex As Exception
                                    sRes = ex.Message
                                End Try
                            Else
                                sRes = "The initial value could not be parsed into the variable type created."
                            End If
                        Case Classes.GlobalVariableTypes.System_SByte
                            Dim bOut As SByte
                            If SByte.TryParse(VarValueHold, bOut) Then
                                Try
                                    sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, bOut)

                                Catch ex As Exception
                                    sRes = ex.Message
                                End Try
                            Else
                                sRes = "The initial value could not be parsed into the variable type created."
                            End If
                        Case Classes.GlobalVariableTypes.System_Short
                            Dim bOut As Short
                            If Short.TryParse(VarValueHold, bOut) Then
                                Try
                                    sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, bOut)

                                Catch ex As Exception
                                    sRes = ex.Message
                                End Try
                            Else
                                sRes = "The initial value could not be parsed into the variable type created."
                            End If
                        Case Classes.GlobalVariableTypes.System_Single
                            Dim bOut As Single
                            If Single.TryParse(VarValueHold, bOut) Then
                                Try
                                    sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, bOut)

                                Catch ex As Exception
                                    sRes = ex.Message
                                End Try
                            Else
                                sRes = "The initial value could not be parsed into the variable type created."
                            End If
                        ' A String variable takes the posted text directly with no parsing. An
                        ' empty initial value is saved as an empty string.
                        Case Classes.GlobalVariableTypes.System_String
                            Try
                                sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, VarValueHold)
                            Catch ex As Exception
                                sRes = ex.Message
                            End Try
                        Case Classes.GlobalVariableTypes.System_UInteger
                            Dim bOut As UInt32
                            If UInt32.TryParse(VarValueHold, bOut) Then
                                Try
                                    sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, bOut)

                                Catch ex As Exception
                                    sRes = ex.Message
                                End Try
                            Else
                                sRes = "The initial value could not be parsed into the variable type created."
                            End If
                        Case Classes.GlobalVariableTypes.System_ULong
                            Dim bOut As UInt64
                            If UInt64.TryParse(VarValueHold, bOut) Then
                                Try
                                    sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, bOut)

                                Catch ex As Exception
                                    sRes = ex.Message
                                End Try
                            Else
                                sRes = "The initial value could not be parsed into the variable type created."
                            End If
                        Case Classes.GlobalVariableTypes.System_UShort
                            Dim bOut As UInt16
                            If UInt16.TryParse(VarValueHold, bOut) Then
                                Try
                                    sRes = SyvoNia.Global_Utils.SaveVar_Real(VarName.Trim, bOut)

                                Catch ex As Exception
                                    sRes = ex.Message
                                End Try
                            Else
                                sRes = "The initial value could not be parsed into the variable type created."
                            End If
                    End Select


                    ' A single outcome message covers every branch of the Select: red text on
                    ' failure, and an empty div on success.
                    If sRes.Trim <> "" Then
                        Dim sOut As String = ""
                        sOut &= "<b>" & HTML_StartFont("#FF0000") & sRes
                        sOut &= "</font></b><br>" & vbCrLf

                        divToUpdate.Add("Global_Var_Message", sOut)
                    Else
                        divToUpdate.Add("Global_Var_Message", "")
                    End If

                Else
                    divToUpdate.Add("Global_Var_Message", "")
                End If

            End If


        Catch ex As Exception
            ' An unexpected exception is recorded only in sRes. No div is written on this path.
            sRes = "Global Variable Update Exception: " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Returns a default instance for each variable type: False, 0, 0.0, an empty String, a new
    ''' plain Object, and for DateTime the value 0001-01-01 00:00:00. Invalid and any other value
    ''' give Nothing, and callers then save or assign Nothing.
    ''' </summary>
    Private Function CreateGlobalVariableObject(ByVal GVT As Classes.GlobalVariableTypes) As Object

        'create matching object
        Select Case GVT

            Case Classes.GlobalVariableTypes.System_Boolean
                Dim SV As New Boolean
                Return SV

            Case Classes.GlobalVariableTypes.System_Byte
                Dim SV As New Byte
                Return SV

            Case Classes.GlobalVariableTypes.System_DateTime
                Dim SV As New DateTime
                Return SV

            Case Classes.GlobalVariableTypes.System_Decimal
                Dim SV As New Decimal
                Return SV

            Case Classes.GlobalVariableTypes.System_Double
                Dim SV As New Double
                Return SV

            Case Classes.GlobalVariableTypes.System_Integer
                Dim SV As New Integer
                Return SV

            Case Classes.GlobalVariableTypes.System_Long
                Dim SV As New Long
                Return SV

            Case Classes.GlobalVariableTypes.System_Object
                Dim SV As New Object
                Return SV

            Case Classes.GlobalVariableTypes.System_SByte
                Dim SV As New SByte
                Return SV

            Case Classes.GlobalVariableTypes.System_Short
                Dim SV As New Short
                Return SV

            Case Classes.GlobalVariableTypes.System_Single
                Dim SV As New Single
                Return SV

            Case Classes.GlobalVariableTypes.System_String
                Dim SV As String = ""
                Return SV

            Case Classes.GlobalVariableTypes.System_UInteger
                Dim SV As New UInteger
                Return SV

            Case Classes.GlobalVariableTypes.System_ULong
                Dim SV As New ULong
                Return SV

            Case Classes.GlobalVariableTypes.System_UShort
                Dim SV As New UShort
                Return SV

            Case Classes.GlobalVariableTypes.Invalid
                Return Nothing
            Case Else
                Return Nothing

        End Select

    End Function

    Private Sub CheckUpdates()

    End Sub

    ''' <summary>
    ''' Builds the whole page. It resets the base builder, runs the access checks, wires up the
    ''' 1-second AJAX refresh, and adds the three message divs. It then wraps three tabs in one post
    ''' form, filling each tab from the same Content_ functions that postBackProc uses to redraw
    ''' them.
    ''' </summary>
    Public Overrides Function GetPage(ByRef state As StateObject, ByVal queryString As String) As String

        Dim stb As New StringBuilder
        Dim pg As GVars_Timers_Counters_PageBuilder = Me
        Dim parts As Specialized.NameValueCollection

        parts = Nothing

        'clear page (base) (Important)
        pg.reset()
        ' reset() comes first so that the base builder starts empty. The jQuery flags set after it
        ' tell the base which script sets (tabs, time span picker) the page needs.
        Me.UsesJqAll = False
        Me.UsesJqTabs = True
        Me.UsesjqTimeSpanPicker = True

        'page only header items
        pg.AddHeader(stb.ToString())
        stb.Length = 0

        stb.Append(pg.AddTitleBar(sOEMProduct & " Global Variables, Timers, and Counters", state.UserName, False))

        'verify rights to view page
        '1 = Guests (Not Web-Based) (cannot see items here)
        '8 = Access Page (not guests)
        Dim iPageAccess As Integer = 1
        ' When CheckUserAccess returns True for 1, the body holds only the refusal text and the
        ' page is returned at once. No data or controls are rendered.
        If SyvoNia.Global_Utils.CheckUserAccess(iPageAccess) Then
            stb.Append("<b>Web guests cannot access this page</b>")
            pg.AddBody(stb.ToString())
            Return Me.BuildPage
        End If

        iPageAccess = 8
        ' For an access value of 8, the user must also pass the EVENTS page-access check.
        ' Otherwise only the named refusal is rendered.
        If SyvoNia.Global_Utils.CheckUserAccess(iPageAccess) Then
            If CheckUserPageAccess(state.UserName, Users.ePAGE_ACCESS.EVENTS) Then
            Else
                stb.Append("<b>User " & state.UserName & " does not have access to this page</b>")
                pg.AddBody(stb.ToString())
                Return pg.BuildPage
            End If

        End If


        'build page
        ''''''''''''''''''''''''''''''''''''''''''''''
        ' This section processes any data passed from the page to the server
        ''''''''''''''''''''''''''''''''''''''''''''''
        If queryString <> "" Then  'link URL
            parts = HttpUtility.ParseQueryString(queryString)
            If parts IsNot Nothing Then
                Dim pName As String = ""
                Dim pValue As String = ""
                Dim i As Integer

                For i = 0 To parts.Count - 1
                    pName = parts.GetKey(i)
                    If pName Is Nothing Then Continue For
                    pValue = parts(pName)
                    If pValue Is Nothing Then pValue = ""
                Next
            End If
        End If


        'postback to update clock and loop
        pg.RefreshIntervalMilliSeconds = 1000
        ' The page refreshes every 1000 ms, and this handler posts "action=updatetime" each time.
        ' That post is what keeps the elapsed timer values, run states and counter values current
        ' through postBackProc.
        stb.Append(AddAjaxHandlerPost("action=updatetime", Me.PageName))

        ' These empty divs are where postBackProc writes red error text, or an empty string on
        ' success, for the global variable, timer and counter actions respectively.
        stb.Append(clsJQuery.DivStart("Global_Var_Message", "", False, False, "", "", PageName))
        stb.Append(clsJQuery.DivEnd)

        stb.Append(clsJQuery.DivStart("Timer_Message", "", False, False, "", "", PageName))
        stb.Append(clsJQuery.DivEnd)

        stb.Append(clsJQuery.DivStart("Counter_Message", "", False, False, "", "", PageName))
        stb.Append(clsJQuery.DivEnd)

        ' One form wraps all three tabs. A button that submits the form, such as Set To, therefore
        ' posts the other fields too, for example the TimeSpan_ picker or the Value_ boxes.
        stb.Append(clsPageBuilder.FormStart("GVar_Form", "GlobalVar_Name", "post"))

        stb.Append(HTML_StartTable(0, 0, 100, "", "full_width_table"))
        stb.Append(HTML_StartRow())

        stb.Append(HTML_StartCell())

        Dim jT As jqTabs
        ' Tabs are added in the order Timers, Counters, Global Variables. Each tabDIVID must match
        ' the id that postBackProc writes to when it rebuilds that tab.
        jT = New jqTabs("gtimers", Me.PageName)
        Dim jTab1 As Tab


        'timers
        jTab1 = New Tab
        With jTab1
            .tabTitle = "Timers"
            .tabDIVID = "Slide_Timers_content"
            .tabContent = Content_Timers()
        End With
        jT.tabs.Add(jTab1)

        'counters
        jTab1 = New Tab
        With jTab1
            .tabTitle = "Counters"
            .tabDIVID = "Slide_Counters_content"
            .tabContent = Content_Counters()
        End With
        jT.tabs.Add(jTab1)

        'Global Variables
        jTab1 = New Tab
        With jTab1
            .tabTitle = "Global Variables"
            .tabDIVID = "Slide_GlobalVars_content"
            .tabContent = Content_Global_Variables()
        End With
        jT.tabs.Add(jTab1)

        stb.Append(jT.Build)

        stb.Append("</td>")

        stb.Append("</tr>" & vbCrLf)

        stb.Append("</table>" & vbCrLf)

        stb.Append(clsPageBuilder.FormEnd())

        ''''''''''''''''''''''''''''''''''''''''''''''
        ' This section assembles the web page and adds it to the stream for return to the client
        ''''''''''''''''''''''''''''''''''''''''''''''
        pg.AddBody(stb.ToString())
        Return pg.BuildPage()

    End Function

    ''' <summary>
    ''' Renders the Timers table, one row per named timer. Every control id is a prefix plus
    ''' EncodeHex of the trimmed name, so postBackProc can strip the prefix by length and recover
    ''' the timer. After the table come a message row when there are no timers and the new-timer
    ''' overlay.
    ''' </summary>
    Friend Function Content_Timers() As String
        Dim stb As New StringBuilder
        Dim MN As String = ""    'timer name

        Dim Needs_Stop As Boolean = False

        Try

            stb.Append(HTML_StartTable(0, 0, 100))
            stb.Append(HTML_StartRow())
            stb.Append(HTML_StartCell("tablecolumn", 4, HTML_Align.center, True))
            stb.Append("Name")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn", 2, HTML_Align.center, True))
            stb.Append("State")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn", 6, HTML_Align.center, True))
            stb.Append("Value")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn", 9, HTML_Align.center, True))
            stb.Append("(Action)")
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            ' If there is no EventManager, or the timer count is zero, the "No Timers have been
            ' defined" row is shown instead of the loop.
            If EventManager IsNot Nothing AndAlso EventManager.TimerCount > 0 Then

                Dim tTimers As Classes.clsTIMER() = EventManager.GetTimers
                Dim Ti As Integer = 0
                For Each Timer As Classes.clsTIMER In tTimers
                    If Timer Is Nothing Then Continue For
                    MN = Timer.TimerName

                    If MN Is Nothing Then Continue For
                    If MN.Trim = "" Then Continue For

                    stb.Append(HTML_StartRow())
                    stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.left, True))
                    ' The display name is HTML-encoded. The ids use EncodeHex instead, so names
                    ' containing spaces or markup characters still produce usable element ids.
                    stb.Append(HttpUtility.HtmlEncode(Timer.TimerName))
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("tablecell", 2, HTML_Align.left))

                    If Timer.Running = True Then
                        ' The RunStatus_ div is created only for a running timer. The
                        ' once-a-second update then rewrites it as "Running" or empty.
                        stb.Append(clsJQuery.DivStart("RunStatus_" & EncodeHex(MN.Trim), "", False, False, "", "", PageName))
                        stb.Append("Running")
                        stb.Append(clsJQuery.DivEnd)
                    End If

                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("tablecell", 6, HTML_Align.left))
                    stb.Append(clsJQuery.DivStart("CurrentTimer_" & EncodeHex(MN.Trim), "", False, False, "", "", PageName))
                    stb.Append(FormatTimeSpan(Timer.T_Elapsed(Now), True, True, True))
                    stb.Append(clsJQuery.DivEnd)
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("tablecell", 8, HTML_Align.left, True, , , HTML_VertAlign.middle))

                    ' A running timer offers only Stop. A stopped timer offers Resume and Restart
                    ' instead, so no action is shown that does not fit the timer's current state.
                    If Timer.Running = True Then
                        ' end Timer
                        Needs_Stop = True
                        Dim jB As New clsJQuery.jqButton("Stop_" & EncodeHex(MN.Trim), "Stop", PageName, False)
                        stb.Append(jB.Build)

                    Else
                        ' start 
                        Dim jB As New clsJQuery.jqButton("Resume_" & EncodeHex(MN.Trim), "Resume", PageName, False)
                        stb.Append(jB.Build)

                        ' restart Timer
                        Dim jB2 As New clsJQuery.jqButton("Restart_" & EncodeHex(MN.Trim), "Restart", PageName, False)
                        stb.Append(jB2.Build)

                    End If

                    Dim jBa As New clsJQuery.jqButton("Reset_" & EncodeHex(MN.Trim), "Reset", PageName, False)
                    stb.Append(jBa.Build)

                    ' Set To submits the form. The TimeSpan_ picker of the same row is then posted
                    ' alongside id=ResetTo_ in one postback, which the deferred reset-to step
                    ' requires.
                    Dim jBb As New clsJQuery.jqButton("ResetTo_" & EncodeHex(MN.Trim), "Set To:", PageName, True)
                    jBb.submitForm = True
                    stb.Append(jBb.Build)

                    Dim jTS As New clsJQuery.jqTimeSpanPicker("TimeSpan_" & EncodeHex(MN.Trim), "", PageName, False)
                    ' The picker opens at the timer's current elapsed time, so small adjustments
                    ' start from the present value.
                    jTS.defaultTimeSpan = Timer.T_Elapsed(Now)
                    jTS.showDays = True
                    jTS.showSeconds = True
                    jTS.submitForm = False
                    stb.Append(jTS.Build)

                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("tablecell", 8, HTML_Align.left, True, , , HTML_VertAlign.middle))

                    ' Delete is offered only for stopped timers. It is disabled with a tooltip
                    ' when the timer is in use by an event, and TimerRemove is checked again when
                    ' the delete is posted.
                    If Timer.Running = False Then
                        Dim jBD As New clsJQuery.jqButton("DeleteTimer_" & EncodeHex(MN.Trim), "Delete", Me.PageName, False)
                        If EventManager.TimerInUse(MN) Then
                            jBD.enabled = False
                            jBD.toolTip = "Timer is in use by an event and cannot be deleted"
                        End If
                        jBD.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
                        jBD.imagePathPressed = "/images/HomeSeer/ui/Delete.png"
                        stb.Append(jBD.Build)
                    End If

                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf & vbCrLf)
                    Ti = Ti + 1
                Next

            Else

                stb.Append(HTML_StartRow())
                stb.Append(HTML_StartCell("", 20, HTML_Align.left, True))
                stb.Append("<br>" & vbCrLf & vbCrLf)
                stb.Append("<b>" & vbCrLf)
                stb.Append(HTML_StartFont("#D58000") & vbCrLf)
                stb.Append("No Timers have been defined")
                stb.Append("</font>" & vbCrLf)
                stb.Append("</b>" & vbCrLf)
                stb.Append("<br>" & vbCrLf & vbCrLf)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            End If

            stb.Append("</table>" & vbCrLf)
            stb.Append("<br>" & vbCrLf)

            ' The same "101" string is removed by postBackProc from keys that begin with NewTimer
            ' or NewCounter.
            stb.Append(TimerOverlay("101", "", PageName, True))

        Catch ex As Exception
            ' On an exception, a plain error string replaces the whole table. Because postBackProc
            ' writes this return value straight into the tab div, the error then shows in the tab.
            Return "Exception generating Timers content: " & ex.Message
        End Try
        Return stb.ToString


    End Function

    ''' <summary>
    ''' Renders the Counters table. Each row has a value div that the periodic update refreshes,
    ''' Increment, Decrement and Reset buttons, an Amount_ box read by Get_Counter_Action_Value, and
    ''' a Delete button. All ids use EncodeHex of the trimmed counter name.
    ''' </summary>
    Friend Function Content_Counters() As String

        Dim x As Integer
        Dim stb As New StringBuilder
        Dim MN As String = ""    'counter name

        Try
            stb.Append(HTML_StartTable(0, 0, 100))
            stb.Append(HTML_StartRow())
            stb.Append(HTML_StartCell("tablecolumn", 4, HTML_Align.center, True))
            stb.Append("Name")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn", 2, HTML_Align.center, True))
            stb.Append("Value")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn", 15, HTML_Align.center, True))
            stb.Append("(Action)")
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            If EventManager IsNot Nothing AndAlso EventManager.CounterCount > 0 Then
                ' When counters exist, the one-second refresh and updatetime handler are set here
                ' as well. When called from postBackProc, that handler is also placed inside the
                ' regenerated tab content.
                Me.RefreshIntervalMilliSeconds = 1000
                stb.Append(AddAjaxHandlerPost("action=updatetime", Me.PageName))
                Dim tCounters As Classes.clsCOUNTER() = EventManager.GetCounters
                For Each tCounter As Classes.clsCOUNTER In tCounters

                    If tCounter Is Nothing Then Continue For

                    MN = tCounter.CounterName

                    If MN Is Nothing Then Continue For
                    If MN.Trim = "" Then Continue For

                    stb.Append(HTML_StartRow())
                    stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.left, True))
                    stb.Append(HttpUtility.HtmlEncode(tCounter.CounterName))
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("tablecell", 2, HTML_Align.center))
                    stb.Append(clsJQuery.DivStart("CurrentCounter_" & EncodeHex(MN.Trim), "", False, False, "", "", PageName))
                    stb.Append(tCounter.Value.ToString)
                    stb.Append(clsJQuery.DivEnd)
                    stb.Append("</td>")

                    stb.Append(HTML_StartCell("tablecell", 14, HTML_Align.left, True))

                    Dim ji As New clsJQuery.jqButton("Increment_" & EncodeHex(MN.Trim), "Increment", PageName, True)
                    stb.Append(ji.Build)

                    Dim jd As New clsJQuery.jqButton("Decrement_" & EncodeHex(MN.Trim), "Decrement", PageName, True)
                    stb.Append(jd.Build)

                    Dim jr As New clsJQuery.jqButton("ResetCTo_" & EncodeHex(MN.Trim), "Reset", PageName, True)
                    stb.Append(jr.Build)
                    stb.Append("<br>" & vbCrLf)

                    stb.Append("Increment and Decrement are by '1', and Reset is to '0', unless another value is entered here:")
                    ' Every counter button posts, and the amount for a specific row is found by
                    ' this box's id. A blank box means a step of 1 for Increment or Decrement, and
                    ' a reset to 0.
                    Dim jtb As New clsJQuery.jqTextBox("Amount_" & EncodeHex(MN.Trim), "text", "", PageName, 5, False)
                    jtb.dialogCaption = "Counter Value"
                    stb.Append(jtb.Build)

                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("tablecell", 14, HTML_Align.left, True))

                    Dim jdb As New clsJQuery.jqButton("DeleteCounter_" & EncodeHex(MN.Trim), "Delete", PageName, True)
                    'must disable if in event
                    jdb.imagePathNormal = "/images/HomeSeer/ui/Delete.png"
                    jdb.imagePathPressed = "/images/HomeSeer/ui/Delete.png"
                    ' The button is disabled while an event uses the counter. CounterRemove also
                    ' refuses in that case.
                    If EventManager.CounterInUse(MN) Then
                        jdb.enabled = False
                        jdb.toolTip = "Counter is in use by an event and cannot be deleted"
                    End If
                    stb.Append(jdb.Build)

                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf & vbCrLf)
                    x = x Xor 1
                Next
            Else
                stb.Append(HTML_StartRow())
                stb.Append(HTML_StartCell("", 20, HTML_Align.left, True))
                stb.Append("<br>" & vbCrLf & vbCrLf)
                stb.Append("<b>" & vbCrLf)
                stb.Append(HTML_StartFont("#D58000") & vbCrLf)
                stb.Append("No Counters have been defined")
                stb.Append("</font>" & vbCrLf)
                stb.Append("</b>" & vbCrLf)
                stb.Append("<br>" & vbCrLf & vbCrLf)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)
            End If

            stb.Append("</table>" & vbCrLf)
            stb.Append("<br>" & vbCrLf)
            stb.Append(CounterOverlay("101", "", PageName, True))

        Catch ex As Exception
            Return "Exception generating Counters content: " & ex.Message
        End Try
        Return stb.ToString
    End Function

    ''' <summary>
    ''' Builds the type drop list with id key &amp; "_GVType". The entry whose numeric value matches
    ''' obj's runtime type is preselected, and the list can be disabled.
    ''' </summary>
    Private Function GlobalVarTypeList_Selected(ByVal key As String, ByRef obj As Object, ByVal Disable As Boolean) As String

        If key Is Nothing Then key = ""
        ' A blank key gives "NewVar_GVType", which is the key postBackProc reads as the new
        ' variable's type.
        If key.Trim = "" Then key = "NewVar"


        'determine which type matches item for selection
        Dim Matchedtype As Classes.GlobalVariableTypes = Nothing
        If obj Is Nothing Then
            Matchedtype = Classes.GlobalVariableTypes.System_Object
        Else
            ' Matching uses the .NET type name, so an Int32 object selects System_Integer and a
            ' UInt16 selects System_UShort. Any unlisted type, such as a collection, maps to
            ' Invalid.
            Dim thisTypeLabel As String = obj.GetType().Name

            Select Case thisTypeLabel
                Case "Boolean"
                    Matchedtype = Classes.GlobalVariableTypes.System_Boolean
                Case "DateTime"
                    Matchedtype = Classes.GlobalVariableTypes.System_DateTime
                Case "Object"
                    Matchedtype = Classes.GlobalVariableTypes.System_Object
                Case "String"
                    Matchedtype = Classes.GlobalVariableTypes.System_String
                Case "SByte"
                    Matchedtype = Classes.GlobalVariableTypes.System_SByte
                Case "Byte"
                    Matchedtype = Classes.GlobalVariableTypes.System_Byte
                Case "Int16"
                    Matchedtype = Classes.GlobalVariableTypes.System_Short
                Case "UInt16"
                    Matchedtype = Classes.GlobalVariableTypes.System_UShort
                Case "Int32"
                    Matchedtype = Classes.GlobalVariableTypes.System_Integer
                Case "UInt32"
                    Matchedtype = Classes.GlobalVariableTypes.System_UInteger
                Case "Int64"
                    Matchedtype = Classes.GlobalVariableTypes.System_Long
                Case "UInt64"
                    Matchedtype = Classes.GlobalVariableTypes.System_ULong
                Case "Single"
                    Matchedtype = Classes.GlobalVariableTypes.System_Single
                Case "Double"
                    Matchedtype = Classes.GlobalVariableTypes.System_Double
                Case "Decimal"
                    Matchedtype = Classes.GlobalVariableTypes.System_Decimal
                Case Else
                    Matchedtype = Classes.GlobalVariableTypes.Invalid
            End Select

        End If

        Dim Vtypes As HomeSeerAPI.Pair() = GlobalVariableTypesList()
        ' If GlobalVariableTypesList returns nothing or an empty array, the cell shows this text
        ' instead of a drop list.
        If Vtypes Is Nothing Then Return "Error generating list"
        If Vtypes.Count < 1 Then Return "Error generating list"

        Dim dl As New clsJQuery.jqDropList(key & "_GVType", Me.PageName, False)
        dl.autoPostBack = False
        dl.style = "width: 200px"

        Dim selected As Boolean = False
        For Each p As HomeSeerAPI.Pair In Vtypes

            selected = False
            ' Each pair's Value text goes through Val and is compared with the enum's integer
            ' value. Only an entry whose number equals the matched type is marked selected.
            If CInt(Val(p.Value)) = CInt(Matchedtype) Then selected = True
            dl.AddItem(p.Name, p.Value, selected)

        Next

        If Disable Then dl.enabled = False

        Return dl.Build

    End Function

    ''' <summary>
    ''' Renders one row for each entry in GlobalSysVariables, then a final row for adding a
    ''' variable. Editable types get a Value_ text box plus Update and Clear buttons. Nothing,
    ''' Object and Invalid values are shown read-only with only Delete.
    ''' </summary>
    Private Function Content_Global_Variables() As String

        Dim x As Integer
        Dim stb As New StringBuilder
        Dim obj As Object = Nothing
        Dim VarN As String = ""

        Try
            stb.Append(HTML_StartTable(0, 0, 100))
            stb.Append(HTML_StartRow())
            stb.Append(HTML_StartCell("tablecolumn", 4, HTML_Align.center, True))
            stb.Append("Name")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn", 4, HTML_Align.center, True))
            stb.Append("Type")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn", 10, HTML_Align.center, True))
            stb.Append("Value")
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecolumn", 2, HTML_Align.center, True))
            stb.Append("(Action)")
            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf)

            If GlobalSysVariables IsNot Nothing AndAlso GlobalSysVariables.Count > 0 Then

                Dim gvt As Classes.GlobalVariableTypes = Nothing

                Dim disVar As String = ""
                Dim Look4Strings As Boolean = False

                For i As Integer = 0 To GlobalSysVariables.Count - 1
                    VarN = GlobalSysVariables.GetKey(i).ToString

                    If VarN Is Nothing Then Continue For
                    If VarN.Trim = "" Then Continue For

                    disVar = VarN
                    ' Spaces become "___", and the result is HTML-encoded, so names can sit inside
                    ' control ids. For example, "porch light" gives "Value_porch___light" and
                    ' "Update_porch___light", which postBackProc turns back into "porch light".
                    VarN = Replace(VarN, " ", "___")
                    VarN = HttpUtility.HtmlEncode(VarN) 'so vars with spaces work

                    obj = GlobalSysVariables.GetByIndex(i)

                    stb.Append(HTML_StartRow())
                    stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.left, True))
                    stb.Append(HttpUtility.HtmlEncode(disVar))
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.center, True))
                    ' A Nothing value has no type to report, so fixed text is shown in both the
                    ' type cell and the value cell.
                    If obj Is Nothing Then
                        stb.Append("NOTHING (Cannot Be Determined)")
                    Else
                        stb.Append(GlobalVariableTypeName(obj))
                    End If
                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("tablecell", 10, HTML_Align.left))
                    Look4Strings = False
                    If obj Is Nothing Then
                        stb.Append("NOTHING (Not Set)")
                        Look4Strings = True

                    Else
                        gvt = GlobalVariableType(obj)
                        ' Object and Invalid values are displayed as text only. For Invalid,
                        ' ToString is guarded in case it throws. Look4Strings marks these rows so
                        ' that Update and Clear are not offered.
                        Select Case gvt
                            Case Classes.GlobalVariableTypes.System_Object
                                stb.Append(HttpUtility.HtmlEncode(obj.ToString))
                                Look4Strings = True
                            Case Classes.GlobalVariableTypes.Invalid

                                Try
                                    stb.Append(HttpUtility.HtmlEncode(obj.ToString))
                                Catch ex As Exception
                                    stb.Append("Type Unknown, Value Not Displayed")
                                End Try
                                Look4Strings = True

                            Case Else
                                ' The box starts with the value's ToString. postBackProc later
                                ' parses the edited text back into the variable's current type.
                                Dim jTB As New clsJQuery.jqTextBox("Value_" & VarN.Trim, "text", obj.ToString, PageName, 30, False)
                                jTB.editable = True
                                stb.Append(jTB.Build)

                        End Select

                    End If

                    stb.Append("</td>")
                    stb.Append(HTML_StartCell("tablecell", 2, HTML_Align.center, True))

                    If Look4Strings = False Then
                        Dim jB As New clsJQuery.jqButton("Update_" & VarN.Trim, "Update", PageName, True)
                        stb.Append(jB.Build)
                    End If

                    ' Delete is offered on every row, including Nothing and Object values that
                    ' cannot be edited.
                    Dim jBD As New clsJQuery.jqButton("Delete_" & VarN.Trim, "Delete", PageName, True)
                    stb.Append(jBD.Build)

                    If Look4Strings = False Then
                        Dim jBC As New clsJQuery.jqButton("Clear_" & VarN.Trim, "Clear", PageName, True)
                        stb.Append(jBC.Build)

                    End If

                    stb.Append("</td>")
                    stb.Append("</tr>" & vbCrLf & vbCrLf)
                    x = x Xor 1
                Next

            Else

                stb.Append(HTML_StartRow())
                stb.Append(HTML_StartCell("tablecell", 20, HTML_Align.left, True))
                stb.Append("<br>" & vbCrLf & vbCrLf)
                stb.Append("<b>" & vbCrLf)
                stb.Append(HTML_StartFont("#D58000") & vbCrLf)
                stb.Append("No global variables have been defined")
                stb.Append("</font>" & vbCrLf)
                stb.Append("</b>" & vbCrLf)
                stb.Append("<br>" & vbCrLf & vbCrLf)
                stb.Append("</td>")
                stb.Append("</tr>" & vbCrLf)

            End If

            stb.Append(HTML_StartRow())


            stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.left, True))
            ' The new-variable row uses fixed ids: NewVar, NewVar_GVType, NewVar_Value and
            ' NewVar_Add. postBackProc matches these exact ids to collect the name, type and
            ' initial value before creating the variable.
            Dim jTbN As New clsJQuery.jqTextBox("NewVar", "text", "", PageName, 10, False)
            jTbN.dialogCaption = "Variable Name"
            jTbN.editable = False
            stb.Append("New Variable - enter a name: " & jTbN.Build)
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecell", 4, HTML_Align.center, True))
            ' Passing Nothing preselects System_Object, and the blank key gives the id
            ' NewVar_GVType.
            stb.Append(GlobalVarTypeList_Selected("", Nothing, False))
            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecell", 10, HTML_Align.left, False))
            Dim jTba As New clsJQuery.jqTextBox("NewVar_Value", "text", "", PageName, 30, False)
            jTba.dialogCaption = "Initial Value"
            jTba.editable = False
            stb.Append("Initial Value: " & jTba.Build)

            stb.Append("</td>")
            stb.Append(HTML_StartCell("tablecell", 2, HTML_Align.center, True))

            Dim jB1 As New clsJQuery.jqButton("NewVar_Add", "Add", PageName, True)

            stb.Append(jB1.Build)


            stb.Append("</td>")
            stb.Append("</tr>" & vbCrLf & vbCrLf)
            x = x Xor 1
            stb.Append("</table>" & vbCrLf)


            ' The note tells users that these variables do not survive a system restart.
            stb.Append("*Note that global variables are not saved through system restarts, they are typically created by scripts.")


        Catch ex As Exception
            Return "Exception generating Global Variables content: " & ex.Message
        End Try
        Return stb.ToString

    End Function

End Class
End Namespace
