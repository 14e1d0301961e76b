' Tests of the event and device model: the event store, trigger groups, the date/day and
' device-value rules, device pairs and flags, saving an event as JSON.
Imports HomeSeerAPI
Imports Newtonsoft.Json
Imports Scheduler
Imports Scheduler.Classes

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test reads and writes global state (the event manager, the device list and the
''' virtual-device flag), so parallel runs are turned off for the assembly. Each test gets a fresh
''' instance, so the constructor's reset runs before every test.
''' </summary>
Public Class ModelTests

    ''' <summary>What the database save thread (001 JsonDatabase) acts on.</summary>
    Private Shared ReadOnly SavedByThread As DBDoWhat() = {DBDoWhat.SaveOneItem, DBDoWhat.RemoveOneItem, DBDoWhat.SaveConfig,
        DBDoWhat.SaveAllEvents, DBDoWhat.SaveSingleEvent, DBDoWhat.RemoveSingleEvent, DBDoWhat.AddSingleEvent,
        DBDoWhat.SaveAllEventGroups, DBDoWhat.SaveSingleEventGroup, DBDoWhat.SaveAllCounters, DBDoWhat.SaveSingleCounter,
        DBDoWhat.SaveAllTimers, DBDoWhat.SaveSingleTimer, DBDoWhat.SaveEverything}

    ''' <summary>
    ''' Through the Handles clause, anything this object raises as DoDBConfigItemRaise reaches
    ''' OnDoDBConfigItem. The save-queue test relies on the event manager's save requests arriving
    ''' here.
    ''' </summary>
    Private WithEvents Seam As New SyvoNiaEvents
    ''' <summary>
    ''' Holds the kind of each save request seen during one test, in arrival order. A new list comes
    ''' with each test instance, so requests from other tests never appear.
    ''' </summary>
    Private Queued As New List(Of DBDoWhat)

    ''' <summary>
    ''' Records only the kind of request; the object to save and its reference are ignored, because
    ''' the save-queue test checks only which kinds were requested.
    ''' </summary>
    Private Sub OnDoDBConfigItem(DoWhat As DBDoWhat, SaveThis As Object, ref As Integer) Handles Seam.DoDBConfigItemRaise
        Queued.Add(DoWhat)
    End Sub

    ''' <summary>
    ''' Gives every test an empty event manager and an empty device list, and turns virtual devices
    ''' off. Without this, a counter test that sets the flag to True would leave extra devices for
    ''' later tests.
    ''' </summary>
    Public Sub New()
        Global_Vars2.EventManager = New clsEventManager
        Global_Vars2.gCreateVirtDevicesForCountersTimers = False
        Global_Lists.DeviceListSL.Clear()
    End Sub

    ''' <summary>
    ''' Reuses the named group if the manager already has one, otherwise creates and registers it.
    ''' The event is only tied to the group's Ref and is not added to the manager, so callers decide
    ''' whether to add it.
    ''' </summary>
    Private Shared Function NewEvent(Name As String, Group As String) As EventClass
        Dim g As EventGroup = Global_Vars2.EventManager.GetEvGroup(Group)
        If g Is Nothing Then
            g = New EventGroup With {.Group = Group}
            Global_Vars2.EventManager.AddGroup(g)
        End If
        Dim ev As New EventClass With {.Name = Name}
        ev.SetEvGroup = g.Ref
        Return ev
    End Function

    <Fact>
    Public Sub EventStore_AddFindRenameRemove()
        Dim em As clsEventManager = Global_Vars2.EventManager
        Dim a As EventClass = NewEvent("Porch On", "Lights")
        Dim b As EventClass = NewEvent("Porch On", "Lights")
        Assert.True(em.AddEvent(a))
        Assert.True(em.AddEvent(b))
        ' A second event with the same name in the same group is expected to be renamed with a " -
        ' 1" suffix and to get its own evRef.
        Assert.Equal("Porch On - 1", b.Name)
        Assert.NotEqual(a.evRef, b.evRef)

        ' Name lookups are expected to ignore case, and the same holds for the group argument. The
        ' combined form "group name" with a space also finds the event.
        Assert.Same(a, em.GetEvent("porch on"))
        Assert.Same(a, em.GetEvent("Porch On", "lights"))
        Assert.Same(a, em.GetEvent("Lights Porch On"))
        Assert.Same(b, em.GetEvent(b.evRef))
        Assert.Equal(2, em.GetEvents("Lights", "All Types").Count)

        ' RenameGroup works by the group's Ref. The event still points at the same group object,
        ' so the new name shows through it and the group-qualified lookup follows.
        em.RenameGroup(a.EvGroup.Ref, "Outside")
        Assert.Equal("Outside", a.EvGroup.Group)
        Assert.Same(a, em.GetEvent("Porch On", "Outside"))

        ' RenameName takes the old name as well, so the manager can move the event to its new name
        ' entry.
        em.RenameName(b.evRef, b.Name, "Porch Off")
        Assert.Same(b, em.GetEvent("porch off"))

        Assert.True(em.RemoveEvent(a.evRef))
        Assert.Null(em.GetEvent(a.evRef))
        ' Once a is removed, its name no longer resolves, even though b was first added under a
        ' name built from it.
        Assert.Null(em.GetEvent("Porch On"))
        Assert.Equal(1, em.Count)
    End Sub

    <Fact>
    Public Sub EventStore_NameWithSpacesLeavesTheNameIndexOnRenameAndRemove()
        Dim em As clsEventManager = Global_Vars2.EventManager
        ' Leading and trailing spaces in names. Lookups use the trimmed form, and rename and
        ' remove must still drop the old entry: after the rename, "Deck" is gone and "Patio" finds
        ' b.
        Dim a As EventClass = NewEvent(" Porch On ", "Lights")
        Dim b As EventClass = NewEvent("Deck ", "Lights")
        em.AddEvent(a)
        em.AddEvent(b)
        em.RenameName(b.evRef, b.Name, "Patio ")
        Assert.Null(em.GetEvent("Deck"))
        Assert.Same(b, em.GetEvent("Patio"))
        em.RemoveEvent(a.evRef)
        Assert.Null(em.GetEvent("Porch On"))
    End Sub

    <Fact>
    Public Sub EventStore_TimerAndCounterChecksForAMissingDeviceAreFalse()
        Dim em As clsEventManager = Global_Vars2.EventManager
        ' No timer or counter by these names is registered, and device 99 does not exist, so every
        ' trigger and action check is expected to return False.
        Assert.False(em.CheckTriggerForDevice(New EvTrig_TIMER With {.TimerName = "Laundry"}, 99))
        Assert.False(em.CheckTriggerForDevice(New EvTrig_COUNTER With {.CounterName = "Visitors"}, 99))
        Assert.False(em.CheckActionForDevice(New EvACT_TIMER With {.TimerName = "Laundry"}, 99))
        Assert.False(em.CheckActionForDevice(New EvACT_COUNTER With {.CounterName = "Visitors"}, 99))
    End Sub

    <Fact>
    Public Sub EventStore_EventWithoutGroupGoesToUngrouped()
        ' An event added with no group set is expected to be placed in the group named
        ' "Ungrouped", the very object the manager returns for that name.
        Dim ev As New EventClass With {.Name = "Lonely"}
        Global_Vars2.EventManager.AddEvent(ev)
        Assert.Equal("Ungrouped", ev.EvGroup.Group)
        Assert.Same(Global_Vars2.EventManager.GetEvGroup("Ungrouped"), ev.EvGroup)
    End Sub

    <Fact>
    Public Sub EventStore_SavesQueuedReachTheSaveThread()
        Dim ev As EventClass = NewEvent("Saved", "G")
        Global_Vars2.EventManager.AddEvent(ev)
        Global_Vars2.EventManager.RemoveEvent(ev.evRef)
        Global_Vars2.EventManager.AddCounter(New clsCOUNTER("c1"))
        Global_Vars2.EventManager.CounterRemove("c1")
        ' Whichever calls raise them, every queued kind must be one that the save thread handles,
        ' so no request the thread ignores can be queued.
        Assert.Contains(DBDoWhat.SaveAllEvents, Queued)
        Assert.Contains(DBDoWhat.RemoveSingleEvent, Queued)
        Assert.NotEmpty(Queued)
        Assert.All(Queued, Sub(q) Assert.Contains(q, SavedByThread))
    End Sub

    <Fact>
    Public Sub CountersAndTimers()
        Dim em As clsEventManager = Global_Vars2.EventManager
        Assert.True(em.AddCounter(New clsCOUNTER("Visitors")))
        ' The duplicate is refused because counter names are compared ignoring case and trailing
        ' spaces; CounterGet("VISITORS") relies on the same rule.
        Assert.False(em.AddCounter(New clsCOUNTER("visitors ")))
        Dim c As clsCOUNTER = em.CounterGet("VISITORS")
        c.Increment()
        c.Increment(2)
        c.Decrement()
        ' Starting from 0: plus 1, plus 2, minus 1 gives 2.
        Assert.Equal(2.0, em.CounterGet("Visitors").Value)
        Assert.True(c.New_Value_Set)
        c.Clear_New_Value_Set()
        ' After the flag is cleared, Reset(2) leaves it unset while ResetAlways sets it again and
        ' zeroes the value, so the two reset calls are expected to differ in how they treat the
        ' flag.
        c.Reset(2)
        Assert.False(c.New_Value_Set)
        c.ResetAlways()
        Assert.True(c.New_Value_Set)
        Assert.Equal(0.0, c.Value)

        Dim t0 As New Date(2026, 1, 1, 12, 0, 0)
        Dim t As New clsTIMER("Laundry")
        Assert.True(em.AddTimer(t))
        ' Traced through clsTIMER: a run from 12:00 to 12:05 leaves Elapsed 5 min. Resuming at
        ' 12:10 and reading at 12:12 gives 5 + 2 = 7 min.
        t.T_Start_Restart(t0)
        t.T_Stop(t0.AddMinutes(5))
        t.T_Resume(t0.AddMinutes(10))
        Assert.Equal(TimeSpan.FromMinutes(7), em.TimerGet("laundry").T_Elapsed(t0.AddMinutes(12)))
        ' T_ResetTo sets Elapsed to 1 min and StartTime to 12:12 but leaves Running True. At 12:13
        ' the value is 1 + 1 = 2 min.
        t.T_ResetTo(TimeSpan.FromMinutes(1), t0.AddMinutes(12))
        Assert.Equal(TimeSpan.FromMinutes(2), t.Value(t0.AddMinutes(13)))

        Assert.True(em.CounterRemove("visitors"))
        Assert.Null(em.CounterGet("Visitors"))
    End Sub

    <Fact>
    Public Sub CounterGetsAVirtualDeviceShowingItsValue()
        ' With the flag on, adding a counter is expected to create a virtual device. Its
        ' DeviceRef, extra data, value, status text and graphic all come from the counter.
        Global_Vars2.gCreateVirtDevicesForCountersTimers = True
        Dim c As New clsCOUNTER("Doorbell") With {.Value = 3}
        Global_Vars2.EventManager.AddCounter(c)
        Dim dv As DeviceClass = Global_Utils.GetDeviceByRef(c.DeviceRef)
        Assert.NotNull(dv)
        Assert.Equal("Doorbell", dv.HSPlugExtraData.GetNamed("countername"))
        Assert.Equal(3.0, dv.HSdevValue)
        Assert.Equal("3", dv.VSPairs.GetString(3, "", Nothing))
        Assert.Equal("/images/HomeSeer/status/counters.png", dv.VGPairs.GetGraphic(3))
        ' a second counter does not duplicate the first one's device
        Global_Vars2.EventManager.AddCounter(New clsCOUNTER("Other"))
        ' Each counter gets its own device, so two counters give exactly two devices in the
        ' cleared list.
        Assert.Equal(2, Global_Lists.DeviceListSL.Count)
    End Sub

    <Fact>
    Public Sub Triggers_OrGroupsOfMainTriggerAndConditions()
        Dim tr As New clsTriggersInEvent(1)
        Dim main0 As New EvTrig_DEVICE_VALUE With {.TriggerGroupID = 0}
        Dim cond0 As New EvTrig_DATE_DAY With {.TriggerGroupID = 0}
        Dim main1 As New EvTrig_DEVICE_VALUE With {.TriggerGroupID = 1}
        ' Traced through Add: cond0 enters an empty group 0, so it is appended and is not marked
        ' as a condition. main0, added with Index 0, is then inserted before it and becomes the
        ' group's main trigger.
        tr.Add(cond0)
        tr.Add(main0, 0)
        tr.Add(main1)
        Assert.Same(main0, tr.GetOne(0, 0))
        Assert.Same(cond0, tr.GetOne(1, 0))
        Assert.Equal({main0, main1}, tr.GetAllMains)
        Assert.Equal({cond0}, tr.GetAllButMain(0))
        ' GroupCount is the highest group id plus one (1 + 1 = 2). Groups 0 and 1 are in use, so
        ' the next empty group is 2.
        Assert.Equal(2, tr.GroupCount)
        Assert.Equal(2, tr.GetNextEmptyGroup)
        Assert.Equal(2, tr.GetAllOf(TRIGGER_TYPE.TYPE_VALUE_CHANGE).Count)

        tr.RemoveAt(0, 0)
        ' Removing the main trigger leaves cond0 first in group 0, so it now holds the main
        ' position by order.
        Assert.Same(cond0, tr.GetOne(0, 0))
        tr.RemoveAt(0, 0)
        Assert.Equal(0, tr.CountInGroup(0))
        Assert.Equal(0, tr.GetNextEmptyGroup)
        ' Group 0 is now empty and is the next empty group, yet GroupCount stays 2 because it
        ' counts from the highest id, which main1 keeps at 1.
        Assert.Equal(2, tr.GroupCount)
    End Sub

    <Fact>
    Public Sub Actions_KeptInOrderWithTheirConditions()
        Dim grp As New clsActionsInEvent(0)
        Dim a1 As New EvACT_LAUNCH, a2 As New EvACT_LAUNCH, a3 As New EvACT_LAUNCH
        grp.Add(a1)
        grp.Add(a2)
        a3.Action_Order = 1
        grp.Add(a3)
        ' a3, given Action_Order 1 before being added, is expected first. GetOne counts actions
        ' from 1, so GetOne(2) is a1, while conditions are counted from 0.
        Assert.Equal({a3, a1, a2}, grp.GetAll)
        Assert.Same(a1, grp.GetOne(2))
        grp.Remove(2)
        grp.RenumberActions(-1)
        ' After a1 is removed, renumbering leaves orders 1 and 2 with no gap.
        Assert.Equal({1, 2}, grp.GetAll.Select(Function(a) a.Action_Order).ToArray)
        Dim c As New EvTrig_DATE_DAY
        grp.AddCondition(c, -1)
        Assert.Same(c, grp.GetOneCondition(0))
        grp.RemoveConditionAt(0)
        Assert.Empty(grp.GetAllConditions)
    End Sub

    <Fact>
    Public Sub DateDay_DaysOfWeekAndNthWeekdayOfMonth()
        Dim t As New EvTrig_DATE_DAY
        t.TriggerSubType = EvTrig_DATE_DAY.enumDATE_Subtrigger.DOW
        t.mvarHSDOW = EvTrig_DATE_DAY.HSDAY.Weekends
        Assert.True(t.TriggerTrue(New Date(2026, 3, 14)))   ' Saturday
        Assert.False(t.TriggerTrue(New Date(2026, 3, 16)))  ' Monday

        t.TriggerSubType = EvTrig_DATE_DAY.enumDATE_Subtrigger.SPECIFIC_DAY
        t.mvarHSDOW = EvTrig_DATE_DAY.HSDAY.Tuesday
        t.mvarDayType = enumDAY_IS_TYPE.SECOND
        t.mvarHSMonth = EvTrig_DATE_DAY.enumHSMonth.Any_Month
        Dim first As New Date(Today.Year, Today.Month, 1)
        ' Days from the 1st to the first Tuesday, plus 7. If the 1st is a Thursday, (2 - 4 + 7)
        ' Mod 7 = 5, so the first Tuesday is the 6th and the second the 13th.
        Dim secondTue As Date = first.AddDays((CInt(DayOfWeek.Tuesday) - CInt(first.DayOfWeek) + 7) Mod 7 + 7)
        Assert.True(t.TriggerTrue(secondTue))
        Assert.False(t.TriggerTrue(secondTue.AddDays(7)))
        t.mvarDayType = enumDAY_IS_TYPE.LAST
        Dim lastTue As Date = first.AddMonths(1).AddDays(-1)
        ' Walks back from the month's last day to its last Tuesday.
        Do While lastTue.DayOfWeek <> DayOfWeek.Tuesday : lastTue = lastTue.AddDays(-1) : Loop
        Assert.True(t.TriggerTrue(lastTue))
    End Sub

    <Fact>
    Public Sub DateDay_NthWeekdayOrWeekendDayCountsOnlyThoseDays_UnsetDayNeverHolds()
        Dim t As New EvTrig_DATE_DAY
        t.TriggerSubType = EvTrig_DATE_DAY.enumDATE_Subtrigger.SPECIFIC_DAY
        For m As Integer = 1 To 12
            ' The month enum is cast from m - 1, so January is 0 and the loop covers every month
            ' of the current year.
            t.mvarHSMonth = CType(m - 1, EvTrig_DATE_DAY.enumHSMonth)
            Dim days As New List(Of Date)
            For d As Integer = 1 To Date.DaysInMonth(Today.Year, m)
                days.Add(New Date(Today.Year, m, d))
            Next
            Dim weekend = days.Where(Function(x) x.DayOfWeek = DayOfWeek.Saturday Or x.DayOfWeek = DayOfWeek.Sunday).ToList
            Dim weekdays = days.Except(weekend).ToList
            t.mvarDayType = enumDAY_IS_TYPE.FOURTH
            t.mvarHSDOW = EvTrig_DATE_DAY.HSDAY.Weekdays
            ' weekdays(3) is the fourth weekday of the month. Every month has at least 20 weekdays
            ' and 8 weekend days, so weekdays(4) and weekend(4), the fifth weekend day, always
            ' exist.
            Assert.True(t.TriggerTrue(weekdays(3)), weekdays(3).ToString("D"))
            t.mvarDayType = enumDAY_IS_TYPE.FIFTH
            t.mvarHSDOW = EvTrig_DATE_DAY.HSDAY.Weekends
            Assert.True(t.TriggerTrue(weekend(4)), weekend(4).ToString("D"))
            ' the (Select Day) entry
            t.mvarHSDOW = -1
            Assert.False(t.TriggerConfigured)
            Assert.False(t.TriggerTrue(weekdays(4)))
        Next
    End Sub

    <Fact>
    Public Sub DateDay_DatesAndEvenOdd()
        Dim t As New EvTrig_DATE_DAY
        t.TriggerSubType = EvTrig_DATE_DAY.enumDATE_Subtrigger.DATE_IS
        t.AddDateToList(New Date(2026, 7, 4))
        ' DATE_IS is expected to match the listed date at any time of day, so the 18:30 time is
        ' ignored.
        Assert.True(t.TriggerTrue(New Date(2026, 7, 4, 18, 30, 0)))
        Assert.False(t.TriggerTrue(New Date(2026, 7, 5)))
        t.TriggerSubType = EvTrig_DATE_DAY.enumDATE_Subtrigger.DATE_BEFORE
        ' DATE_BEFORE is strict: the day before the listed date holds and the date itself does
        ' not.
        Assert.True(t.TriggerTrue(New Date(2026, 7, 3)))
        Assert.False(t.TriggerTrue(New Date(2026, 7, 4)))

        t.TriggerSubType = EvTrig_DATE_DAY.enumDATE_Subtrigger.MONTH_EVEN
        Assert.True(t.TriggerTrue(New Date(2026, 5, 12)))
        Assert.False(t.TriggerTrue(New Date(2026, 5, 13)))
        t.TriggerSubType = EvTrig_DATE_DAY.enumDATE_Subtrigger.YEAR_ODD
        ' YEAR_ODD uses the day of the year: 31 days of January plus 1 gives 32 (even), and the
        ' next day is 33 (odd).
        Assert.False(t.TriggerTrue(New Date(2026, 2, 1)))   ' day 32 of the year
        Assert.True(t.TriggerTrue(New Date(2026, 2, 2)))
    End Sub

    <Fact>
    Public Sub DeviceValue_ChangesAndComparisons()
        Dim dv As New DeviceClass With {.HSRef = 42, .HSdevValue = 50}
        Global_Utils.DV_Request(DeviceList_Request.Add_Device, dv)

        Dim t As New EvTrig_DEVICE_VALUE With {.ev_trig_dvRef = 42}
        t.TriggerSubType = TriggerAction.DEVICE_VALUE_JUST_CHANGED
        ' Device 42 is registered with value 50. A change from 10 to 50 holds, an unchanged 50
        ' does not, and ref 7 never matches this trigger.
        Assert.True(t.TriggerTrue(42, 10, 50, False, False, Now))
        Assert.False(t.TriggerTrue(42, 50, 50, False, False, Now))
        Assert.False(t.TriggerTrue(7, 10, 50, False, False, Now))

        t.TriggerSubType = TriggerAction.DEVICE_CHANGES_VAL_TZ
        t.ValStart = 50
        ' With ValStart 50, only a change that lands on 50 holds; staying at 50 or landing on 40
        ' does not.
        Assert.True(t.TriggerTrue(42, 10, 50, False, False, Now))
        Assert.False(t.TriggerTrue(42, 50, 50, False, False, Now))
        Assert.False(t.TriggerTrue(42, 10, 40, False, False, Now))

        ' a new sub-trigger clears the value that was set
        t.TriggerSubType = TriggerAction.DEVICE_IS_GREATER_VAL_2
        Assert.False(t.TriggerTrue(42, 10, 51, False, False, Now))
        t.ValStart = 50
        ' 51 is greater than 50 and holds; 50 itself does not.
        Assert.True(t.TriggerTrue(42, 10, 51, False, False, Now))
        Assert.False(t.TriggerTrue(42, 10, 50, False, False, Now))

        t.TriggerSubType = TriggerAction.DEVICE_HAS_BEEN_FOR_1
        t.dev_value_time = TimeSpan.FromMinutes(5)
        t.ValStart = 50
        dv.HSLast_Change = New Date(2026, 1, 1, 8, 0, 0)
        ' The last change was at 8:00. At 8:06 the value has held 6 min, which is at least 5, so
        ' the trigger holds; at 8:04 only 4 min have passed.
        Assert.True(t.TriggerTrue(42, 50, 50, False, False, New Date(2026, 1, 1, 8, 6, 0)))
        Assert.False(t.TriggerTrue(42, 50, 50, False, False, New Date(2026, 1, 1, 8, 4, 0)))
    End Sub

    <Fact>
    Public Sub DeviceClass_PairsAndFlags()
        Dim dv As New DeviceClass With {.HSScaleText = "°C"}
        Dim off As New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Value = 0, .Status = "Off"}
        Dim range As New VSVGPairs.VSPair(ePairStatusControl.Status) With {.PairType = VSVGPairs.VSVGPairType.Range, .RangeStart = 1, .RangeEnd = 100,
            .IncludeValues = True, .RangeStatusSuffix = " @S@", .HasScale = True}
        dv.VSPairs.SetValue(off)
        dv.VSPairs.SetValue(range)
        ' Same pair type, value and role as "Off", so SetValue replaces it and the count stays 2.
        dv.VSPairs.SetValue(New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Value = 0, .Status = "Closed"})
        Assert.Equal(2, dv.VSPairs.Count)
        Assert.Equal("Closed", dv.VSPairs.GetString(0, dv.HSScaleText, Nothing))
        ' The range pair's suffix " @S@" is expected to take the scale text, giving "21 °C".
        ' Control lookups skip it because it is status-only.
        Assert.Equal("21 °C", dv.VSPairs.GetString(21, dv.HSScaleText, Nothing))
        Assert.Equal("", dv.VSPairs.GetStringControl(21, dv.HSScaleText, Nothing))
        Assert.Equal(1, dv.VSPairs.CountControl)
        ' The range pair starts at 1, and the test expects it to be removed here, leaving the Both
        ' pair as the only status pair.
        dv.VSPairs.ClearStatusOnlyValue(1)
        Assert.Equal(1, dv.VSPairs.CountStatus)

        dv.dvMISC_Set(Enums.dvMISC.HIDDEN)
        ' Flags set through dvMISC_Set and through MISC_Set with Nothing land in the same set.
        ' Clearing HIDDEN leaves NO_LOG in place.
        dv.MISC_Set(Nothing, Enums.dvMISC.NO_LOG)
        Assert.True(dv.MISC_Check(Nothing, Enums.dvMISC.HIDDEN))
        dv.dvMISC_Clear(Enums.dvMISC.HIDDEN)
        Assert.False(dv.dvMISC_Check(Enums.dvMISC.HIDDEN))
        Assert.True(dv.dvMISC_Check(Enums.dvMISC.NO_LOG))
    End Sub

    <Fact>
    Public Sub ReceivedMail_RegexSubjectAndPlainSender()
        Dim t As New EvTrig_EMAIL With {.EmailFrom = "alarm@example.org", .EmailSubject = "^Zone \d+ open$", .EmailSubject_RegEx = True}
        Assert.True(t.TriggerConfigured)
        ' The sender match is expected to ignore case, while the subject must match the regex in
        ' full.
        Assert.True(t.TriggerTrue(New eMailEntry With {.mFrom = "Alarm@Example.org", .mSubject = "Zone 3 open"}, Now))
        Assert.False(t.TriggerTrue(New eMailEntry With {.mFrom = "alarm@example.org", .mSubject = "Zone 3 closed"}, Now))
        Assert.False(t.TriggerTrue(New eMailEntry With {.mFrom = "other@example.org", .mSubject = "Zone 3 open"}, Now))
        t.EmailSubject = "(unclosed"
        ' A pattern that cannot compile is expected to make the trigger unconfigured.
        Assert.False(t.TriggerConfigured)
    End Sub

    <Fact>
    Public Sub DeviceClass_SavedAsJsonKeepsPairsAndExtraData()
        Dim dv As New DeviceClass With {.HSRef = 5, .HSName = "Porch", .HSdevValue = 100}
        dv.VSPairs.SetValue(New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Value = 100, .Status = "On"})
        dv.VGPairs.SetValue(New VSVGPairs.VGPair With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Set_Value = 100, .Graphic = "on.png"})
        dv.HSPlugExtraData.AddNamed("timername", "Laundry")
        dv.HSAssociatedDevice_Add(6)
        dv.dvMISC_Set(Enums.dvMISC.HIDDEN)
        Dim settings As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto}
        ' The same TypeNameHandling.Auto settings are used for both writing and reading, so
        ' polymorphic members come back as their own types.
        Dim back As DeviceClass = JsonConvert.DeserializeObject(Of DeviceClass)(JsonConvert.SerializeObject(dv, settings), settings)
        Assert.Equal("On", back.VSPairs.GetString(back.HSdevValue, "", Nothing))
        Assert.Equal("on.png", back.VGPairs.GetGraphic(100))
        ' Extra data saved as "timername" is found as "TimerName", so named keys are expected to
        ' ignore case after the round trip.
        Assert.Equal("Laundry", back.HSPlugExtraData.GetNamed("TimerName"))
        Assert.Equal({6}, back.AssociatedDevices(Nothing))
        Assert.True(back.dvMISC_Check(Enums.dvMISC.HIDDEN))
    End Sub

    <Fact>
    Public Sub DeviceClass_ChildFindsItsParent()
        Dim parent As New DeviceClass With {.HSRef = 1, .HSName = "Thermostat", .HSLocation = "Hall", .HSRelationshipRaw = Enums.eRelationship.Parent_Root}
        Dim child As New DeviceClass With {.HSRef = 2, .HSName = "Setpoint", .HSLocation = "Hall", .HSRelationshipRaw = Enums.eRelationship.Child}
        parent.HSAssociatedDevice_Add(2)
        child.HSAssociatedDevice_Add(1)
        Global_Utils.DV_Request(DeviceList_Request.Add_Device, parent)
        Global_Utils.DV_Request(DeviceList_Request.Add_Device, child)
        ' The child reaches its parent through the device list by its associated ref. A
        ' Parent_Root device has no parent.
        Assert.Same(parent, child.HSGetParent)
        Assert.Null(parent.HSGetParent)
        ' With the first flag True, the name joins location, parent name and child name.
        Assert.Equal("Hall Thermostat Setpoint", Global_Utils.DeviceName(child, True, False, False))
        Dim roots As clsDeviceEnumeration = Global_Utils.DV_Request(DeviceList_Request.root_devices_for_main_page, "")
        ' Only the root device is listed for the main page, so the enumeration ends after one
        ' item.
        Assert.Same(parent, roots.GetNext)
        Assert.True(roots.Finished)
    End Sub

    <Fact>
    Public Sub Json_EventWithTriggersAndActionsRoundTrips()
        Dim ev As EventClass = NewEvent("Night", "Lights")
        Global_Vars2.EventManager.AddEvent(ev)
        Dim dd As New EvTrig_DATE_DAY With {.TriggerGroupID = 0}
        dd.TriggerSubType = EvTrig_DATE_DAY.enumDATE_Subtrigger.DOW
        dd.mvarHSDOW = EvTrig_DATE_DAY.HSDAY.Weekdays
        Dim dvt As New EvTrig_DEVICE_VALUE With {.ev_trig_dvRef = 42, .TriggerGroupID = 1}
        dvt.TriggerSubType = TriggerAction.DEVICE_CHANGES_VAL_TZ
        dvt.ValStart = 100
        ' The group 1 trigger is added before the group 0 trigger, so lookup by group, not
        ' insertion order, must find each of them after reading back.
        ev.Triggers.Add(dvt)
        ev.Triggers.Add(dd)
        Dim launch As New EvACT_LAUNCH
        ev.ConditionalActions(0).Add(launch)
        ev.ConditionalActions(0).AddCondition(New EvTrig_DATE_DAY, -1)
        ev.Retrigger_Delay = 30
        ev.Misc_Set(evMISC.NoLog)

        Dim settings As New JsonSerializerSettings With {.TypeNameHandling = TypeNameHandling.Auto}
        Dim json As String = JsonConvert.SerializeObject(ev, settings)
        Dim back As EventClass = JsonConvert.DeserializeObject(Of EventClass)(json, settings)

        Assert.Equal("Night", back.Name)
        ' The read-back event resolves its group to the same registered object rather than to a
        ' copy.
        Assert.Same(ev.EvGroup, back.EvGroup)
        ' The flag is set as NoLog and checked as DoNotLog; the test expects both names to read
        ' the same flag.
        Assert.True(back.MiscCheck(evMISC.DoNotLog))
        Assert.Equal(30, back.Retrigger_Delay)
        Dim t1 As EvTrig_DEVICE_VALUE = Assert.IsType(Of EvTrig_DEVICE_VALUE)(back.Triggers.GetOne(0, 1))
        Assert.Equal(42, t1.ev_trig_dvRef)
        Assert.Equal(100.0, t1.ValStart)
        Dim t0 As EvTrig_DATE_DAY = Assert.IsType(Of EvTrig_DATE_DAY)(back.Triggers.GetOne(0, 0))
        ' The Monday passed is a weekday, so the restored day-of-week trigger holds.
        Assert.True(t0.TriggerTrue(New Date(2026, 3, 16)))
        Assert.Single(back.ConditionalActions)
        Assert.IsType(Of EvACT_LAUNCH)(back.ConditionalActions(0).GetOne(1))
        Assert.IsType(Of EvTrig_DATE_DAY)(back.ConditionalActions(0).GetOneCondition(0))
    End Sub

    <Fact>
    Public Sub DeviceRemoval_TakesFeatureFromListAndParent()
        Dim root As New DeviceClass With {.HSRef = 10, .HSRelationshipRaw = Enums.eRelationship.Parent_Root}
        Dim feat As New DeviceClass With {.HSRef = 11, .HSRelationshipRaw = Enums.eRelationship.Child}
        root.HSAssociatedDevice_Add(11)
        feat.HSAssociatedDevice_Add(10)
        Global_Utils.DV_Request(DeviceList_Request.Add_Device, root)
        Global_Utils.DV_Request(DeviceList_Request.Add_Device, feat)

        ' Removing the feature must take it out of the list and out of the root's associations. A
        ' second removal finds nothing and returns False.
        Assert.True(Global_Utils.RemoveDeviceFromHomeSeer(feat))
        Assert.Null(Global_Utils.GetDeviceByRef(11))
        Assert.Equal(0, root.HSAssociatedDevices_Count)
        Assert.False(Global_Utils.RemoveDeviceFromHomeSeer(feat))
    End Sub

    <Fact>
    Public Sub ActionGroups_AddMoveRemoveKeepOrder()
        Dim ev As New EventClass
        ev.ConditionalActions(0).Add(New EvACT_LAUNCH)
        ev.AddConditionalActionGroup(1)
        ' Moving group 1 with True swaps it with group 0: the empty group becomes first, the
        ' launch group becomes second, and its GroupActionIndex follows.
        ev.MoveConditionalActionGroup(1, True)
        Assert.Equal(0, ev.ConditionalActions(0).Count)
        Assert.Equal(1, ev.ConditionalActions(1).Count)
        Assert.Equal(1, ev.ConditionalActions(1).GroupActionIndex)
        ' Group 0 is already first, so this move is expected to change nothing.
        ev.MoveConditionalActionGroup(0, True)
        Assert.Equal(0, ev.ConditionalActions(0).Count)

        ev.RemoveConditionalActionGroup(0)
        ' Removing the empty first group renumbers the remaining group to index 0.
        Assert.Equal(0, ev.ConditionalActions(0).GroupActionIndex)
        Assert.Equal(1, ev.ConditionalActions(0).Count)
        ev.RemoveConditionalActionGroup(0)
        ' Removing the last group still leaves one empty group, so an event always has at least
        ' one action group.
        Assert.Equal(0, Assert.Single(ev.ConditionalActions).Count)
    End Sub

    <Fact>
    Public Sub DeviceActionByLabel_GetsTheControlValue()
        Dim dv As New DeviceClass With {.HSRef = 20}
        dv.VSPairs.SetValue(New VSVGPairs.VSPair(ePairStatusControl.Both) With {.PairType = VSVGPairs.VSVGPairType.SingleValue, .Value = 100, .Status = "On"})
        Global_Utils.DV_Request(DeviceList_Request.Add_Device, dv)
        Dim act As New EvACT_DEVICE
        Dim d As New EvACT_DEVICE.clsDevAction With {.dvRef = 20, .ControlLabel = "on ", .LegacyCheck = 0}
        act.DVAdd(d)
        Dim ev As New EventClass
        ev.ConditionalActions(0).Add(act)

        ' The label "on " is expected to match the pair "On" ignoring case and the trailing space,
        ' which gives the control value 100. LegacyCheck is pinned to -5 afterwards.
        ev.PopulateDeviceActionControlValue()
        Assert.Equal(100.0, d.ControlValue)
        Assert.Equal(-5, d.LegacyCheck)
    End Sub

End Class
