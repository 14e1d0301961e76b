Imports System.Text.RegularExpressions
Imports System.Web
Imports Scheduler.Classes

' The event pages of the default page builder (events, the event editor with its trigger and action
' parts, group conditions, timers and counters, run script): each rendered with data made through the
' program's own paths, and posted with the fields and actions that the rendered page itself carries.
Public Class PagesEventsTests
    Implements IClassFixture(Of WebServerFixture)

    ''' <summary>
    ''' The fixture is kept for its Root folder, under which the upload steps make the temp and
    ''' Media folders and name a Config file.
    ''' </summary>
    Private ReadOnly F As WebServerFixture
    ''' <summary>
    ''' Each test instance gets its own page builder, made distinct by a Guid in its name.
    ''' </summary>
    Private ReadOnly Page As Scheduler.clsPageBuilder = New SyvoNia.Web_UI_BootstrapDefault("default" & Guid.NewGuid.ToString("N"))
    Private ReadOnly Hs As New Scheduler.hsapplication
    ''' <summary>
    ''' Tests read events, groups, counters and timers back from the event manager to check what a
    ''' post changed.
    ''' </summary>
    Private ReadOnly Em As clsEventManager = Scheduler.Global_Vars2.EventManager

    Public Sub New(ByVal f As WebServerFixture)
        Me.F = f
        ' The global interface is set to this test's application object before any page is built,
        ' so the pages and the Hs calls here work on the same events and devices.
        SyvoNia.Global_Vars2.hsiface = Hs
    End Sub

    ''' <summary>The data of the first button on the page that posts the action (the text up to its closing quote).</summary>
    Private Shared Function Click(ByVal html As String, ByVal action As String, Optional ByVal after As String = "") As String
        ' Matching first skips to the escaped text `after`, then lazily to the first jqPost whose
        ' data starts with action=<action>&. With after "<b>AND</b>", the button taken is the one
        ' following that heading, not the page's first.
        Dim m As Match = Regex.Match(html, Regex.Escape(after) & ".*?jqPost\('[^']+','(action=" & action & "&[^']*)'", RegexOptions.Singleline)
        Assert.True(m.Success, "no button posts " & action)
        ' The body is returned without its quotes; where it ends open, as select_sub_trigger does,
        ' callers append the chosen value.
        Return m.Groups(1).Value
    End Function

    ''' <summary>The fields of the first form that posts the action, as the page script sends them, with some set.</summary>
    Private Shared Function Form(ByVal html As String, ByVal action As String, ParamArray values() As String) As String
        ' The form must carry a hidden action input with that value, and the (?!</form>) guard
        ' keeps a match from starting in an earlier form and running across its closing tag.
        Dim m As Match = Regex.Match(html, "<form[^>]*>(?:(?!</form>).)*?name=""action"" value=""" & action & """.*?</form>", RegexOptions.Singleline)
        Assert.True(m.Success, "no form posts " & action)
        ' A later assignment to the same name replaces the earlier value, so a repeated input name
        ' is sent once, with its last value.
        Dim fields As New Specialized.NameValueCollection
        ' An input without a value attribute leaves group 2 empty and is sent empty; the pattern
        ' takes inputs regardless of a checked attribute.
        For Each i As Match In Regex.Matches(m.Value, "<input[^>]*?name=""(\w+)""(?:[^>]*?value=""([^""]*)"")?")
            ' Values are decoded from the page's HTML before being URL-encoded again at the end,
            ' so &amp; travels as an encoded &.
            fields(i.Groups(1).Value) = HttpUtility.HtmlDecode(i.Groups(2).Value)
        Next
        ' The pattern takes selects whose name is their only attribute.
        For Each s As Match In Regex.Matches(m.Value, "<select name=""(\w+)"">(.*?)</select>", RegexOptions.Singleline)
            ' the selected option, else the first, as a browser sends it
            Dim o As Match = Regex.Match(s.Groups(2).Value, "value=""([^""]*)"" selected")
            If Not o.Success Then o = Regex.Match(s.Groups(2).Value, "value=""([^""]*)""")
            fields(s.Groups(1).Value) = o.Groups(1).Value
        Next
        ' A textarea's text is taken up to its first '<'.
        For Each t As Match In Regex.Matches(m.Value, "<textarea name=""(\w+)""[^>]*>([^<]*)<")
            fields(t.Groups(1).Value) = HttpUtility.HtmlDecode(t.Groups(2).Value)
        Next
        ' The values come as name/value pairs: Form(html, "edit_if", "time", "10:30") sets time to
        ' 10:30.
        For n As Integer = 0 To values.Length - 1 Step 2
            ' Only a field the form already has may be set, so a renamed field fails here instead
            ' of being posted as an extra one.
            Assert.True(fields.AllKeys.Contains(values(n)), "the form has no field " & values(n))
            fields(values(n)) = values(n + 1)
        Next
        ' Values are URL-encoded but keys are not; the time 10:30 goes out as time=10%3a30.
        Return String.Join("&", fields.AllKeys.Select(Function(k) k & "=" & HttpUtility.UrlEncode(fields(k))))
    End Function

    Private Shared Function Div(ByVal reply As Dictionary(Of String, List(Of String())), ByVal id As String) As String
        ' A reply lists [id, html] pairs under divToUpdate, and Single fails if the id is redrawn
        ' twice or not at all.
        Return reply("divToUpdate").Single(Function(p) p(0) = id)(1)
    End Function

    <Fact>
    Public Sub TheEventsPageListsTheGroupsAndMakesCopiesAndDisablesEvents()
        Dim group As String = "Group" & Guid.NewGuid.ToString("N")
        Dim name As String = "Event" & Guid.NewGuid.ToString("N")
        Dim ev As EventClass = Em.GetEvent(Hs.NewEventGetRef(name, group, ""))
        Dim html As String = Render(Page, "events.html", "")
        ' Newlines are removed so one pattern can run from the group's h3 to the event's link, and
        ' the (?!<h3>) guard keeps that link inside this group's section.
        Assert.Matches("<h3>" & group & "</h3>(?:(?!<h3>).)*href=""/events.html\?ref=" & ev.evRef & "&subpage=event.html"">" & name & "<", html.Replace(vbLf, ""))

        ' a new event in that group, named on the page, opens in the editor
        Dim named As String = "New" & Guid.NewGuid.ToString("N")
        ' The search starts at the group's heading, so the new_event form used is the one under
        ' that group.
        Dim created = PostBack(Page, "events.html", Form(html.Substring(html.IndexOf("<h3>" & group)), "new_event", "eventname", named))
        Dim made As EventClass = Em.GetEvent(named)
        Assert.Equal(group, made.EvGroup.Group)
        ' The single page command opens the editor on the new event.
        Assert.Equal({"newpage", "events.html?ref=" & made.evRef & "&subpage=event.html"}, created("pageCommands").Single)

        ' The event's name is the text searched first, so the disable button taken is that event's
        ' own.
        PostBack(Page, "events.html", Click(html, "disable_event", name))
        Assert.True(ev.MiscCheck(evMISC.DISABLED))
        Assert.Matches(">" & name & "</a> \(disabled\)", Render(Page, "events.html", ""))

        Dim copied = PostBack(Page, "events.html", Click(html, "copy_event", name))
        Assert.Equal("newpage", copied("pageCommands").Single()(0))
        Assert.NotNull(Em.GetEvent(name & " - Copy"))

        ' the groups' delete buttons remove a group with its events, and a group without events
        Dim empty As New EventGroup With {.Group = "Empty" & Guid.NewGuid.ToString("N")}
        Em.AddGroup(empty)
        ' The page is rendered again so the empty group's delete button is on it; both deletes
        ' below use this one render.
        html = Render(Page, "events.html", "")
        PostBack(Page, "events.html", Click(html, "delete_group", "<h3>" & group))
        PostBack(Page, "events.html", Click(html, "delete_group", "<h3>" & empty.Group))
        Assert.Null(Em.GetEvent(name))
        Assert.Null(Em.GetEvGroup(group))
        Assert.Null(Em.GetEvGroup(empty.Group))
    End Sub

    <Fact>
    Public Sub TheEventEditorBuildsATriggerAndAnActionThatRun()
        Dim counter As New clsCOUNTER("c" & Guid.NewGuid.ToString("N"))
        Em.AddCounter(counter)
        Dim ev As EventClass = Em.GetEvent(Hs.NewEventGetRef("Edit" & Guid.NewGuid.ToString("N"), "Tests", ""))
        Dim html As String = Render(Page, "events.html", "ref=" & ev.evRef & "&subpage=event.html")
        Assert.Contains("<h2>Event: " & ev.Name & "</h2>", html)
        Assert.Contains("MANUALLY", html)

        ' a time condition: added, its kind picked, its time saved; each reply re-renders the trigger part
        Dim triggers As String = Div(PostBack(Page, "event.html", Click(html, "add_trigger")), "event_trigger_html")
        Assert.Equal(1, Regex.Matches(triggers, ">The Time is\.\.\.<").Count)
        ' The number appended to the button's data is the picked condition kind, and the reply
        ' redraws the trigger part with that kind's form.
        triggers = Div(PostBack(Page, "event.html", Click(triggers, "select_sub_trigger", "<b>AND</b>") & "1"), "event_trigger_html")
        ' The form is read from the redrawn part, so its fields are those of the condition just
        ' picked.
        triggers = Div(PostBack(Page, "event.html", Form(triggers, "edit_if", "time", "10:30")), "event_trigger_html")
        Assert.Contains("The time is <font class=""event_Txt_Selection"">10:30:00", triggers)
        ' The condition sits at (1, 0) of the triggers, the same place RemoveAt clears before the
        ' run.
        Assert.Equal(10, CType(ev.Triggers.GetOne(1, 0), EvTrig_TIME).ev_time.Hour)

        ' an action: added, made a counter action, and saved with the counter's name
        Dim actions As String = Div(PostBack(Page, "event.html", Click(html, "add_action")), "event_action_html")
        ' The picked action kind is appended the same way, and the next form then carries a
        ' counter_name field.
        actions = Div(PostBack(Page, "event.html", Click(actions, "select_action") & "10"), "event_action_html")
        actions = Div(PostBack(Page, "event.html", Form(actions, "edit_then", "counter_name", counter.CounterName)), "event_action_html")
        Assert.Contains("counter <font class=""event_Txt_Selection"">" & counter.CounterName, actions)
        Assert.Contains(">Edit<", actions)

        ' the page's Run button runs it (the time condition is left out of the manual run)
        ev.Triggers.RemoveAt(1, 0)
        ' The Run button is taken from the first render, since only the trigger and action parts
        ' were redrawn.
        PostBack(Page, "event.html", Click(html, "run_event"))
        ' The counter is waited for, then must be exactly one, so the run happened once.
        ServicesRoot.WaitFor(Function() CDbl(counter.Value) <> 0, 5)
        Assert.Equal(1.0, CDbl(counter.Value))

        ' a sound file uploaded for a play action goes from the upload folder into Media; another file stays where it is
        Dim play As New EvACT_PLAYAUDIOFILE
        ' The play action goes straight into the first action group, and its Action_Order is the
        ' index the upload post names.
        ev.ConditionalActions(0).Add(play)
        ' Each post names the source file by full path in PlayFileUpload_Temp_File and the wanted
        ' name in qqfile.
        Dim upload = Function(file As String, name As String) PostBack(Page, "event.html", "action=action_playaudio_set_file&ref=" & ev.evRef & "&groupindex=0&index=" & play.Action_Order & "&qqfile=" & name & "&PlayFileUpload_Temp_File=" & HttpUtility.UrlEncode(file))
        IO.Directory.CreateDirectory(IO.Path.Combine(F.Root, "temp"))
        IO.Directory.CreateDirectory(IO.Path.Combine(F.Root, "Media"))
        IO.File.WriteAllText(IO.Path.Combine(F.Root, "temp", "post1"), "RIFF")
        upload(IO.Path.Combine(F.Root, "temp", "post1"), "bell.wav")
        Assert.Equal("RIFF", IO.File.ReadAllText(IO.Path.Combine(F.Root, "Media", "bell.wav")))
        ' A source outside the temp folder is named, and the expectation is that nothing lands in
        ' Media under the new name.
        upload(IO.Path.Combine(F.Root, "Config", "settings.ini"), "settings.wav")
        Assert.False(IO.File.Exists(IO.Path.Combine(F.Root, "Media", "settings.wav")))
    End Sub

    <Fact>
    Public Sub ADeviceActionMadeOnTheEditorSetsItsDeviceWhenTheEventRuns()
        Dim lamp As Scheduler.Classes.DeviceClass = DevicesEventsTests.NewDevice("Lamp", 0, 100)
        Dim ev As EventClass = Em.GetEvent(Hs.NewEventGetRef("Lamp" & Guid.NewGuid.ToString("N"), "Tests", ""))
        Dim html As String = Render(Page, "events.html", "ref=" & ev.evRef & "&subpage=event.html")
        Dim actions As String = Div(PostBack(Page, "event.html", Click(html, "add_action")), "event_action_html")
        ' The device's ref is appended to the open data of select_device_action.
        actions = Div(PostBack(Page, "event.html", Click(actions, "select_device_action") & lamp.HSRef), "event_action_html")
        ' The control value 100 matches the device's On pair.
        PostBack(Page, "event.html", Click(actions, "select_device_control") & "100")

        PostBack(Page, "event.html", Click(html, "run_event"))
        ServicesRoot.WaitFor(Function() lamp.HSdevValue = 100)
    End Sub

    <Fact>
    Public Sub AnApiTimeTriggerFiresOnlyWhileItsAndTimeConditionMadeOnTheEditorHolds()
        Dim counter As New clsCOUNTER("c" & Guid.NewGuid.ToString("N"))
        Em.AddCounter(counter)
        Dim ev As EventClass = Em.GetEvent(Hs.NewEventGetRef("Timed" & Guid.NewGuid.ToString("N"), "Tests", ""))
        ' The API trigger fires at 7:30; the editor then adds an AND time condition to it.
        Assert.True(Hs.EventSetTimeTrigger(ev.evRef, #7:30:00 AM#))
        ev.ConditionalActions(0).Add(New EvACT_COUNTER With {.CounterName = counter.CounterName, .CounterAction = EvACT_COUNTER.COUNTER_ACTION_TYPE.INCREMENT})

        ' AND the time is after 07:00, then after 08:00
        Dim html As String = Render(Page, "events.html", "ref=" & ev.evRef & "&subpage=event.html")
        Dim triggers As String = Div(PostBack(Page, "event.html", Click(html, "add_trigger")), "event_trigger_html")
        triggers = Div(PostBack(Page, "event.html", Click(triggers, "select_sub_trigger", "<b>AND</b>") & "3"), "event_trigger_html")
        triggers = Div(PostBack(Page, "event.html", Form(triggers, "edit_if", "time", "07:00")), "event_trigger_html")
        ' An evaluation at the trigger's 7:30 is queued while the condition is after 07:00, so the
        ' counter reaches one.
        SyvoNia.Trigger.TriggerEvalEnqueue(New clsEventTriggerEval_TIME With {.TimeVal = #3/16/2026 7:30:00 AM#})
        ServicesRoot.WaitFor(Function() CDbl(counter.Value) = 1)
        ' The saved condition's edit button, found after the AND heading, opens its form again for
        ' the 08:00 change.
        triggers = Div(PostBack(Page, "event.html", Click(triggers, "edit_if", "<b>AND</b>")), "event_trigger_html")
        PostBack(Page, "event.html", Form(triggers, "edit_if", "time", "08:00"))
        ' At the same 7:30 on the next day the condition (after 08:00) no longer holds.
        SyvoNia.Trigger.TriggerEvalEnqueue(New clsEventTriggerEval_TIME With {.TimeVal = #3/17/2026 7:30:00 AM#})
        ' Nothing is expected to happen, so there is nothing to wait for; a fixed pause gives the
        ' queue time before the count is checked to still be one.
        Threading.Thread.Sleep(500)
        Assert.Equal(1.0, CDbl(counter.Value))
    End Sub

    <Fact>
    Public Sub AGroupConditionKeepsItsFirstSave()
        Dim group As String = "Cond" & Guid.NewGuid.ToString("N")
        Dim ev As EventClass = Em.GetEvent(Hs.NewEventGetRef("Ev" & Guid.NewGuid.ToString("N"), group, ""))
        Dim g As EventGroup = ev.EvGroup
        Dim query As String = "ref=" & g.Ref
        Assert.Contains("<h2>Group Conditions: " & group & "</h2>", Render(Page, "group_conditions.html", query))

        ' Each step renders the page afresh, because the reply only asks for a refresh and sends
        ' no new part.
        Assert.Equal({"REFRESH", "TRUE"}, PostBack(Page, "group_conditions.html", Click(Render(Page, "group_conditions.html", query), "add_trigger")).Item("pageCommands").Single)
        PostBack(Page, "group_conditions.html", Click(Render(Page, "group_conditions.html", query), "select_sub_trigger") & "2")
        PostBack(Page, "group_conditions.html", Form(Render(Page, "group_conditions.html", query), "edit_if", "time", "10:30"))

        ' Group conditions are kept in GlobalConditions, here at (0, 0).
        Assert.Equal(10, CType(g.GlobalConditions.GetOne(0, 0), EvTrig_TIME).ev_time.Hour)
        Assert.Contains("The time is before <font class=""event_Txt_Selection"">10:30:00", Render(Page, "group_conditions.html", query))
    End Sub

    <Fact>
    Public Sub TheTimersAndCountersPageRunsTimersAndCountsUp()
        Dim counter As String = "c" & Guid.NewGuid.ToString("N")
        Dim timer As String = "t" & Guid.NewGuid.ToString("N")
        Dim html As String = Render(Page, "timerscounters.html", "")
        ' Both forms come from one render, and neither post changes the other's form.
        PostBack(Page, "timerscounters.html", Form(html, "new_counter", "countername", counter))
        PostBack(Page, "timerscounters.html", Form(html, "new_timer", "timername", timer))
        html = Render(Page, "timerscounters.html", "")
        Assert.Matches("<td>" & counter & "</td><td>0</td>", html)

        ' An increment replies with a refresh command, not a redrawn part.
        Assert.Equal({"REFRESH", "TRUE"}, PostBack(Page, "timerscounters.html", Click(html, "increment_counter", counter)).Item("pageCommands").Single)
        Assert.Equal(1.0, CDbl(Em.CounterGet(counter).Value))

        PostBack(Page, "timerscounters.html", Click(html, "restart", timer))
        Assert.True(Em.GetTimers.Single(Function(t) t.TimerName = timer).Running)
        ' The timer's elapsed cell carries an id, and an update post redraws that cell by it.
        Dim cell As String = Regex.Match(html, "<td>" & timer & "</td><td id=""(\w+)"">").Groups(1).Value
        ' A timer just restarted shows under ten seconds, in the form 0.00:00:0x.
        Assert.Matches("^0\.00:00:0", Div(PostBack(Page, "timerscounters.html", "action=update"), cell))
    End Sub

    <Fact>
    Public Sub TheRunScriptPageShowsTheScriptsAnswer()
        Dim html As String = Render(Page, "runscript.html", "")
        Assert.Contains("<div id=""response"">", html)
        ' The script command is run and its answer fills the response div.
        Assert.Equal("3", Div(PostBack(Page, "runscript.html", Form(html, "run_script_command", "scriptcommand", "1+2")), "response"))
    End Sub

    <Fact>
    Public Sub ACounterDeletedMeanwhileLeavesTheOtherCountersAsTheyWere()
        Dim gone As String = "c" & Guid.NewGuid.ToString("N")
        Dim html As String = Render(Page, "timerscounters.html", "")
        PostBack(Page, "timerscounters.html", Form(html, "new_counter", "countername", gone))
        PostBack(Page, "timerscounters.html", Form(html, "new_counter", "countername", "c" & Guid.NewGuid.ToString("N")))
        ' a page shown before the counter was deleted
        html = Render(Page, "timerscounters.html", "")
        PostBack(Page, "timerscounters.html", Click(html, "delete_counter", gone))
        ' Counters are listed as name=value, with null entries skipped.
        Dim counters = Function() String.Join(",", Em.GetCounters.Where(Function(c) c IsNot Nothing).Select(Function(c) c.CounterName & "=" & CStr(c.Value)))
        Dim before As String = counters()
        ' The stale increment button names the deleted counter, and the listing must stay as it
        ' was.
        PostBack(Page, "timerscounters.html", Click(html, "increment_counter", gone))
        Assert.Equal(before, counters())
    End Sub
End Class
