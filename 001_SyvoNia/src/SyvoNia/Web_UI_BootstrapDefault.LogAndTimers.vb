Imports System.Collections.Specialized
Imports System.IO
Imports System.Web
Imports Scheduler
Imports Scheduler.Classes
Imports SyvoNia.AlvoTra
Imports Global_UtilsHS4.functions

Namespace SyvoNia
Partial Public Class Web_UI_BootstrapDefault
    Inherits PageBuilderAndMenu.clsPageBuilder

#Region "Log Page"
    ''' <summary>
    ''' Handles one posted action from the log page. Most actions change the shared paging or filter
    ''' state (StartIndex and the Log_* values) and then queue a refresh, so the page redraws from
    ''' that state. Nothing is rendered here.
    ''' </summary>
    Private Sub LogPost(ByRef state As StateObject, querystring As String)

        Dim parts As NameValueCollection = Nothing

        parts = HttpUtility.ParseQueryString(querystring)
        Dim devaction As String = parts("action")
        ' A post without an action does nothing and queues no page command.
        If devaction Is Nothing Then Exit Sub

        ' Cases that have no Try of their own rely on this one. A throw there is swallowed, and
        ' because the refresh comes last in each case, it is never queued.
        Try
            Select Case devaction

                Case "clear_search"
                    Try
                        ' Clearing the search text and going back to the first entry reloads
                        ' log.html instead of refreshing, so the search box comes back empty.
                        Log_Entry_Text = ""
                        StartIndex = 0
                        pageCommands.Add("newpage", "log.html")
                    Catch ex As Exception
                    End Try
                Case "export"
                    Try
                        ' The export folder is created on first use under gExePath.
                        If Not Directory.Exists(FixPath(Scheduler.Global_Vars2.gExePath & "\html\export")) Then Directory.CreateDirectory(FixPath(Scheduler.Global_Vars2.gExePath & "\html\export"))
                        Dim fpath As String
                        fpath = FixPath(Scheduler.Global_Vars2.gExePath & "\html\export\log.txt")
                        If File.Exists(fpath) Then
                            Try
                                ' A failed delete is ignored. The StreamWriter below opens the
                                ' same path and writes over it anyway.
                                File.Delete(fpath)
                            Catch ex As Exception

                            End Try
                        End If
                        ' Each entry becomes one tab-separated line in the order time, source,
                        ' type, text.
                        Dim log As List(Of Global_UtilsHS4.functions.lentry) = Global_UtilsHS4.functions.log_page(0, True)
                        Dim te As String
                        Using writer As StreamWriter = New StreamWriter(fpath)

                            For Each line In log
                                te = line.ltime & vbTab & line.lfrom & vbTab & line.ltype & vbTab & line.ltext
                                writer.WriteLine(te)
                            Next

                        End Using
                        ' show_download=true lets the reloaded page offer the file just written.
                        pageCommands.Add("newpage", "log.html?show_download=true")
                    Catch ex As Exception
                    End Try
                Case "set_autolog"
                    Dim auto As Boolean
                    ' Any autolog value that StringIsNullOrEmpty does not reject turns auto-update
                    ' on, even the text "false". Only a missing or empty field turns it off.
                    If StringIsNullOrEmpty(parts("autolog")) = False Then
                        auto = True
                    Else
                        auto = False
                    End If
                    If auto = True Then
                        SettingsManager.setVar("Settings", "gLogAutoUpdate", True, True, "")
                    Else
                        SettingsManager.setVar("Settings", "gLogAutoUpdate", False, True, "")
                    End If
                    pageCommands.Add("REFRESH", "TRUE")

                Case "next_page"
                    ' Pages are 1000 entries wide, and -1 counts as the start, so the next page
                    ' begins at 1000.
                    If StartIndex = -1 Then
                        StartIndex = 1000
                    Else
                        StartIndex = StartIndex + 1000
                    End If
                    ' Stepping past the end pins the window to the last 1000 entries rather than
                    ' to a page boundary. With 2500 entries, moving on from 2000 gives 3000, which
                    ' becomes 1500. With fewer than 1000 entries the result is clamped to 0.
                    If StartIndex > functions.total_log_entries() Then
                        StartIndex = functions.total_log_entries() - 1000
                        If StartIndex < 0 Then StartIndex = 0
                    End If
                    pageCommands.Add("REFRESH", "TRUE")
                Case "previous_page"
                    ' Stepping back is clamped at 0. For example, 500 becomes -500 and then 0.
                    StartIndex = StartIndex - 1000
                    If StartIndex < 0 Then StartIndex = 0
                    pageCommands.Add("REFRESH", "TRUE")
                ' Page numbers start at 0, so page 3 starts at entry 3000. The result is not
                ' checked against the total. A missing page queues no refresh, and a non-numeric
                ' one throws and is caught by the outer Try.
                Case "to_page"
                    Dim page As Integer
                    If parts("page") IsNot Nothing Then
                        page = Convert.ToInt32(parts("page"))
                        StartIndex = page * 1000
                        pageCommands.Add("REFRESH", "TRUE")
                    End If
                Case "select_type"
                    Log_Type = parts("value")
                    ' "any" in any letter case clears the filter. A missing value throws on
                    ' ToLower and is caught, so the filter is left set to Nothing and no refresh
                    ' is queued.
                    If Log_Type.ToLower = "any" Then Log_Type = ""
                    StartIndex = 0
                    pageCommands.Add("REFRESH", "TRUE")
                Case "select_from"
                    Log_From = parts("value")
                    If Log_From.ToLower = "any" Then Log_From = ""
                    StartIndex = 0
                    pageCommands.Add("REFRESH", "TRUE")
                Case "filter_to_now"
                    ' The window opens at the current moment and has no end, so only entries from
                    ' now on are shown.
                    Log_Date_Start = Now()
                    Log_Date_End = Date.MaxValue
                    StartIndex = 0
                    pageCommands.Add("REFRESH", "TRUE")
                Case "reset_time_filter"
                    Try

                        ' The reset restores the defaults: the window starts at the application's
                        ' start time and ends at 23:59, and the priority, error-code, source and
                        ' text filters are turned off.
                        Log_Date_Start = SC_Main.AppStartDateTime
                        Log_Date_End = DateTime.MaxValue
                        Log_Time_Start_HR = SC_Main.AppStartDateTime.Hour
                        Log_Time_End_HR = 23
                        Log_Time_Start_MN = SC_Main.AppStartDateTime.Minute
                        Log_Time_End_MN = 59
                        Log_Priority = 0
                        Log_Show_NoPri = True
                        Log_Type = ""
                        Log_ErrorCode = 0
                        Log_ErrorCode_ShowAll = False
                        Log_From = ""
                        Log_Entry_Text = ""
                        Log_Entry_Regex = False
                        Log_Page_Filtered_Start_Index = 0
                        GetLogHTML_LastID = 0
                        Log_Page_Index = 0
                        Log_Page_Start_Col = New SortedList

                    Catch ex As Exception

                    End Try
                    ' Sits outside the inner Try, so the page refreshes even if the reset stops
                    ' partway.
                    pageCommands.Add("REFRESH", "TRUE")
                Case "apply_filter"
                    Dim sdate As String
                    sdate = parts("start_date")
                    ' In Visual Basic a missing field (Nothing) compares equal to "", so an absent
                    ' date is skipped.
                    If sdate <> "" Then
                        Dim otheredate As DateTime
                        ' The current start is turned into a string and parsed back only to get
                        ' its time of day. If that parse fails, the time is midnight.
                        DateTime.TryParse(CStr(Log_Date_Start), otheredate)
                        Dim parsedsdate As DateTime
                        ' Only the day comes from the posted date, and the time of day is kept. If
                        ' the start was at 08:30:00 and another day is posted, the new start is
                        ' that day at 08:30:00. An unparseable date changes nothing.
                        If DateTime.TryParse(sdate, parsedsdate) Then Log_Date_Start = New Date(parsedsdate.Year, parsedsdate.Month, parsedsdate.Day, otheredate.Hour, otheredate.Minute, otheredate.Second)
                    End If

                    Dim edate As String
                    edate = parts("end_date")
                    If edate <> "" Then
                        Dim otheredate As DateTime
                        DateTime.TryParse(CStr(Log_Date_End), otheredate)
                        Dim parsededate As DateTime
                        If DateTime.TryParse(edate, parsededate) Then Log_Date_End = New Date(parsededate.Year, parsededate.Month, parsededate.Day, otheredate.Hour, otheredate.Minute, otheredate.Second)
                    End If

                    Dim stime As String
                    stime = parts("start_time")
                    ' The times are applied after the dates, so a posted time replaces the time of
                    ' day kept above.
                    If stime <> "" Then
                        Dim otheretime As DateTime
                        Dim othernewdate As DateTime
                        ' If TryParse fails, otheretime stays at its default of 00:00:00, so an
                        ' unparseable start time moves the start to midnight of the current start
                        ' day.
                        DateTime.TryParse(stime, otheretime)
                        othernewdate = New Date(Log_Date_Start.Year, Log_Date_Start.Month, Log_Date_Start.Day, otheretime.Hour, otheretime.Minute, otheretime.Second)
                        Log_Date_Start = othernewdate
                    End If

                    Dim etime As String
                    etime = parts("end_time")
                    If etime <> "" Then
                        Dim othertime As DateTime
                        Dim othernewdate As DateTime

                        DateTime.TryParse(etime, othertime)
                        ' The end keeps its own day. When the end is still Date.MaxValue, the time
                        ' is set on that last day.
                        othernewdate = New Date(Log_Date_End.Year, Log_Date_End.Month, Log_Date_End.Day, othertime.Hour, othertime.Minute, othertime.Second)
                        Log_Date_End = othernewdate
                    End If

                    StartIndex = 0
                    pageCommands.Add("REFRESH", "TRUE")
                Case "search_log"
                    Dim searchtext As String
                    searchtext = parts("search_log_phrase")
                    ' The phrase is stored as posted. A missing field stores Nothing.
                    Log_Entry_Text = searchtext
                    StartIndex = 0
                    pageCommands.Add("REFRESH", "TRUE")
                Case "search"


                Case Else

            End Select


        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Timers_Counters Page"
    ''' <summary>
    ''' Handles the timers and counters page. The target timer (tid) or counter (cid) is looked up
    ''' by name before the action runs, and isTimer records that a match was found for either kind.
    ''' Any failure shows the exception message in a popup.
    ''' </summary>
    Private Sub TimersCountersPost(ByRef state As StateObject, querystring As String)

        Dim parts As NameValueCollection = Nothing
        Dim isTimer As Boolean
        parts = HttpUtility.ParseQueryString(querystring)
        Dim devaction As String = parts("action")
        Dim tid As String = parts("tid")
        Dim cid As String = parts("cid")
        Dim t As clsTIMER = Nothing
        Dim c As clsCOUNTER = Nothing
        Dim ce As clsEventTriggerEval_COUNTER
        Dim timers As clsTIMER() = EventManager.GetTimers()
        ' If tid is present, cid is ignored. Both arrive encoded and are passed through DecodeHex
        ' before they are compared with the stored names.
        If tid IsNot Nothing Then
            tid = DecodeHex(tid, Nothing)
            ' t is declared outside the loop, so after a loop with no match it still holds the
            ' last timer. The timer actions therefore test isTimer, not t.
            For Each t In timers
                If t.TimerName = tid Then
                    isTimer = True
                    Exit For
                End If
            Next
        ElseIf cid IsNot Nothing Then
            cid = DecodeHex(cid, Nothing)
            Dim counters As clsCOUNTER() = EventManager.GetCounters()
            For Each c In counters
                If c Is Nothing Then Continue For

                If c.CounterName = cid Then
                    isTimer = True
                    Exit For
                End If
            Next
            ' Only c is cleared when there is no match, which lets the counter actions test c
            ' against Nothing.
            If Not isTimer Then c = Nothing
        End If

        Try
            Select Case devaction
                Case "delete_timer"
                    If isTimer Then
                        ' A False result from TimerRemove is reported as the timer being in use.
                        ' An unknown name does nothing except queue the refresh.
                        If EventManager.TimerRemove(tid) = False Then

                            pageCommands.Add("popwarningmessage", "Timer is used in an event, cannot delete, remove from event first.")

                        End If
                    End If
                Case "delete_counter"
                    If isTimer Then
                        If EventManager.CounterRemove(cid) = False Then

                            pageCommands.Add("popwarningmessage", "Counter is used in an event, cannot delete, remove from event first.")

                        End If
                    End If
                Case "change_tab"
                    ' Only the selected tab id is stored. The refresh at the end redraws the page
                    ' on that tab.
                    functions.timers_counters_selected_tab = parts("id")
                Case "increment_counter"
                    If c Is Nothing Then
                        pageCommands.Add("popwarningmessage", "Counter not found.")
                        Exit Sub
                    End If
                    ' Each counter change queues a counter evaluation named after the counter, so
                    ' conditions that use it are checked again.
                    c.Increment()
                    Database_Utils.DoDBConfigItem(DBDoWhat.Load, Nothing, 0)
                    ce = New clsEventTriggerEval_COUNTER

                    ce.TimeVal = Now
                    ce.CounterName = cid
                    Trigger.TriggerEvalEnqueue(ce, False)
                Case "decrement_counter"
                    If c Is Nothing Then
                        pageCommands.Add("popwarningmessage", "Counter not found.")
                        Exit Sub
                    End If
                    c.Decrement()
                    Database_Utils.DoDBConfigItem(DBDoWhat.Load, Nothing, 0)
                    ce = New clsEventTriggerEval_COUNTER

                    ce.TimeVal = Now
                    ce.CounterName = cid
                    Trigger.TriggerEvalEnqueue(ce, False)
                Case "reset_counter"
                    If c Is Nothing Then
                        pageCommands.Add("popwarningmessage", "Counter not found.")
                        Exit Sub
                    End If
                    c.Reset()
                    Database_Utils.DoDBConfigItem(DBDoWhat.Load, Nothing, 0)

                    ce = New clsEventTriggerEval_COUNTER

                    ce.TimeVal = Now
                    ce.CounterName = cid
                    Trigger.TriggerEvalEnqueue(ce, False)
                Case "set_elapsed"
                    ' A missing field converts to 0. A non-numeric field throws before the timer
                    ' check and shows up as "Action failed". TimeSpan carries overflowing parts
                    ' over, so 90 minutes becomes 1:30:00.
                    Dim days As Integer = Convert.ToInt32(parts("days"))
                    Dim hours As Integer = Convert.ToInt32(parts("hours"))
                    Dim minutes As Integer = Convert.ToInt32(parts("minutes"))
                    Dim seconds As Integer = Convert.ToInt32(parts("seconds"))


                    If isTimer = True Then
                        Dim elapsedts As TimeSpan = New TimeSpan(days, hours, minutes, seconds)
                        t.T_ResetTo(elapsedts, Now)
                        Database_Utils.DoDBConfigItem(DBDoWhat.Save, Nothing, 0)
                    End If

                Case "new_counter"
                    Dim cname As String = parts("countername")
                    ' Duplicate names are rejected before the add, with no refresh queued.
                    If EventManager.CounterExists(cname) Then
                        pageCommands.Add("popwarningmessage", "Counter exists, cannot add duplicate.")

                        Exit Sub
                    End If
                    If EventManager.AddCounter(New clsCOUNTER(cname)) Then
                        ' After a successful add, the flag marks the device-in-events cache for a
                        ' rebuild.
                        functions.DeviceInEventsCacheNeedsRebuild = True
                    Else
                        pageCommands.Add("popwarningmessage", "Failed to add counter.")

                        Exit Sub
                    End If


                Case "new_timer"
                    Dim tname As String = parts("timername")
                    If EventManager.TimerExists(tname) Then
                        pageCommands.Add("popwarningmessage", "Timer exists, cannot add duplicate.")

                        Exit Sub
                    End If
                    If EventManager.AddTimer(New clsTIMER(tname)) Then
                        functions.DeviceInEventsCacheNeedsRebuild = True
                    Else
                        pageCommands.Add("popwarningmessage", "Failed to add timer.")

                        Exit Sub
                    End If
                ' Polled update: each running timer's elapsed time, without milliseconds, goes
                ' into the div keyed by its hex-encoded name.
                Case "update"
                    For Each t In timers
                        If t.Running Then
                            Me.divToUpdate.Add(EncodeHex(t.TimerName, Nothing), Global_Utils.FormatTimeSpanNoMS(t.T_Elapsed(Now)))
                        End If
                    Next
                    ' Returns without the refresh so that polling does not reload the page.
                    Exit Sub
                Case "resume"
                    If isTimer = True Then
                        ' Each timer change is saved straight away.
                        t.T_Resume(DateTime.Now)
                        Database_Utils.DoDBConfigItem(DBDoWhat.Save, Nothing, 0)
                    End If
                Case "restart"
                    If isTimer = True Then
                        t.T_Start_Restart(Now())
                        Database_Utils.DoDBConfigItem(DBDoWhat.Save, Nothing, 0)
                    End If
                Case "reset"
                    If isTimer = True Then
                        t.T_ResetTo(New TimeSpan(0, 0, 0), DateTime.Now)
                        Database_Utils.DoDBConfigItem(DBDoWhat.Save, Nothing, 0)
                    End If

                ' Visual Basic cases do not fall through, so "set" does nothing but queue the
                ' refresh.
                Case "set"
                Case "stop"
                    If isTimer = True Then
                        t.T_Stop(DateTime.Now)
                        Database_Utils.DoDBConfigItem(DBDoWhat.Save, Nothing, 0)
                    End If

                Case Else
                    ' Unknown actions queue nothing.
                    Exit Sub
            End Select

            pageCommands.Add("REFRESH", "TRUE")
        Catch ex As Exception
            pageCommands.Add("popwarningmessage", "Action failed: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Energy Page"

    ''' <summary>
    ''' Handles the energy page. Each action changes the device selection, the Y axis or the graph
    ''' held by WebUIEnergyPage, then refreshes. Failures are swallowed.
    ''' </summary>
    Private Sub EnergyPost(ByRef state As StateObject, querystring As String)
        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)
        Dim devaction As String = parts("action")

        Try
            Select Case devaction
                Case "select_energy_devices"
                    ' The selection is rebuilt from scratch, so devices left out of the post are
                    ' deselected.
                    WebUIEnergyPage.RemoveAllDvRefs()
                    For i As Integer = 0 To parts.Count - 1 Step 1
                        Try
                            ' Each key gets its own Try, so one bad key does not stop the rest.
                            Dim key = parts.GetKey(i)
                            If (key Is Nothing) Then Continue For
                            Dim value As String
                            If StringIsNullOrEmpty(parts(key)) = False Then
                                value = parts(key).Trim
                                If key.StartsWith("edevice_") Then

                                    ' Substring(8) drops the "edevice_" prefix, which is 8
                                    ' characters, so "edevice_123" selects "123". Keys with an
                                    ' empty value are skipped.
                                    Dim dvRefKey As String = key.Substring(8)
                                    WebUIEnergyPage.AddDvRef(dvRefKey)
                                End If
                            End If
                        Catch ex As Exception

                        End Try

                    Next
                    pageCommands.Add("REFRESH", "TRUE")
                Case "set_usage_cost"
                    ' Axis 0 is usage and 1 is cost. Any other name keeps the axis but still marks
                    ' it changed and rebuilds the graph.
                    If parts("name") = "energy_y_usage" Then
                        WebUIEnergyPage.Graph.YAxis = 0
                        WebUIEnergyPage.DisplayYAxis = "0"
                    ElseIf parts("name") = "energy_y_cost" Then
                        WebUIEnergyPage.Graph.YAxis = 1
                        WebUIEnergyPage.DisplayYAxis = "1"
                    End If
                    WebUIEnergyPage.YAxisChanged = True
                    WebUIEnergyPage.BuildDisplayGraphicsArea(True, True)
                    pageCommands.Add("REFRESH", "TRUE")
                Case "select_device"
                    ' Toggles the device: a selected one is removed, any other one is added.
                    If WebUIEnergyPage.IsDvRefSelected(parts("ref")) Then
                        WebUIEnergyPage.RemoveDvRef(parts("ref"))
                    Else
                        WebUIEnergyPage.AddDvRef(parts("ref"))
                    End If
                    pageCommands.Add("REFRESH", "TRUE")
                Case "select_graph"
                    Dim _graphs As String = parts("graph")
                    ' A non-numeric graph value throws and is caught, so no refresh is queued.
                    WebUIEnergyPage.Graph = HSDBEnergy.GetGraph(Convert.ToInt32(_graphs))
                    ' A non-empty list of displayed devices replaces the devices stored with the
                    ' loaded graph.
                    If WebUIEnergyPage.DisplaydvRefs <> "" Then
                        WebUIEnergyPage.Graph.dvRefs = WebUIEnergyPage.DisplaydvRefs
                    End If
                    pageCommands.Add("REFRESH", "TRUE")

                Case Else

            End Select
        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "RunScript Page"
    ''' <summary>
    ''' Runs one script command typed on the page and puts its result in the "response" div. Nothing
    ''' else on the page changes.
    ''' </summary>
    Private Sub RunscriptPost(ByRef state As StateObject, querystring As String)
        Dim parts As NameValueCollection = Nothing
        parts = HttpUtility.ParseQueryString(querystring)
        Dim devaction As String = parts("action")

        Try
            Select Case devaction
                Case "run_script_command"
                    Dim cmd As String = parts("scriptcommand")
                    ' A missing command throws on Trim and is caught, so nothing runs.
                    cmd = cmd.Trim
                    If cmd <> "" Then
                        ' A leading "&" is added if missing, so "abc" runs as "&abc".
                        If Not cmd.StartsWith("&") Then
                            cmd = "&" & cmd
                        End If
                        gLastCPScript = cmd
                        WriteMon("System", "Control Panel Immediate Script: " & gLastCPScript, "", 0, "HomeSeer", 0, True, 0, 0)
                        ' The script runs with the posting user's name and rights.
                        Dim response As Object = Trigger.TriggerRunScript(gLastCPScript, False, 1, "", False, "Manual Script Command", state.UserName, state.UserRights, "", Nothing, 0, True)
                        divToUpdate.Add("response", CStr(response))
                    End If

                Case Else

            End Select


        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
End Namespace
