' Tests of the trigger and action classes: when each trigger holds, and what each action's form
' posts into it and shows back.
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes

Public Class TriggerActionTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so this constructor resets the
    ''' shared globals before every test. Each test starts with an empty event manager, catch-up
    ''' mode off, counter and timer virtual devices off, and no devices. Tests that set other
    ''' globals restore them themselves.
    ''' </summary>
    Public Sub New()
        Global_Vars2.EventManager = New clsEventManager
        Global_Vars2.gCatchingUp = False
        Global_Vars2.gCreateVirtDevicesForCountersTimers = False
        Global_Lists.DeviceListSL.Clear()
    End Sub

    ''' <summary>A control id as the events page builds it: name, event ref, group, T(rigger) or A(ction) index.</summary>
    Private Shared Function Id(Name As String, Kind As String, Index As Integer, Optional Group As Integer = 0) As String
        ' The 12 is a fixed event ref. For example, Id("TimeValue", "T", 1, 3) gives
        ' "TimeValue_12_G3_T1". That lets a test post a field for a different trigger index or
        ' group and check that the class ignores it.
        Return Name & "_12_G" & Group.ToString & "_" & Kind & Index.ToString
    End Function

    ''' <summary>
    ''' Builds a form body from alternating key and value arguments. Only the values are
    ''' URL-encoded, so "on|5" is sent as "on%7c5" and the keys go out as written. Ids and literal
    ''' keys therefore must not contain '&amp;' or '='.
    ''' </summary>
    Private Shared Function Post(ParamArray pairs() As String) As String
        Dim s As New List(Of String)
        ' Steps by two so that pairs(i) is a key and pairs(i + 1) is its value.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            s.Add(pairs(i) & "=" & System.Web.HttpUtility.UrlEncode(pairs(i + 1)))
        Next
        Return String.Join("&", s)
    End Function

    ''' <summary>
    ''' Makes an event in the named group and registers both with the shared event manager, so that
    ''' lookups by evRef work in later steps. A group that already exists is reused, so two events
    ''' made with the same group name share one group.
    ''' </summary>
    Private Shared Function NewEvent(Name As String, Group As String) As EventClass
        Dim g As EventGroup = Global_Vars2.EventManager.GetEvGroup(Group)
        If g Is Nothing Then
            g = New EventGroup With {.Group = Group}
            Global_Vars2.EventManager.AddGroup(g)
        End If
        Dim ev As New EventClass With {.Name = Name}
        ' The group is added to the manager before this line, so its Ref is the one the manager
        ' holds when the event points at it.
        ev.SetEvGroup = g.Ref
        Global_Vars2.EventManager.AddEvent(ev)
        Return ev
    End Function

    <Fact>
    Public Sub Factory_CreatesEveryTriggerAndActionType()
        ' Each trigger and action type listed must come back from the factory as a non-null object
        ' whose own type property equals the requested enum value.
        Dim em As clsEventManager = Global_Vars2.EventManager
        For Each tt As TRIGGER_TYPE In {TRIGGER_TYPE.TYPE_MOON_PHASE, TRIGGER_TYPE.TYPE_COUNTER, TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS,
                                        TRIGGER_TYPE.TYPE_MANUAL, TRIGGER_TYPE.TYPE_PLUGIN, TRIGGER_TYPE.TYPE_RECURRING, TRIGGER_TYPE.TYPE_TIME,
                                        TRIGGER_TYPE.TYPE_TIMER, TRIGGER_TYPE.TYPE_VOICE_REC, TRIGGER_TYPE.TYPE_NOTIFICATION}
            ' A null here or a mismatched TriggerType means the factory has no case for tt, or
            ' builds the wrong class for it.
            Dim t As EvTrig_BASE = em.CreateTrigger(tt)
            Assert.NotNull(t)
            Assert.Equal(tt, t.TriggerType)
        Next
        For Each at As ACTION_TYPE In {ACTION_TYPE.ACTION_CANCEL_EVENT, ACTION_TYPE.ACTION_COUNTER, ACTION_TYPE.ACTION_DEVICE,
                                       ACTION_TYPE.ACTION_EMAIL_COMMAND, ACTION_TYPE.ACTION_CHANGE_AUDIO, ACTION_TYPE.ACTION_REMOVE_DELAYED_DV,
                                       ACTION_TYPE.ACTION_REMOVE_DELAYED_EV, ACTION_TYPE.ACTION_RUN_EVENT, ACTION_TYPE.ACTION_GLOBAL_ACTIONS,
                                       ACTION_TYPE.ACTION_SCRIPT, ACTION_TYPE.ACTION_TIMER, ACTION_TYPE.ACTION_WAIT, ACTION_TYPE.ACTION_PLUGIN,
                                       ACTION_TYPE.ACTION_RECORD_VIDEO, ACTION_TYPE.ACTION_END_EVENT, ACTION_TYPE.ACTION_NOTIFICATION}
            Dim a As EvAct_BASE = em.CreateAction(at)
            Assert.NotNull(a)
            Assert.Equal(at, a.Action_Type)
        Next
    End Sub

    <Fact>
    Public Sub Time_TriggerHoldsInItsSecond_InItsMinuteWhileCatchingUp()
        Dim t As New EvTrig_TIME With {.TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.Time, .ev_time = #7:30:00 AM#}
        ' With catch-up off, a time trigger holds only in its exact second: 7:30:00 holds, while
        ' 7:30:01 and 7:29:59 do not.
        Assert.True(t.TriggerTrue(#3/16/2026 7:30:00 AM#))
        Assert.False(t.TriggerTrue(#3/16/2026 7:30:01 AM#))
        Assert.False(t.TriggerTrue(#3/16/2026 7:29:59 AM#))
        Global_Vars2.gCatchingUp = True
        ' With gCatchingUp set, the same trigger holds anywhere in its minute, as 7:30:42 shows,
        ' but not at 7:31:00.
        Assert.True(t.TriggerTrue(#3/16/2026 7:30:42 AM#))
        Assert.False(t.TriggerTrue(#3/16/2026 7:31:00 AM#))
        ' Catch-up is switched back off so the later asserts in this test see the strict
        ' one-second rule.
        Global_Vars2.gCatchingUp = False

        ' In this test a security_offset of 5 moves the firing time from 7:30 to 7:35, so the
        ' original 7:30 no longer holds.
        t.security_offset = 5
        Assert.True(t.TriggerTrue(#3/16/2026 7:35:00 AM#))
        Assert.False(t.TriggerTrue(#3/16/2026 7:30:00 AM#))

        ' Sunrise and sunset are read from these globals, so the solar cases below depend on these
        ' two values.
        Global_Vars2.gSunriseDt = #3/16/2026 6:10:00 AM#
        Global_Vars2.gSunsetDt = #3/16/2026 6:20:00 PM#
        Dim sr As New EvTrig_TIME With {.TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.BeforeSunrise, .ev_offset = New TimeSpan(0, 30, 0)}
        ' BeforeSunrise with a 30-minute offset fires at 6:10 - 0:30 = 5:40, and not at sunrise
        ' itself.
        Assert.True(sr.TriggerTrue(#3/16/2026 5:40:00 AM#))
        Assert.False(sr.TriggerTrue(#3/16/2026 6:10:00 AM#))
        Dim ss As New EvTrig_TIME With {.TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.Sunset}
        Assert.True(ss.TriggerTrue(#3/16/2026 6:20:00 PM#))

        ' A time trigger with nothing set reports itself as not configured and never holds.
        Dim unset As New EvTrig_TIME
        Assert.False(unset.TriggerConfigured)
        Assert.False(unset.TriggerTrue(#3/16/2026 12:00:00 AM#))
    End Sub

    <Fact>
    Public Sub Time_Conditions_BeforeAfterBetweenDayNight()
        Global_Vars2.gSunriseDt = #3/16/2026 6:10:00 AM#
        Global_Vars2.gSunsetDt = #3/16/2026 6:20:00 PM#
        Dim before As New EvTrig_TIME With {.Condition = True, .TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.Before, .ev_time = #9:00:00 AM#}
        ' Before is strict: 8:59:59 holds and 9:00:00 does not. After (below) is also strict:
        ' 9:00:01 holds and 9:00:00 does not.
        Assert.True(before.TriggerTrue(#3/16/2026 8:59:59 AM#))
        Assert.False(before.TriggerTrue(#3/16/2026 9:00:00 AM#))
        Dim after As New EvTrig_TIME With {.Condition = True, .TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.After, .ev_time = #9:00:00 AM#}
        Assert.True(after.TriggerTrue(#3/16/2026 9:00:01 AM#))
        Assert.False(after.TriggerTrue(#3/16/2026 9:00:00 AM#))

        ' A Between range whose end is earlier than its start wraps past midnight. 23:30 and
        ' 5:59:59 are inside it, and the end time 6:00 itself is outside.
        Dim night As New EvTrig_TIME With {.Condition = True, .TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.Between,
            .ev_between_time_from = #10:00:00 PM#, .ev_between_time_to = #6:00:00 AM#}
        Assert.True(night.TriggerTrue(#3/16/2026 11:30:00 PM#))
        Assert.True(night.TriggerTrue(#3/16/2026 5:59:59 AM#))
        Assert.False(night.TriggerTrue(#3/16/2026 6:00:00 AM#))
        Dim office As New EvTrig_TIME With {.Condition = True, .TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.Between,
            .ev_between_time_from = #8:00:00 AM#, .ev_between_time_to = #5:00:00 PM#}
        ' The start of the range is inclusive, as 8:00 matching 8:00-17:00 shows. 19:00 is outside
        ' it.
        Assert.True(office.TriggerTrue(#3/16/2026 8:00:00 AM#))
        Assert.False(office.TriggerTrue(#3/16/2026 7:00:00 PM#))

        Dim dark As New EvTrig_TIME With {.Condition = True, .TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.Nighttime}
        Dim light As New EvTrig_TIME With {.Condition = True, .TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.Daytime}
        ' With sunrise at 6:10, 6:00 is still night, noon is day, and the sunset minute 6:20 PM
        ' already counts as night.
        Assert.True(dark.TriggerTrue(#3/16/2026 6:00:00 AM#))
        Assert.False(light.TriggerTrue(#3/16/2026 6:00:00 AM#))
        Assert.True(light.TriggerTrue(#3/16/2026 12:00:00 PM#))
        Assert.True(dark.TriggerTrue(#3/16/2026 6:20:00 PM#))
        ' day and night are conditions only
        dark.Condition = False
        Assert.False(dark.TriggerConfigured)
    End Sub

    <Fact>
    Public Sub Time_FormPostsSubTypeAndTimeForItsOwnIdOnly()
        Dim t As New EvTrig_TIME
        ' Only fields whose id ends in _12_G0_T1 apply to trigger index 1. The T2 and group-3
        ' values are also posted, and the 18:45 that survives shows they were ignored.
        Dim msg As String = t.ProcessPostUI(Post(Id("TimeSubType", "T", 1), "1", Id("TimeValue", "T", 1), "18:45:00",
                                                 Id("TimeValue", "T", 2), "01:00:00", Id("TimeValue", "T", 1, 3), "02:00:00"), 1)
        ' An empty return means the post was accepted with no error message for the page.
        Assert.Equal("", msg)
        Assert.Equal(1, t.TriggerSubType)
        Assert.Equal(New TimeSpan(18, 45, 0), t.ev_time.TimeOfDay)
        Assert.Contains("18:45:00", t.FormatUI)
        ' BuildUI is given the id suffix and must render its inputs with that suffix appended,
        ' which is the form the page posts back.
        Assert.Contains("TimeValue_12_G0_T1", t.BuildUI("_12_G0_T1"))

        ' An unparseable time returns a message and leaves the previous 18:45 in place, so a bad
        ' post does not wipe the stored value.
        Assert.NotEqual("", t.ProcessPostUI(Post(Id("TimeValue", "T", 1), "half past"), 1))
        Assert.Equal(New TimeSpan(18, 45, 0), t.ev_time.TimeOfDay)
        ' Subtype 8 maps to BeforeSunset, and TimeOffset fills ev_offset, which is the same field
        ' the sunrise case above used.
        t.ProcessPostUI(Post(Id("TimeSubType", "T", 1), "8", Id("TimeOffset", "T", 1), "01:15:00"), 1)
        Assert.Equal(EvTrig_TIME.TIME_SUBTYPE.BeforeSunset, CType(t.TriggerSubType, EvTrig_TIME.TIME_SUBTYPE))
        Assert.Equal(New TimeSpan(1, 15, 0), t.ev_offset)
    End Sub

    <Fact>
    Public Sub Recurring_EveryIntervalFromItsStart_FromTheHour_OncePerHour()
        ' Subtype 1 counts intervals from its first check. In this test the 10:00 check only
        ' starts the count, so it does not fire.
        Dim r As New EvTrig_RECURRING With {.TriggerSubType = 1, .RecurringInterval = New TimeSpan(0, 15, 0)}
        Assert.False(r.TriggerTrue(#3/16/2026 10:00:00 AM#))
        Assert.False(r.TriggerTrue(#3/16/2026 10:14:59 AM#))
        ' Exactly one interval after the start, at 10:15:00, it fires. One second later it does
        ' not.
        Assert.True(r.TriggerTrue(#3/16/2026 10:15:00 AM#))
        Assert.False(r.TriggerTrue(#3/16/2026 10:15:01 AM#))
        ' checks missed: it fires late once and keeps the phase of its start
        Assert.True(r.TriggerTrue(#3/16/2026 10:47:00 AM#))
        Assert.False(r.TriggerTrue(#3/16/2026 10:59:59 AM#))
        Assert.True(r.TriggerTrue(#3/16/2026 11:00:00 AM#))

        ' Subtype 2 counts from the top of the hour. With 20 minutes, 10:40 and 11:00 are on the
        ' grid and 10:50 is not.
        Dim h As New EvTrig_RECURRING With {.TriggerSubType = 2, .RecurringInterval = New TimeSpan(0, 20, 0)}
        Assert.True(h.TriggerTrue(#3/16/2026 10:40:00 AM#))
        Assert.True(h.TriggerTrue(#3/16/2026 11:00:00 AM#))
        Assert.False(h.TriggerTrue(#3/16/2026 10:50:00 AM#))

        ' Subtype 3 fires once per hour, at the interval's minute. With 10 minutes, 11:10 fires
        ' and 11:20 does not.
        Dim o As New EvTrig_RECURRING With {.TriggerSubType = 3, .RecurringInterval = New TimeSpan(0, 10, 0)}
        Assert.True(o.TriggerTrue(#3/16/2026 11:10:00 AM#))
        Assert.False(o.TriggerTrue(#3/16/2026 11:20:00 AM#))
        ' An interval of two hours cannot be placed once within an hour, so the trigger reports
        ' itself as unconfigured.
        o.RecurringInterval = New TimeSpan(2, 0, 0)
        Assert.False(o.TriggerConfigured)

        Dim p As New EvTrig_RECURRING
        ' Posting RecurType 2 must set the derived flags as well as the subtype: Reference_Hour on
        ' and Once_Per_Hour off.
        p.ProcessPostUI(Post(Id("RecurType", "T", 0), "2", Id("RecurInterval", "T", 0), "00:05:00"), 0)
        Assert.Equal(2, p.TriggerSubType)
        Assert.True(p.Reference_Hour)
        Assert.False(p.Once_Per_Hour)
        Assert.Equal(New TimeSpan(0, 5, 0), p.GetRecurringInterval)
    End Sub

    <Fact>
    Public Sub Timer_ValueReachedPassedAndStateOfTheNamedTimer()
        Dim em As clsEventManager = Global_Vars2.EventManager
        ' The timer is registered under "Garage Door" and started at t0. The triggers below find
        ' it through the event manager by name.
        Dim tm As New clsTIMER("Garage Door")
        em.AddTimer(tm)
        Dim t0 As Date = #3/16/2026 10:00:00 AM#
        tm.T_Start_Restart(t0)

        Dim eq As New EvTrig_TIMER With {.TriggerSubType = 1}
        ' The name is given in lower case here, and the trigger still finds the timer, so name
        ' lookup ignores case.
        eq.SetTimerName("garage door")
        eq.SetTimerTimespan(New TimeSpan(0, 0, 5))
        ' Subtype 1 needs the elapsed time to equal 5 seconds. At t0+6 it no longer holds.
        Assert.True(eq.TriggerTrue(t0.AddSeconds(5)))
        Assert.False(eq.TriggerTrue(t0.AddSeconds(6)))

        Dim gt As New EvTrig_TIMER With {.TriggerSubType = 2, .TimerName = "Garage Door"}
        gt.SetTimerTimespan(New TimeSpan(0, 0, 5))
        ' Subtype 2, used as a trigger, fires on the first check past 5 seconds (t0+6) and not
        ' again at t0+7. As a condition (below) it holds again at t0+7.
        Assert.True(gt.TriggerTrue(t0.AddSeconds(6)))
        Assert.False(gt.TriggerTrue(t0.AddSeconds(7)))
        gt.Condition = True
        Assert.True(gt.TriggerTrue(t0.AddSeconds(7)))

        ' Subtype 5 is a condition that holds only while the named timer is stopped. It is false
        ' while the timer runs and true after T_Stop.
        Dim stopped As New EvTrig_TIMER With {.TriggerSubType = 5, .TimerName = "Garage Door", .Condition = True}
        Assert.False(stopped.TriggerTrue(t0.AddSeconds(7)))
        tm.T_Stop(t0.AddSeconds(8))
        Assert.True(stopped.TriggerTrue(t0.AddSeconds(9)))
        ' Once the timer is stopped, the equals trigger no longer holds even at t0+5.
        Assert.False(eq.TriggerTrue(t0.AddSeconds(5)))

        ' A trigger naming a timer that is not registered never holds.
        Dim missing As New EvTrig_TIMER With {.TriggerSubType = 1, .TimerName = "Nope"}
        Assert.False(missing.TriggerTrue(t0))
    End Sub

    <Fact>
    Public Sub Counter_TriggerNeedsANewValue_ConditionComparesOnly()
        Dim em As clsEventManager = Global_Vars2.EventManager
        Dim c As New clsCOUNTER("Visitors")
        em.AddCounter(c)
        ' The counter name is matched regardless of case. Value_Trigger is the number that
        ' subtypes 1 to 4 compare the counter against.
        Dim eq As New EvTrig_COUNTER With {.TriggerSubType = 1, .mvarCounterName = "visitors", .Value_Trigger = 3}
        c.Increment() : c.Increment()
        ' After two increments the value is 2, not 3, so the equals trigger is false.
        Assert.False(eq.TriggerTrue)
        c.Increment()
        ' The third increment makes the value 3 and marks it as new, so the trigger holds.
        Assert.True(eq.TriggerTrue)
        c.Clear_New_Value_Set()
        ' After Clear_New_Value_Set the value is still 3, but as a trigger it no longer fires. As
        ' a condition it compares the value only, so it holds.
        Assert.False(eq.TriggerTrue)
        eq.Condition = True
        Assert.True(eq.TriggerTrue)

        Dim gt As New EvTrig_COUNTER With {.TriggerSubType = 2, .CounterName = "Visitors", .Value_Trigger = 2, .Condition = True}
        Dim lt As New EvTrig_COUNTER With {.TriggerSubType = 3, .CounterName = "Visitors", .Value_Trigger = 2, .Condition = True}
        Dim ne As New EvTrig_COUNTER With {.TriggerSubType = 4, .CounterName = "Visitors", .Value_Trigger = 3, .Condition = True}
        ' With the counter at 3: the greater-than-2 check holds, the less-than-2 check fails, and
        ' the not-equal-to-3 check fails.
        Assert.True(gt.TriggerTrue)
        Assert.False(lt.TriggerTrue)
        Assert.False(ne.TriggerTrue)

        Dim p As New EvTrig_COUNTER
        ' The value "x" cannot be parsed, so a message is returned, but the name and subtype from
        ' the same post are still stored.
        Dim msg As String = p.ProcessPostUI(Post(Id("CounterName", "T", 0), "Visitors", Id("CounterSubType", "T", 0), "2", Id("CounterValue", "T", 0), "x"), 0)
        Assert.NotEqual("", msg)
        Assert.Equal("Visitors", p.CounterName)
        Assert.Equal(2, p.TriggerSubType)
        Assert.Contains("Visitors", p.FormatUI)
    End Sub

    <Fact>
    Public Sub MoonPhase_HoldsInItsPhase()
        ' MoonPhase takes a UTC instant and returns a phase index. The four instants here are
        ' expected to give 1, 3, 5 and 7.
        Assert.Equal(1, EvTrig_MOON_PHASE.MoonPhase(New Date(2024, 1, 11, 11, 57, 0, DateTimeKind.Utc)))
        Assert.Equal(3, EvTrig_MOON_PHASE.MoonPhase(New Date(2024, 1, 18, 3, 52, 0, DateTimeKind.Utc)))
        Assert.Equal(5, EvTrig_MOON_PHASE.MoonPhase(New Date(2024, 1, 25, 17, 54, 0, DateTimeKind.Utc)))
        Assert.Equal(7, EvTrig_MOON_PHASE.MoonPhase(New Date(2024, 2, 2, 23, 18, 0, DateTimeKind.Utc)))
        ' Subtype 5 holds only at an instant whose phase is 5. Posting MoonPhase 1 changes the
        ' subtype, so the earlier instant with phase 1 then holds.
        Dim full As New EvTrig_MOON_PHASE With {.TriggerSubType = 5, .Condition = True}
        Assert.True(full.TriggerTrue(New Date(2024, 1, 25, 17, 54, 0, DateTimeKind.Utc)))
        Assert.False(full.TriggerTrue(New Date(2024, 1, 11, 11, 57, 0, DateTimeKind.Utc)))
        full.ProcessPostUI(Post(Id("MoonPhase", "T", 0), "1"), 0)
        Assert.True(full.TriggerTrue(New Date(2024, 1, 11, 11, 57, 0, DateTimeKind.Utc)))
    End Sub

    <Fact>
    Public Sub Voice_PhraseAndWhereItCameFrom()
        ' VoiceCommand holds several phrases separated by '|'.
        Dim v As New EvTrig_VOICE_REC With {.TriggerSubType = 1, .VoiceCommand = "lights on|Turn on the lights"}
        ' Phrases match regardless of case and of surrounding spaces. The match may come from
        ' either of the first two arguments, as the second call shows.
        Assert.True(v.TriggerTrue(" TURN ON THE LIGHTS ", "", 0, "kitchen:1", 0, 0))
        Assert.True(v.TriggerTrue("", "lights on", 0, "", 0, 0))
        Assert.False(v.TriggerTrue("lights off", "lights off", 0, "", 0, 0))

        ' With subtype 3, the phrase is rejected when the fourth argument is "kitchen:1" and the
        ' last is 0, and accepted with an empty fourth argument and a last argument of 2.
        v.TriggerSubType = 3
        Assert.False(v.TriggerTrue("lights on", "", 0, "kitchen:1", 0, 0))
        Assert.True(v.TriggerTrue("lights on", "", 0, "", 0, 2))

        ' Subtype 4 limits the trigger to the listed clients. "kitchen:1" names one instance, and
        ' "den" with no instance matches any den instance, as "den:7" shows.
        v.ProcessPostUI(Post(Id("VoiceSubType", "T", 0), "4", Id("VoiceClients", "T", 0), "kitchen:1|den", Id("VoiceConfirm", "T", 0), "checked"), 0)
        Assert.True(v.VRConfirm)
        Assert.True(v.TriggerTrue("lights on", "", 0, "kitchen:1", 0, 0))
        Assert.False(v.TriggerTrue("lights on", "", 0, "kitchen:2", 0, 0))
        Assert.True(v.TriggerTrue("lights on", "", 0, "den:7", 0, 0))
        ' IsSpeakerSelected ignores case in the client name.
        Assert.True(v.IsSpeakerSelected("DEN", "3"))
        ' With the client list emptied, subtype 4 has nothing to match, so the trigger is
        ' unconfigured.
        v.ClearClientList()
        Assert.False(v.TriggerConfigured)
    End Sub

    <Fact>
    Public Sub Notification_AnyOrItsKind()
        ' Subtype 1 holds for any notification type.
        Dim anyN As New EvTrig_NOTIFICATION With {.TriggerSubType = 1}
        Assert.True(anyN.TriggerTrue(EvTrig_NOTIFICATION.Enums.NOTIFICATION_TYPE.Scheduler))
        ' Other subtypes are the notification type plus one. Update + 1 holds for Update only, and
        ' not for PluginErrors.
        Dim upd As New EvTrig_NOTIFICATION With {.TriggerSubType = EvTrig_NOTIFICATION.Enums.NOTIFICATION_TYPE.Update + 1}
        Assert.True(upd.TriggerTrue(EvTrig_NOTIFICATION.Enums.NOTIFICATION_TYPE.Update))
        Assert.False(upd.TriggerTrue(EvTrig_NOTIFICATION.Enums.NOTIFICATION_TYPE.PluginErrors))
    End Sub

    <Fact>
    Public Sub GroupConditions_OrOfAndGroups()
        Dim ev As EventClass = NewEvent("Hall", "Downstairs")
        ' The trigger reads the conditions of its event's group through evRef. With no conditions
        ' in the group, it holds.
        Dim gc As New EvTrig_GLOBAL_CONDITIONS With {.evRef = ev.evRef, .Condition = True}
        Assert.True(gc.TriggerTrue(#3/16/2026 9:00:00 AM#))

        ' Conditions that share a TriggerGroupID must all hold. Different ids form alternatives,
        ' any one of which is enough.
        Dim morning As New EvTrig_TIME With {.Condition = True, .TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.Between,
            .ev_between_time_from = #8:00:00 AM#, .ev_between_time_to = #10:00:00 AM#, .TriggerGroupID = 0}
        Dim beforeNine As New EvTrig_TIME With {.Condition = True, .TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.Before, .ev_time = #9:00:00 AM#, .TriggerGroupID = 0}
        Dim evening As New EvTrig_TIME With {.Condition = True, .TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.After, .ev_time = #8:00:00 PM#, .TriggerGroupID = 1}
        ev.EvGroup.GlobalConditions.Add(morning)
        ev.EvGroup.GlobalConditions.Add(beforeNine)
        ev.EvGroup.GlobalConditions.Add(evening)
        ' At 8:30 both group-0 conditions hold. At 9:30 AM beforeNine fails and the evening
        ' condition in group 1 fails, so the result is false. At 9:30 PM group 1 holds alone.
        Assert.True(gc.TriggerTrue(#3/16/2026 8:30:00 AM#))
        Assert.False(gc.TriggerTrue(#3/16/2026 9:30:00 AM#))
        Assert.True(gc.TriggerTrue(#3/16/2026 9:30:00 PM#))
    End Sub

    <Fact>
    Public Sub Plugin_WithoutTheRunningPluginNothingHolds()
        ' pi_Name is the part of mvarPlugName before the colon, so "Z-Wave:2" gives "Z-Wave".
        Dim t As New EvTrig_PLUGIN With {.mvarPlugName = "Z-Wave:2"}
        t.mvarTI.TANumber = 1
        Assert.Equal("Z-Wave", t.pi_Name)
        ' With no PluginLookup set, no plug-in is found: the trigger does not hold, a post returns
        ' a "not running" message, and the action's Handle returns False.
        Assert.False(t.TriggerTrue(t.mvarTI))
        Assert.Contains("not running", t.ProcessPostUI(Post("x_12_G0_T0", "1"), 0))
        Dim a As New EvACT_PLUGIN With {.mvarPlugName = "Z-Wave"}
        a.mvarAI.TANumber = 1
        Assert.False(a.Handle("", 0))
        Try
            ' PluginLookup is shared across all plug-in triggers and actions. The test sets it
            ' only inside Try and clears it in Finally, so later tests see no plug-in.
            EvTrig_PLUGIN.PluginLookup = Function(n, i) If(n = "Z-Wave", New Object, Nothing)
            Assert.True(a.IsJUIPlugin)
        Finally
            EvTrig_PLUGIN.PluginLookup = Nothing
        End Try
    End Sub

    ''' <summary>A plug-in of the newer SDK with one action that records the text it was given.</summary>
    Private Class SayPlugin
        Inherits HomeSeer.PluginSdk.AbstractPlugin
        Public Sub New()
            ' Registering SayAction in the constructor is what makes the plug-in expose one action
            ' type.
            ActionTypes.AddActionType(GetType(SayAction))
        End Sub
        Public Overrides ReadOnly Property Id As String = "Tester"
        Public Overrides ReadOnly Property Name As String = "Tester"
        Protected Overrides Sub Initialize()
        End Sub
        Protected Overrides Sub OnShutdown()
        End Sub
    End Class

    Private Class SayAction
        Inherits HomeSeer.PluginSdk.Events.AbstractActionType2
        ''' <summary>
        ''' Said is shared so the test can read what OnRunAction recorded. It is cleared before use
        ''' because it outlives any single test.
        ''' </summary>
        Public Shared Said As New List(Of String)
        Private sText As String
        Protected Sub New()
        End Sub
        Protected Sub New(id As Integer, subTypeNumber As Integer, eventRef As Integer, dataIn As Byte(), listener As HomeSeer.PluginSdk.Events.ActionTypeCollection.IActionTypeListener)
            MyBase.New(id, subTypeNumber, eventRef, dataIn, listener)
        End Sub
        Protected Overrides Function GetName() As String
            Return "Say"
        End Function
        ''' <summary>
        ''' Rebuilds the config page from the "text" value each time the action is instantiated, so
        ''' the posted value becomes both sText and the field shown on the page.
        ''' </summary>
        Protected Overrides Sub OnInstantiateAction(values As Dictionary(Of String, String))
            sText = ""
            If values.ContainsKey("text") Then sText = values("text")
            ConfigPage = HomeSeer.Jui.Views.PageFactory.CreateEventActionPage(PageId, "Say").WithView(New HomeSeer.Jui.Views.InputView("text", "Text", sText)).Page
        End Sub
        ''' <summary>
        ''' The action counts as configured only once some text has been given.
        ''' </summary>
        Public Overrides Function IsFullyConfigured() As Boolean
            Return sText <> ""
        End Function
        Protected Overrides Function OnConfigItemUpdate(configViewChange As HomeSeer.Jui.Views.AbstractView) As Boolean
            Return True
        End Function
        Public Overrides Function GetPrettyString() As String
            Return "Say " & sText
        End Function
        Public Overrides Function OnRunAction() As Boolean
            Said.Add(sText)
            Return True
        End Function
        Public Overrides Function ReferencesDeviceOrFeature(devOrFeatRef As Integer) As Boolean
            Return False
        End Function
    End Class

    <Fact>
    Public Sub PluginAction_NewerSdkPluginTakesThePostAndRunsTheAction()
        Dim plug As New SayPlugin
        Try
            ' The lookup returns the SayPlugin instance for "Tester", so the action uses the newer
            ' SDK path.
            EvTrig_PLUGIN.PluginLookup = Function(n, i) If(n = "Tester", plug, Nothing)
            Dim a As New EvACT_PLUGIN With {.mvarPlugName = "Tester", .evRef = 7}
            a.mvarAI.TANumber = 1
            Assert.True(a.IsJUIPlugin)
            ' Before any post the action has no text, so it reports itself as unconfigured.
            Assert.False(a.ActionConfigured)
            ' The raw body "text=hello" is handed on to the plug-in. The new text gives the
            ' summary "Say hello" and makes the action configured.
            Assert.Equal("", a.ProcessPostUI("text=hello", 1))
            Assert.True(a.ActionConfigured)
            Assert.Equal("Say hello", a.FormatUI)
            SayAction.Said.Clear()
            ' Handle runs the plug-in action, which records "hello" in Said. That shows the posted
            ' text reached the running action.
            Assert.True(a.Handle("", 0))
            Assert.Equal({"hello"}, SayAction.Said.ToArray)
        Finally
            EvTrig_PLUGIN.PluginLookup = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub DeviceAction_FormAddsSetsAndRemovesDevices_SavedAsJson()
        ' Device 42 has two value/status pairs, 0 = Closed and 255 = Open. These supply
        ' ControlLabel and the choices in BuildUI.
        Dim door As New DeviceClass With {.HSRef = 42, .HSName = "Garage Door"}
        door.VSPairs.SetValue(New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both) With {.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue, .Value = 0, .Status = "Closed"})
        door.VSPairs.SetValue(New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both) With {.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue, .Value = 255, .Status = "Open"})
        ' DeviceListSL is keyed by "K" followed by the device ref.
        Global_Lists.DeviceListSL("K42") = door
        Dim a As New EvACT_DEVICE
        ' Only the DeviceAdd for the action's own index (A2) is applied. The A3 post of 43 is
        ' ignored, which leaves two devices, 41 and 42. Device 41 is added even though it is not
        ' in DeviceListSL.
        a.ProcessPostUI(Post(Id("DeviceAdd", "A", 2), "41"), 2)
        a.ProcessPostUI(Post(Id("DeviceAdd", "A", 2), "42"), 2)
        a.ProcessPostUI(Post(Id("DeviceAdd", "A", 3), "43"), 2)
        Assert.Equal(2, a.devices.Count)
        ' Per-device fields carry a _dvRef suffix. The value "dim" for device 41 cannot be parsed,
        ' so a message is returned, while device 42's value and string and the shared delay are
        ' still stored.
        Dim msg As String = a.ProcessPostUI(Post(Id("DevValue", "A", 2) & "_dvRef42", "255", Id("DevString", "A", 2) & "_dvRef42", "open",
                                                 Id("DevDelay", "A", 2), "00:00:10", Id("DevValue", "A", 2) & "_dvRef41", "dim"), 2)
        Assert.NotEqual("", msg)
        Dim d42 As EvACT_DEVICE.clsDevAction = a.devices("K42")
        Assert.Equal(255.0, d42.ControlValue)
        Assert.Equal("open", d42.dvString)
        Assert.Equal(New TimeSpan(0, 0, 10), a.delay)
        Assert.True(a.DVRefsContain(41))
        ' ControlLabel is the status text of the pair whose value matches ControlValue: 255 gives
        ' Open.
        Assert.Equal("Open", d42.ControlLabel)
        Assert.Contains("Garage Door", a.FormatUI)
        Assert.Contains("Open", a.FormatUI)
        Assert.Contains("Closed", a.BuildUI("_12_G0_A2"))

        ' DVInsert at position 0 puts device 40 first. DVGetAll then returns 40, 41, 42 in list
        ' order.
        a.DVInsert(0, New EvACT_DEVICE.clsDevAction With {.dvRef = 40})
        Assert.Equal(40, CType(a.devices(0), EvACT_DEVICE.clsDevAction).dvRef)
        Assert.Equal({40, 41, 42}, a.DVGetAll.Select(Function(d) d.dvRef).ToArray)
        ' controlsbyref gives the entries for one device ref. Device 42 has exactly one, with
        ' value 255.
        Assert.Equal(255.0, a.controlsbyref(42).Single.ControlValue)

        ' A checked DevRemove box with a _dvRef suffix removes that device from the action.
        a.ProcessPostUI(Post(Id("DevRemove", "A", 2) & "_dvRef41", "checked"), 2)
        Assert.False(a.DVRefsContain(41))

        Dim ev As EventClass = NewEvent("Door", "Garage")
        ev.ConditionalActions(0).Add(a)
        ' TypeNameHandling.Auto writes type names where a declared type differs from the object's
        ' type. That lets the round trip bring the action back as EvACT_DEVICE instead of its base
        ' type.
        Dim settings As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto}
        Dim back As EventClass = JsonConvert.DeserializeObject(Of EventClass)(JsonConvert.SerializeObject(ev, settings), settings)
        ' GetOne finds the action by its Action_Order, so the order must survive the round trip.
        Dim b As EvACT_DEVICE = Assert.IsType(Of EvACT_DEVICE)(back.ConditionalActions(0).GetOne(a.Action_Order))
        Assert.Equal({40, 42}, b.DVGetAll.Select(Function(d) d.dvRef).ToArray)
        Assert.Equal("open", CType(b.devices("K42"), EvACT_DEVICE.clsDevAction).dvString)
        Assert.Equal(New TimeSpan(0, 0, 10), b.delay)
    End Sub

    <Fact>
    Public Sub ScriptAction_FileFunctionParametersOrStatement_SavedAsJson()
        ' A unique temporary root stands in for gExePath, so scripts are looked up under this
        ' root's scripts folder. The global and the folder are restored and removed in Finally.
        Dim root As String = IO.Path.Combine(IO.Path.GetTempPath(), "sched_script_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(root, "scripts"))
        Dim saved As String = Global_Vars2.gExePath
        Try
            Global_Vars2.gExePath = root
            Dim s As New EvACT_SCRIPT
            ' A file-based script posts the file name, the method, '|'-separated parameters and a
            ' wait flag.
            s.ProcessPostUI(Post(Id("ScriptFile", "A", 1), "lights.vb", Id("ScriptMethod", "A", 1), "Main", Id("ScriptParms", "A", 1), "on|5",
                                 Id("ScriptWait", "A", 1), "checked"), 1)
            Assert.Equal("lights.vb", s.Script)
            Assert.Equal("Main", s.mvarMethod)
            Assert.Equal("on|5", s.mvarParams)
            Assert.True(s.script_wait)
            ' Until lights.vb exists under the scripts folder, the action is not configured.
            ' Writing the file is enough to change that.
            Assert.False(s.ActionConfigured)
            IO.File.WriteAllText(IO.Path.Combine(root, "scripts", "lights.vb"), "Sub Main(parm as object)" & vbLf & "End Sub")
            Assert.True(s.ActionConfigured)
            Assert.Contains("Main", s.FormatUI)

            ' A statement posted in ScriptCommand is stored with a leading "&", clears the method,
            ' and counts as configured without any file.
            s.ProcessPostUI(Post(Id("ScriptCommand", "A", 1), "hs.WriteLog(""a"",""b"")"), 1)
            Assert.Equal("&hs.WriteLog(""a"",""b"")", s.Script)
            Assert.Equal("", s.mvarMethod)
            Assert.True(s.ActionConfigured)

            Dim settings As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto}
            ' The round trip keeps the script text and the wait flag.
            Dim back As EvACT_SCRIPT = JsonConvert.DeserializeObject(Of EvACT_SCRIPT)(JsonConvert.SerializeObject(s, settings), settings)
            Assert.Equal(s.Script, back.Script)
            Assert.True(back.script_wait)
        Finally
            Global_Vars2.gExePath = saved
            IO.Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub EventActions_RunCancelRemoveDelayed_NameAnExistingEvent()
        Dim target As EventClass = NewEvent("Porch Light", "Outside")
        Dim self As EventClass = NewEvent("Motion", "Outside")

        Dim r As New EvACT_RUN_EVENT With {.evRef = self.evRef}
        Assert.False(r.ActionConfigured)
        ' Even before anything is posted, BuildUI lists existing events by name, so the target
        ' event appears in the form.
        Assert.Contains("Porch Light", r.BuildUI("_12_G0_A1"))
        ' The post sets the target event, a two-minute delay, the conditions check on, and
        ' run-in-sequence off.
        r.ProcessPostUI(Post(Id("RunEventRef", "A", 1), target.evRef.ToString, Id("RunEventDelay", "A", 1), "00:02:00",
                             Id("RunEventCheckCond", "A", 1), "checked", Id("RunEventInSequence", "A", 1), "unchecked"), 1)
        Assert.Equal(target.evRef, r.run_event_ref)
        Assert.Equal(New TimeSpan(0, 2, 0), r.Delay_Time)
        Assert.True(r.Check_Conditions)
        Assert.False(r.RunInSequence)
        Assert.True(r.ActionConfigured)
        Assert.Contains("Porch Light", r.FormatUI)
        ' Once the target event is removed, the action no longer counts as configured, so
        ' configuration depends on the event still existing.
        Global_Vars2.EventManager.RemoveEvent(target.evRef)
        Assert.False(r.ActionConfigured)

        Dim c As New EvACT_CANCEL_EVENT
        ' An event ref of -2 means cancel any event. Posting a real ref afterwards turns that off
        ' and stores the ref.
        c.ProcessPostUI(Post(Id("CancelEventRef", "A", 0), "-2"), 0)
        Assert.True(c.Cancel_ANY_Event)
        Assert.True(c.ActionConfigured)
        c.ProcessPostUI(Post(Id("CancelEventRef", "A", 0), self.evRef.ToString), 0)
        Assert.False(c.Cancel_ANY_Event)
        Assert.Equal(self.evRef, c.Cancel_evRef)
        Assert.Contains("Motion", c.FormatUI)

        Dim d As New EvACT_REM_DEL_EVENT
        ' The remove-delayed action takes the posted ref and is configured once it names an
        ' existing event.
        d.ProcessPostUI(Post(Id("RemDelEventRef", "A", 0), self.evRef.ToString), 0)
        Assert.Equal(self.evRef, d.evRef_Remove)
        Assert.True(d.ActionConfigured)
    End Sub

    <Fact>
    Public Sub TimerCounterWaitActions_FormPostsAndSummary()
        Dim t As New EvACT_TIMER
        ' TimerAction 1 is RESET_TO_VALUE, and TimerResetTo supplies its 10-minute value.
        t.ProcessPostUI(Post(Id("TimerName", "A", 0), "Garage Door", Id("TimerAction", "A", 0), "1", Id("TimerResetTo", "A", 0), "00:10:00"), 0)
        Assert.Equal(EvACT_TIMER.TIMER_ACTION_TYPE.RESET_TO_VALUE, t.TimerAction)
        Assert.Equal(New TimeSpan(0, 10, 0), t.TimerActionResetTo)
        Assert.True(t.ActionConfigured)
        Assert.Contains("Garage Door", t.FormatUI)

        Dim c As New EvACT_COUNTER
        ' CounterAction 4 is INC_BY_X. The value is parsed as a fraction, 2.5, and the summary
        ' shows "by" and the amount.
        c.ProcessPostUI(Post(Id("CounterName", "A", 0), "Visitors", Id("CounterAction", "A", 0), "4", Id("CounterValue", "A", 0), "2.5"), 0)
        Assert.Equal(EvACT_COUNTER.COUNTER_ACTION_TYPE.INC_BY_X, c.CounterAction)
        Assert.Equal(2.5, c.CounterActionValue)
        Assert.Contains("by", c.FormatUI)
        Assert.Contains("2.5", c.FormatUI)
        ' A counter action with no counter name is not configured, even with an action chosen.
        Dim noName As New EvACT_COUNTER With {.CounterAction = EvACT_COUNTER.COUNTER_ACTION_TYPE.RESET}
        Assert.False(noName.ActionConfigured)

        Dim w As New EvACT_WAIT
        Assert.False(w.ActionConfigured)
        ' An unparseable wait time returns a message. The valid post that follows sets 30 seconds
        ' and makes the action configured.
        Assert.NotEqual("", w.ProcessPostUI(Post(Id("WaitTime", "A", 0), "soon"), 0))
        w.ProcessPostUI(Post(Id("WaitTime", "A", 0), "00:00:30"), 0)
        Assert.Equal(New TimeSpan(0, 0, 30), w.WaitPeriod)
        Assert.True(w.ActionConfigured)
    End Sub

    <Fact>
    Public Sub RemoveDelayedDevice_TakesTheDevicesTheEventsPagePosts()
        Dim a As New EvACT_REM_DEL_DEVICE
        ' Keys from the events page keep their own layout. Only the A3 key matches index 3, so ref
        ' 6 is ignored, and posting ref 5 a second time does not add it twice.
        a.ProcessPostUI("ActionDeviceList_12_A3_xxx1_dvRef5=5", 3)
        a.ProcessPostUI("ActionDeviceList_12_A4_xxx1_dvRef6=6", 3)
        a.ProcessPostUI("ActionDeviceList_12_A3_xxx1_dvRef5=5", 3)
        Assert.Equal({5}, a.selected_devices.ToArray)
        Assert.True(a.ReferencesDevice(5))
        Assert.True(a.ActionConfigured)
        ' Unchecking the device through DevRemove leaves no devices, so the action is no longer
        ' configured.
        a.ProcessPostUI(Post(Id("DevRemove", "A", 3) & "_dvRef5", "checked"), 3)
        Assert.False(a.ReferencesDevice(5))
        Assert.False(a.ActionConfigured)
    End Sub

    <Fact>
    Public Sub EmailAction_AttachmentPickedUnderTheRootIsFound()
        Dim root As String = IO.Path.Combine(IO.Path.GetTempPath(), "sched_mail_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(root, "html"))
        IO.File.WriteAllText(IO.Path.Combine(root, "html", "a.txt"), "report")
        Dim saved As String = Global_Vars2.gExePath
        Try
            ' The attachment path "html/a.txt" is resolved under gExePath. The file written
            ' beforehand is what lets the action count as configured.
            Global_Vars2.gExePath = root
            Dim m As New EvACT_SEND_EMAIL With {.email_to = "bob@example.test", .email_subject = "Report"}
            ' The post goes through the base type's ProcessPostUI.
            CType(m, EvAct_BASE).ProcessPostUI(Post(Id("EmailAttach", "A", 0), "html/a.txt"), 0)
            Assert.True(m.ActionConfigured)
        Finally
            Global_Vars2.gExePath = saved
            IO.Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub Speak_SavedActionWithoutTheFileFlagSpeaksItsText()
        ' The saved JSON has only speak_string. SpeakFile therefore defaults to false, and the
        ' summary shows the text to be spoken.
        Dim a As EvACT_SPEAK = JsonConvert.DeserializeObject(Of EvACT_SPEAK)("{""speak_string"":""Good morning""}")
        Assert.False(a.SpeakFile)
        Assert.Contains("Good morning", CType(a, EvAct_BASE).FormatUI)
    End Sub

    <Fact>
    Public Sub AudioNotificationVideoMailActions_FormPostsAndSummary()
        Dim au As New EvACT_CHANGE_AUDIO
        ' AudioAction 3 is PAUSE. An empty client list means the action applies to all speaker
        ' clients.
        au.ProcessPostUI(Post(Id("AudioAction", "A", 0), "3", Id("AudioClients", "A", 0), ""), 0)
        Assert.Equal(EvACT_CHANGE_AUDIO.CHANGE_AUDIO_EVENT.PAUSE, au.AudioEvent)
        Assert.Contains("all speaker clients", au.FormatUI)
        au.ProcessPostUI(Post(Id("AudioClients", "A", 0), "kitchen:1|den"), 0)
        Assert.True(au.IsSpeakerSelected("kitchen", "1"))
        ' A client named without an instance matches any instance, given here as "*".
        Assert.True(au.IsSpeakerSelected("den", "*"))

        Dim n As New EvACT_NOTIFICATION
        ' A notification action with no title or message is not configured.
        Assert.False(n.ActionConfigured)
        n.ProcessPostUI(Post(Id("NotifyTitle", "A", 0), "Water", Id("NotifyMessage", "A", 0), "Leak in the basement"), 0)
        Assert.Equal("Leak in the basement", n.mvarNotificationMessage)
        Assert.Contains("Water", n.FormatUI)

        Dim v As New EvACT_RECORD_VIDEO
        ' A duration of 0 is rejected with a message, and RecordDurationSeconds stays at 10. The
        ' later post of 30 is accepted and makes the action configured.
        Assert.NotEqual("", v.ProcessPostUI(Post(Id("CameraMac", "A", 0), "00:11:22:33:44:55", Id("RecordDuration", "A", 0), "0"), 0))
        Assert.Equal(10, v.RecordDurationSeconds)
        v.ProcessPostUI(Post(Id("RecordDuration", "A", 0), "30"), 0)
        Assert.Equal(30, v.RecordDurationSeconds)
        Assert.True(v.ActionConfigured)

        Dim m As New EvACT_eMail_COMMAND
        ' An unchecked EmailCmdEnabled turns the command off, and the summary then says
        ' "disabled".
        m.ProcessPostUI(Post(Id("EmailCmdEnabled", "A", 0), "unchecked"), 0)
        Assert.False(m.mvarEnabled)
        Assert.Contains("disabled", m.FormatUI)
    End Sub

End Class
