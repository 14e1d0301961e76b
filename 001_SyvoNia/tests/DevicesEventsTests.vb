Imports System.IO
Imports System.Threading
Imports Scheduler
Imports Scheduler.Classes
Imports Xunit

' Devices, events, timers and counters through the server's own paths: trigger reports queued as the
' scheduler, the device commit and the pages queue them, evaluated by the trigger evaluator thread,
' the events' actions run by the engine and device controls by the device executive.

''' <summary>
''' One engine for the class: an install root, the event store, the trigger evaluator and the device executive.
''' </summary>
Public Class EngineFixture
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own temp folder named with a fresh GUID, so runs do not share files.
    ''' The constructor makes it the global exe path and Dispose deletes it.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "engine" & Guid.NewGuid.ToString("N"))
    ' the server object the start makes: it handles what the model (002) raises up to the server
    Public ReadOnly Server As New SyvoNia.SC_Main

    ''' <summary>
    ''' The install folders are created and gExePath is pointed at them before any engine object or
    ''' thread below is made.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "Config"))
        Directory.CreateDirectory(Path.Combine(Root, "Logs"))
        Directory.CreateDirectory(Path.Combine(Root, "html"))
        Global_Vars2.gExePath = Root
        ' Each global object is created only when it is still Nothing. A second fixture in the
        ' same process therefore reuses the existing event manager, resource texts, database and
        ' speech object rather than replacing them.
        If Global_Vars2.EventManager Is Nothing Then Global_Vars2.EventManager = New clsEventManager
        ' The tests need the engine in its running state, with start-up over and event processing
        ' on, before the event threads start.
        Global_Vars2.gStartingUp = False
        SyvoNia.Global_Vars.gEnableEventProcessing = True
        ' what the start makes before the pages run: the resource texts, the database and the speech object
        If SyvoNia.Global_Vars2.RM Is Nothing Then SyvoNia.Global_Vars2.RM = New SyvoNia.HSResCode(Globalization.CultureInfo.CurrentUICulture)
        If SyvoNia.Global_Vars2.HSDB Is Nothing Then SyvoNia.Global_Vars2.HSDB = New SyvoNia.JsonDatabase
        If SyvoNia.Global_Vars2.gSpeech Is Nothing Then SyvoNia.Global_Vars2.gSpeech = New SyvoNia.clsSpeech
        ' StartEventThreads is called on every construction, while the executive thread is only
        ' initialised when its queue is still Nothing.
        SyvoNia.Trigger.StartEventThreads()
        If SyvoNia.Exec.ExecQ Is Nothing Then SyvoNia.Exec.InitExecThread()
    End Sub

    ''' <summary>
    ''' Deleting the temp root is best effort. Any exception, for instance from a file still held
    ''' open, is swallowed so that teardown does not fail the test class.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' IClassFixture makes xUnit create one EngineFixture for all tests in this class and dispose it
''' after the last one. The tests therefore share the global event manager, device list and threads,
''' and they stay apart by giving each counter, event and device a unique name or ref.
''' </summary>
Public Class DevicesEventsTests
    Implements IClassFixture(Of EngineFixture)

    ''' <summary>
    ''' The scheduler application object that the tests call through, as a plugin would, to enable,
    ''' trigger and build events and to read controls.
    ''' </summary>
    Private ReadOnly Hs As New Scheduler.hsapplication

    ''' <summary>
    ''' Every test event goes into the shared "Tests" group, which is created and added only on the
    ''' first call that finds it missing. The GUID suffix keeps event names unique across tests. The
    ''' event is registered with the manager before it is returned, so the caller can add triggers
    ''' that carry its evRef afterwards.
    ''' </summary>
    Private Shared Function NewEvent(Name As String) As EventClass
        Dim em As clsEventManager = Global_Vars2.EventManager
        Dim g As EventGroup = em.GetEvGroup("Tests")
        If g Is Nothing Then
            g = New EventGroup With {.Group = "Tests"}
            em.AddGroup(g)
        End If
        Dim ev As New EventClass With {.Name = Name & Guid.NewGuid.ToString("N")}
        ev.SetEvGroup = g.Ref
        em.AddEvent(ev, False)
        Return ev
    End Function

    ''' <summary>
    ''' The counter is named "c" plus a GUID and registered with the event manager, so actions and
    ''' triggers can find it by CounterName. The tests assert its value starts at 0.
    ''' </summary>
    Private Shared Function NewCounter() As clsCOUNTER
        Dim c As New clsCOUNTER("c" & Guid.NewGuid.ToString("N"))
        Global_Vars2.EventManager.AddCounter(c)
        Return c
    End Function

    ''' <summary>A counter action as the event page makes one: the event ref is left to the engine.</summary>
    Private Shared Function CountUp(c As clsCOUNTER) As EvACT_COUNTER
        ' The action refers to its counter only by CounterName, so the counter must already be
        ' registered with the manager, which NewCounter does.
        Return New EvACT_COUNTER With {.CounterName = c.CounterName, .CounterAction = EvACT_COUNTER.COUNTER_ACTION_TYPE.INCREMENT}
    End Function

    ''' <summary>
    ''' Each value becomes a single-value status and control pair whose status text is "V" plus the
    ''' value. For example, values 0, 50 and 100 give pairs V0, V50 and V100, and the API test finds
    ''' its control by one of these labels.
    ''' </summary>
    Friend Shared Function NewDevice(Name As String, ParamArray values() As Double) As DeviceClass
        Dim dv As New DeviceClass With {.HSRef = Global_Utils.GenDevRef(), .HSName = Name}
        For Each v As Double In values
            dv.VSPairs.SetValue(New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Both) With {.PairType = HomeSeerAPI.VSVGPairs.VSVGPairType.SingleValue, .Value = v, .Status = "V" & v.ToString})
        Next
        ' The device is added to the shared list under "K" plus its ref, inside a lock on the
        ' list's SyncRoot, because engine threads read the same list.
        SyncLock Global_Lists.DeviceListSync.SyncRoot
            Global_Lists.DeviceListSync.Add("K" & dv.HSRef.ToString, dv)
        End SyncLock
        Return dv
    End Function

    Private Shared Function Admin() As StateObject
        Return New StateObject With {.UserName = "admin"}
    End Function

    <Fact>
    Public Sub TimeTrigger_RunsItsEventAtItsTime()
        ' The evaluation at 7:29:59 must not run the event; the sleep gives the evaluator thread
        ' time to take it before the counter is checked. The evaluation at exactly 7:30:00 must
        ' run it, which WaitFor sees as the counter reaching 1.
        Dim c As clsCOUNTER = NewCounter()
        Dim ev As EventClass = NewEvent("Morning")
        ev.Triggers.Add(New EvTrig_TIME With {.evRef = ev.evRef, .TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.Time, .ev_time = #7:30:00 AM#})
        ev.ConditionalActions(0).Add(CountUp(c))

        ' The time evaluation is queued straight to the trigger evaluator rather than waiting for
        ' the clock.
        SyvoNia.Trigger.TriggerEvalEnqueue(New clsEventTriggerEval_TIME With {.TimeVal = #3/16/2026 7:29:59 AM#})
        Thread.Sleep(300)
        Assert.Equal(0.0, CDbl(c.Value))
        SyvoNia.Trigger.TriggerEvalEnqueue(New clsEventTriggerEval_TIME With {.TimeVal = #3/16/2026 7:30:00 AM#})
        ServicesRoot.WaitFor(Function() CDbl(c.Value) = 1)
    End Sub

    <Fact>
    Public Sub DeviceChange_RunsItsEventOnlyWhileItsConditionHoldsAndItIsEnabled()
        Dim motion As DeviceClass = NewDevice("Motion", 0, 100)
        Dim mode As DeviceClass = NewDevice("Mode", 0, 1)
        Dim c As clsCOUNTER = NewCounter()
        Dim ev As EventClass = NewEvent("Hall light")
        ' The trigger fires when motion changes to 100. The second entry in the same trigger group
        ' 0 is a condition that mode must equal 1, and it gates the trigger.
        Dim trig As New EvTrig_DEVICE_VALUE With {.evRef = ev.evRef, .ev_trig_dvRef = motion.HSRef, .TriggerGroupID = 0}
        trig.TriggerSubType = TriggerAction.DEVICE_CHANGES_VAL_TZ
        trig.ValStart = 100
        Dim cond As New EvTrig_DEVICE_VALUE With {.evRef = ev.evRef, .ev_trig_dvRef = mode.HSRef, .TriggerGroupID = 0, .Condition = True}
        cond.TriggerSubType = TriggerAction.DEVICE_EQUALS_VAL_2
        cond.ValStart = 1
        ev.Triggers.Add(trig)
        ev.Triggers.Add(cond)
        ev.ConditionalActions(0).Add(CountUp(c))

        ' This is the first change to 100 while mode is still 0: the condition fails, so the
        ' counter must still be 0 after half a second.
        SyvoNia.Global_Utils.SetDevValue(motion.HSRef, 100, True)
        Thread.Sleep(500)
        Assert.Equal(0.0, CDbl(c.Value))

        ' Motion goes back to 0 so that the next set to 100 is a change again.
        SyvoNia.Global_Utils.SetDevValue(motion.HSRef, 0, True)
        ' the evaluator takes each change as it comes; a device set again before it has taken the last one loses the change
        Thread.Sleep(300)
        ' Mode is set to 1 before motion goes to 100, so this change passes the condition and the
        ' counter reaches 1.
        SyvoNia.Global_Utils.SetDevValue(mode.HSRef, 1, True)
        SyvoNia.Global_Utils.SetDevValue(motion.HSRef, 100, True)
        ServicesRoot.WaitFor(Function() CDbl(c.Value) = 1)

        ' While the event is disabled, a full 0 to 100 change must leave the counter at 1. After
        ' it is enabled again, the same pair of changes, with a pause so the evaluator takes both,
        ' brings the counter to 2.
        Hs.DisableEventByRef(ev.evRef)
        SyvoNia.Global_Utils.SetDevValue(motion.HSRef, 0, True)
        SyvoNia.Global_Utils.SetDevValue(motion.HSRef, 100, True)
        Thread.Sleep(500)
        Assert.Equal(1.0, CDbl(c.Value))
        Hs.EnableEventByRef(ev.evRef)
        SyvoNia.Global_Utils.SetDevValue(motion.HSRef, 0, True)
        Thread.Sleep(300)
        SyvoNia.Global_Utils.SetDevValue(motion.HSRef, 100, True)
        ServicesRoot.WaitFor(Function() CDbl(c.Value) = 2)
    End Sub

    <Fact>
    Public Sub Actions_RunInOrder_TheWaitHoldsTheRest()
        Dim first As clsCOUNTER = NewCounter()
        Dim second As clsCOUNTER = NewCounter()
        Dim ev As EventClass = NewEvent("Sequence")
        ev.ConditionalActions(0).Add(CountUp(first))
        ' The wait sits between the two counter actions. The first counter counts at once, and the
        ' second must still be 0 right after. The second counts only once the 2-second wait has
        ' passed, which shows that actions run in list order and that the wait holds back the ones
        ' after it.
        ev.ConditionalActions(0).Add(New EvACT_WAIT With {.WaitPeriod = TimeSpan.FromSeconds(2)})
        ev.ConditionalActions(0).Add(CountUp(second))

        ' TriggerEvent_local runs the event directly, with no trigger involved, and must report
        ' True for this existing event.
        Assert.True(SyvoNia.Trigger.TriggerEvent_local(ev.evRef, "test"))
        ServicesRoot.WaitFor(Function() CDbl(first.Value) = 1)
        Assert.Equal(0.0, CDbl(second.Value))
        ServicesRoot.WaitFor(Function() CDbl(second.Value) = 1)
    End Sub

    <Fact>
    Public Sub CounterAndTimer_ChangedOnTheirPage_RunTheirTriggers()
        ' The post ids on this page are an action name, an underscore and the hex-encoded counter
        ' or timer name.
        Dim page As New SyvoNia.GVars_Timers_Counters_PageBuilder("Globals" & Guid.NewGuid.ToString("N"))
        Dim visitors As clsCOUNTER = NewCounter()
        Dim timer As New clsTIMER("t" & Guid.NewGuid.ToString("N"))
        Global_Vars2.EventManager.AddTimer(timer)
        Dim byCounter As clsCOUNTER = NewCounter()
        Dim byTimer As clsCOUNTER = NewCounter()

        Dim evC As EventClass = NewEvent("Second visitor")
        ' With Value_Trigger 2, the first increment (value 1) must not run the event, and the
        ' second increment (value 2) must run it.
        evC.Triggers.Add(New EvTrig_COUNTER With {.evRef = evC.evRef, .TriggerSubType = 1, .CounterName = visitors.CounterName, .Value_Trigger = 2})
        evC.ConditionalActions(0).Add(CountUp(byCounter))
        Dim evT As EventClass = NewEvent("Five seconds")
        ' This timer trigger has a 5-second span. After Restart starts the timer, a time
        ' evaluation stamped 5 seconds ahead is queued, so the evaluator sees the span as elapsed
        ' without the test sleeping through it.
        evT.Triggers.Add(New EvTrig_TIMER With {.evRef = evT.evRef, .TriggerSubType = 1, .TimerName = timer.TimerName, .mvarTimerTimespan = TimeSpan.FromSeconds(5)})
        evT.ConditionalActions(0).Add(CountUp(byTimer))

        ' The Increment post changes the counter before it returns, so its value is 1 as soon as
        ' the call ends.
        page.postBackProc(Admin(), "id=Increment_" & SyvoNia.Global_Utils.EncodeHex(visitors.CounterName))
        Assert.Equal(1.0, CDbl(visitors.Value))
        Thread.Sleep(300)
        Assert.Equal(0.0, CDbl(byCounter.Value))
        page.postBackProc(Admin(), "id=Increment_" & SyvoNia.Global_Utils.EncodeHex(visitors.CounterName))
        ServicesRoot.WaitFor(Function() CDbl(byCounter.Value) = 1)

        page.postBackProc(Admin(), "id=Restart_" & SyvoNia.Global_Utils.EncodeHex(timer.TimerName))
        Assert.True(timer.Running)
        SyvoNia.Trigger.TriggerEvalEnqueue(New clsEventTriggerEval_TIME With {.TimeVal = Now.AddSeconds(5)})
        ServicesRoot.WaitFor(Function() CDbl(byTimer.Value) = 1)
    End Sub

    <Fact>
    Public Sub EventsPage_RunPost_RunsTheEvent()
        Dim page As New SyvoNia.eventsPageBuilder("events" & Guid.NewGuid.ToString("N"))
        Dim c As clsCOUNTER = NewCounter()
        Dim ev As EventClass = NewEvent("Manual")
        ev.ConditionalActions(0).Add(CountUp(c))

        ' The post key "Run_" plus the evRef, with the value Run, runs the event.
        page.postBackProc(Admin(), "Run_" & ev.evRef.ToString & "=Run")
        ServicesRoot.WaitFor(Function() CDbl(c.Value) = 1)
    End Sub

    <Fact>
    Public Sub EventsPage_AddsATriggerAndAnAction()
        Dim page As New SyvoNia.eventsPageBuilder("events" & Guid.NewGuid.ToString("N"))
        Dim ev As EventClass = NewEvent("Built")

        ' Adding a trigger to group 0 must give a time trigger, read back at group 0, index 0.
        ' Adding an action must give a single device action.
        page.postBackProc(Admin(), "AddTrigger_" & ev.evRef.ToString & "_G0=Add")
        Assert.Equal(1, ev.Triggers.Count)
        Assert.IsType(Of EvTrig_TIME)(ev.Triggers.GetOne(0, 0))

        page.postBackProc(Admin(), "AddAction_" & ev.evRef.ToString & "_A0=Add")
        Assert.Single(ev.GetEventActions)
        Assert.IsType(Of EvACT_DEVICE)(ev.GetEventActions()(0))
    End Sub

    <Fact>
    Public Sub ApiDeviceAction_SetsTheDeviceToItsControlsValue()
        Dim fan As DeviceClass = NewDevice("Fan", 0, 50, 100)
        Dim ev As EventClass = NewEvent("Fan fast")
        ' This is the control built from NewDevice's 100 pair. AddDeviceActionToEvent returns an
        ' empty string on success, and triggering the event must then set the fan to that
        ' control's value.
        Dim fast As HomeSeerAPI.CAPI.CAPIControl = Hs.CAPIGetControl(fan.HSRef).Single(Function(cc) cc.Label = "V100")
        Assert.Equal("", Hs.AddDeviceActionToEvent(ev.evRef, fast))

        Assert.True(Hs.TriggerEventByRef(ev.evRef))
        ServicesRoot.WaitFor(Function() fan.HSdevValue = 100)
    End Sub

    <Fact>
    Public Sub PluginApi_ReadsAnEventsLoggingTheRightWayRound()
        Dim ev As EventClass = NewEvent("Logged")
        ' A fresh event reads as logging enabled through the plugin SDK interface, which
        ' hsapplication implements. Setting DontWriteToEventLog must read back as disabled.
        Dim sdk As HomeSeer.PluginSdk.IHsController = Hs
        Assert.True(sdk.IsEventLoggingEnabledByRef(ev.evRef))
        ev.Misc_Set(evMISC.DontWriteToEventLog)
        Assert.False(sdk.IsEventLoggingEnabledByRef(ev.evRef))
    End Sub

    <Fact>
    Public Sub PluginApi_TakesAFeatureOrderGivenAsAnArray()
        Dim dv As DeviceClass = NewDevice("Thermostat")
        Dim heat As DeviceClass = NewDevice("Heat")
        Dim cool As DeviceClass = NewDevice("Cool")
        dv.HSRelationship = HomeSeerAPI.Enums.eRelationship.Parent_Root
        ' The parent lists heat then cool, but the priority array gives cool then heat. Each
        ' feature's priority is its one-based position in that array, so cool gets 1 and heat gets
        ' 2.
        dv.HSAssociatedDevices = {heat.HSRef, cool.HSRef}
        Hs.UpdatePropertyByRef(dv.HSRef, HomeSeer.PluginSdk.Devices.EProperty.FeaturePriorityList, New Integer() {cool.HSRef, heat.HSRef})
        Assert.Equal(1, cool.GetPropertyByType(HomeSeer.PluginSdk.Devices.EProperty.FeaturePriorityList))
        Assert.Equal(2, heat.GetPropertyByType(HomeSeer.PluginSdk.Devices.EProperty.FeaturePriorityList))
    End Sub

    <Fact>
    Public Sub CounterDevice_FollowsItsCounter()
        ' With the setting on, adding the counter gives it a device whose ref the counter keeps in
        ' DeviceRef. An increment through the API must then bring that device's value to 1.
        Global_Vars2.gCreateVirtDevicesForCountersTimers = True ' the setting's default
        Dim c As clsCOUNTER = NewCounter()
        Dim dv As DeviceClass = Global_Utils.GetDeviceByRef(c.DeviceRef)
        Hs.CounterIncrement(c.CounterName)
        ServicesRoot.WaitFor(Function() dv.HSdevValue = 1)
    End Sub

    <Fact>
    Public Sub DevicePage_CreatesEditsAndControlsADevice()
        Dim page As New SyvoNia.DeviceUtilityPageBuilder("deviceutility" & Guid.NewGuid.ToString("N"))
        ' Rendering with edit=1 creates a new device. The keys taken beforehand let Single find
        ' that one new key.
        Dim before As New HashSet(Of Object)(Global_Lists.DeviceListSync.Keys.Cast(Of Object))
        Dim html As String = page.GetPage(Admin(), "edit=1")
        Assert.Contains("Add Device", html)
        Dim key As Object = Global_Lists.DeviceListSync.Keys.Cast(Of Object).Single(Function(k) Not before.Contains(k))
        Dim dv As DeviceClass = CType(Global_Lists.DeviceListSync(key), DeviceClass)

        ' The post is in query form, so the "+" in devname decodes to a space and the name reads
        ' "Hall Lamp".
        page.postBackProc(Admin(), "action=edit_device&ref=" & dv.HSRef.ToString & "&devname=Hall+Lamp&location=Hall")
        Assert.Equal("Hall Lamp", dv.HSName)
        Assert.Equal("Hall", dv.HSLocation)

        ' The test picks a control whose value differs from the current one, so the wait can only
        ' pass if the devicecontrol post changed the device. The status text must then contain
        ' that control's label.
        Dim ctl As HomeSeerAPI.CAPI.CAPIControl = SyvoNia.CAPICode.CAPIGetAllControls(dv, True).First(Function(cc) cc.ControlValue <> dv.HSdevValue)
        page.postBackProc(Admin(), "action=devicecontrol&ref=" & dv.HSRef.ToString & "&CAPIControl=" & ctl.CCIndex.ToString)
        ServicesRoot.WaitFor(Function() dv.HSdevValue = ctl.ControlValue)
        Assert.Contains(ctl.Label, SyvoNia.CAPICode.CAPIGetStatus(dv).Status)
    End Sub

End Class
