' Keeps the scheduler's in-memory registry of events, event groups, timers, counters and plugin
' trigger and action references. Each is held in a SortedList reached through a synchronized
' wrapper and keyed by a string: events and groups by "K" plus their numeric reference, and event
' names, group names, timers and counters by their trimmed lower-case name. The add, rename and
' remove methods keep these parallel indexes in step and persist each change through
' DoDBConfigItem and SetConfigChangeEvent. For example, AddEvent fills the reference and name
' indexes and registers plugin references, while RemoveEvent undoes all of that and drops a group
' once no event uses its name. Startup loading goes through the DBSet methods, which route timers
' and counters through AddTimer and AddCounter and so create their virtual devices. The list and
' lookup methods build picker lists and grouped event views, scanning colEventsRaw while holding
' its SyncRoot, the same lock the wrapper around it takes.
Imports System.Runtime.Serialization
Imports HomeSeerAPI
Imports HomeSeer.PluginSdk.Systems

''' <summary>
''' Marked Serializable, so every field, including the event reference counter colref and the raw
''' lists, is part of the serialized form of the registry.
''' </summary>
<Serializable()> Public Class clsEventManager

    ''' <summary>
    ''' OptionalField lets serialized data that lacks this field still deserialize. This is the raw
    ''' event store keyed "K" &amp; evRef, and colEvents below wraps this same list, so SyncLock on
    ''' colEventsRaw.SyncRoot excludes adds and removes made through the wrapper.
    ''' </summary>
    <OptionalField(VersionAdded:=2)> Public colEventsRaw As New SortedList
    ''' <summary>
    ''' Raw stores behind the synchronized wrappers below. Apart from the initializers, only
    ''' colEVE_S is touched directly, and only when MakeNameUnique finds it Nothing.
    ''' </summary>
    Dim colEVG As New SortedList
    Dim colEVGRef As New SortedList
    Dim colEVE_S As New SortedList
    Dim col_Count As New SortedList
    Dim col_Time As New SortedList
    Dim colTrigRefs_Sync As New SortedList
    Dim colActRefs_Sync As New SortedList

    ''' <summary>
    ''' Each wrapper shares its inner list rather than copying it, so colEvents and colEventsRaw
    ''' always hold the same entries, and the wrapper's SyncRoot is the inner list's SyncRoot.
    ''' </summary>
    Dim colEvents As SortedList = SortedList.Synchronized(colEventsRaw)
    ''' <summary>
    ''' Group name index, keyed by trimmed lower-case name, with a blank name stored under a single
    ''' space. The group reference index on the next line is keyed "K" &amp; Ref, and both hold the
    ''' same EventGroup objects, so every group add or remove must touch both.
    ''' </summary>
    Dim colEventGroups As SortedList = SortedList.Synchronized(colEVG)
    Dim colEventGroupsRef As SortedList = SortedList.Synchronized(colEVGRef)
    ''' <summary>
    ''' Event name index, keyed by trimmed lower-case name. AddEvent, RenameName and RemoveEvent
    ''' keep it in step with colEvents, and GetEvent by name tries it before any scan.
    ''' </summary>
    Dim colEVE_Sorted As SortedList = SortedList.Synchronized(colEVE_S)
    ''' <summary>
    ''' Counters and timers, each keyed by trimmed lower-case name, so two names that differ only in
    ''' case or surrounding spaces cannot both exist.
    ''' </summary>
    Dim colCounters As SortedList = SortedList.Synchronized(col_Count)
    Dim colTimers As SortedList = SortedList.Synchronized(col_Time)
    ''' <summary>
    ''' Plugin trigger and action registries, keyed "K" &amp; UID and filled only with EvTrig_PLUGIN
    ''' and EvACT_PLUGIN objects by AddTrigRef and AddActRef.
    ''' </summary>
    Dim colTrigRefs As SortedList = SortedList.Synchronized(colTrigRefs_Sync)
    Dim colActRefs As SortedList = SortedList.Synchronized(colActRefs_Sync)

    ''' <summary>
    ''' For synchronizing access to GetEvents method during event run.
    ''' </summary>
    Dim GetEventsLock As New Object

    ''' <summary>
    ''' For synchronizing access to GenEvRef (used exclusively for setting unique reference IDs).
    ''' </summary>
    Dim GenEvRefLock As New Object

    ''' <summary>
    ''' Counter for event reference IDs
    ''' </summary>
    Dim colref As Integer = 1

    ''' <summary>
    ''' For synchronizing access to RemoveEvent
    ''' </summary>
    Dim RemoveEventLock As New Object

    ''' <summary>
    ''' Creates a plugin trigger object of the requested type.
    ''' </summary>
    ''' <param name="TT"></param>
    ''' <returns></returns>
    Public Function CreateTrigger(TT As TRIGGER_TYPE) As EvTrig_BASE

        ' Maps each supported trigger type to a freshly constructed object. Any other enum value
        ' yields Nothing, so callers must check the result before using it.
        Select Case TT

            Case TRIGGER_TYPE.TYPE_DATE_DAY : Return New EvTrig_DATE_DAY()
            Case TRIGGER_TYPE.TYPE_MOON_PHASE : Return New EvTrig_MOON_PHASE()
            Case TRIGGER_TYPE.TYPE_COUNTER : Return New EvTrig_COUNTER()
            Case TRIGGER_TYPE.TYPE_GLOBAL_CONDITIONS : Return New EvTrig_GLOBAL_CONDITIONS()
            Case TRIGGER_TYPE.TYPE_MANUAL : Return New EvTrig_MANUAL()
            Case TRIGGER_TYPE.TYPE_PLUGIN : Return New EvTrig_PLUGIN()
            ' Enum and class names do not always line up: TYPE_POP_MAIL builds EvTrig_EMAIL, and
            ' TYPE_VALUE_CHANGE below builds EvTrig_DEVICE_VALUE.
            Case TRIGGER_TYPE.TYPE_POP_MAIL : Return New EvTrig_EMAIL()
            Case TRIGGER_TYPE.TYPE_RECURRING : Return New EvTrig_RECURRING()
            Case TRIGGER_TYPE.TYPE_TIME : Return New EvTrig_TIME()
            Case TRIGGER_TYPE.TYPE_TIMER : Return New EvTrig_TIMER()
            Case TRIGGER_TYPE.TYPE_VALUE_CHANGE : Return New EvTrig_DEVICE_VALUE()
            Case TRIGGER_TYPE.TYPE_VOICE_REC : Return New EvTrig_VOICE_REC()
            Case TRIGGER_TYPE.TYPE_NOTIFICATION : Return New EvTrig_NOTIFICATION()
            Case Else : Return Nothing

        End Select

    End Function

    ''' <summary>
    ''' Creates an action object of the requested type.
    ''' </summary>
    ''' <param name="AT"></param>
    ''' <returns></returns>
    Public Function CreateAction(AT As ACTION_TYPE) As EvAct_BASE

        Dim r As EvAct_BASE

        ' Each listed action type assigns a new object to r. Unlisted values return Nothing
        ' straight from Case Else, so r is only returned after a case has set it.
        Select Case AT
            Case ACTION_TYPE.ACTION_CANCEL_EVENT : r = New EvACT_CANCEL_EVENT()
            Case ACTION_TYPE.ACTION_COUNTER : r = New EvACT_COUNTER()
            Case ACTION_TYPE.ACTION_DEVICE : r = New EvACT_DEVICE()
            Case ACTION_TYPE.ACTION_EMAIL_COMMAND : r = New EvACT_eMail_COMMAND()
            Case ACTION_TYPE.ACTION_LAUNCH_APP : r = New EvACT_LAUNCH()
            Case ACTION_TYPE.ACTION_CHANGE_AUDIO : r = New EvACT_CHANGE_AUDIO()
            Case ACTION_TYPE.ACTION_REMOVE_DELAYED_DV : r = New EvACT_REM_DEL_DEVICE()
            Case ACTION_TYPE.ACTION_REMOVE_DELAYED_EV : r = New EvACT_REM_DEL_EVENT()
            Case ACTION_TYPE.ACTION_RUN_EVENT : r = New EvACT_RUN_EVENT()
            Case ACTION_TYPE.ACTION_GLOBAL_ACTIONS : r = New EvACT_GLOBAL_ACTIONS()
            Case ACTION_TYPE.ACTION_SCRIPT : r = New EvACT_SCRIPT()
            Case ACTION_TYPE.ACTION_SEND_EMAIL : r = New EvACT_SEND_EMAIL()
            Case ACTION_TYPE.ACTION_SPEAK : r = New EvACT_SPEAK()
            Case ACTION_TYPE.ACTION_TIMER : r = New EvACT_TIMER()
            Case ACTION_TYPE.ACTION_WAIT : r = New EvACT_WAIT()
            ' ACTION_WAVE_FILE builds EvACT_PLAYAUDIOFILE, and the two REMOVE_DELAYED types above
            ' build EvACT_REM_DEL_DEVICE and EvACT_REM_DEL_EVENT.
            Case ACTION_TYPE.ACTION_WAVE_FILE : r = New EvACT_PLAYAUDIOFILE()
            Case ACTION_TYPE.ACTION_PLUGIN : r = New EvACT_PLUGIN()
            Case ACTION_TYPE.ACTION_RECORD_VIDEO : r = New EvACT_RECORD_VIDEO()
            Case ACTION_TYPE.ACTION_END_EVENT : r = New EvACT_END_EVENT()
            Case ACTION_TYPE.ACTION_NOTIFICATION : r = New EvACT_NOTIFICATION()
            Case Else : Return Nothing
        End Select

        Return r

    End Function

    ''' <summary>
    ''' Used for database loading during startup.
    ''' </summary>
    ''' <returns></returns>
    Public Function DBGetGroups() As EventGroup()

        ' Copies the groups into a new array in key order, that is by lower-case group name,
        ' skipping Nothing entries. The array is a snapshot, so callers such as RemoveOrphanGroups
        ' can remove groups from the index while looping over it.
        Dim g As New List(Of EventGroup)
        Dim s As EventGroup

        ' Nothing is returned only when the wrapper itself is Nothing; an empty index gives an
        ' empty array.
        If (colEventGroups Is Nothing) Then Return Nothing

        For i As Integer = 0 To colEventGroups.Count - 1
            s = colEventGroups.GetByIndex(i)
            If s IsNot Nothing Then g.Add(s)
        Next

        Return g.ToArray

    End Function

    ''' <summary>
    ''' Returns a snapshot array of the timers in lower-case name order. CreateTimerDevices and
    ''' UpdateTimerDevices loop over this copy, so later changes to colTimers do not disturb them.
    ''' </summary>
    Public Function GetTimers() As clsTIMER()
        Dim g As New List(Of clsTIMER)
        Dim s As clsTIMER

        If (colTimers Is Nothing) Then Return Nothing

        For i As Integer = 0 To colTimers.Count - 1
            s = colTimers.GetByIndex(i)
            If s IsNot Nothing Then g.Add(s)
        Next

        Return g.ToArray
    End Function

    ''' <summary>
    ''' Returns a snapshot array of the counters in lower-case name order, skipping Nothing entries,
    ''' as the input for CreateCounterDevices.
    ''' </summary>
    Public Function GetCounters() As clsCOUNTER()
        Dim g As New List(Of clsCOUNTER)
        Dim s As clsCOUNTER

        If (colCounters Is Nothing) Then Return Nothing

        For i As Integer = 0 To colCounters.Count - 1
            s = colCounters.GetByIndex(i)
            If s IsNot Nothing Then g.Add(s)
        Next

        Return g.ToArray
    End Function

    ''' <summary>
    ''' Picks a random non-negative Int32 and redraws until no group in the reference index already
    ''' has that Ref. Groups present only in the name index are not considered.
    ''' </summary>
    Public Function GetUniqueEvGroupID() As Integer

        ' The seed is a millisecond value from 0 to 999, so the returned id is unique because of
        ' the scan below, not because of the random draw.
        Dim rndm As New Random(Now.Millisecond)
        Dim id As Integer = rndm.Next

        Dim sGrp As EventGroup = Nothing

        ' With no groups registered yet, the first draw is returned without any check.
        If colEventGroupsRef.Count < 1 Then Return id

' After a collision a new value is drawn and the scan restarts from index 0. The final id
' therefore differs from every Ref in the index, not only from those after the point of collision.
rerand:
        For i As Integer = 0 To colEventGroupsRef.Count - 1
            sGrp = colEventGroupsRef.GetByIndex(i)
            If sGrp Is Nothing Then Continue For
            If sGrp.Ref = id Then
                id = rndm.Next
                GoTo rerand
            End If
        Next

        Return id

    End Function

    ''' <summary>
    ''' Restores groups loaded from the database into both indexes without saving them back. Nothing
    ''' or empty input counts as success. The result turns False if any single insert threw, while
    ''' an exception outside those inserts is logged and returns False at once.
    ''' </summary>
    Public Function DBSetGroups(Groups As EventGroup()) As Boolean
        If Groups Is Nothing Then Return True
        If Groups.Count < 1 Then Return True

        Dim result As Boolean = True
        Dim sKey As String = ""

        Try
            For Each g As EventGroup In Groups
                If g Is Nothing Then Continue For
                ' Duplicate names, compared after trimming and lower-casing, are skipped entirely.
                ' The first group with a given name wins, and later ones are neither indexed nor
                ' given a Ref.
                sKey = g.Group.Trim.ToLower
                If colEventGroups.ContainsKey(sKey) Then Continue For
                Try
                    SyncLock colEventGroups.SyncRoot
                        colEventGroups.Add(sKey, g)
                    End SyncLock
                Catch ex As Exception
                    result = False
                End Try
                ' A Ref is assigned only after the name has been indexed, and groups stored
                ' without one get a new random id here. If the resulting key is already taken by
                ' another group, this group stays in the name index only.
                If g.Ref < 1 Then g.Ref = GetUniqueEvGroupID()
                If Not colEventGroupsRef.ContainsKey("K" & g.Ref.ToString) Then
                    Try
                        SyncLock colEventGroupsRef.SyncRoot
                            colEventGroupsRef.Add("K" & g.Ref.ToString, g)
                        End SyncLock
                    Catch ex As Exception
                        result = False
                    End Try
                End If
            Next
        Catch ex As Exception
            fDEBUG_DATABASE("Exception restoring event groups from the database: " & ex.Message)
            Return False
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Each timer goes through AddTimer, so a duplicate name returns False and turns the overall
    ''' result False. CreateTimerDevices also runs after every successful add.
    ''' </summary>
    Public Function DBSetTimers(Timers As clsTIMER()) As Boolean

        If Timers Is Nothing Then Return True
        If Timers.Count < 1 Then Return True

        Dim b As Boolean = True

        Try
            For Each t As clsTIMER In Timers
                If t Is Nothing Then Continue For
                If Not AddTimer(t) Then b = False
            Next
        Catch ex As Exception
            fDEBUG_DATABASE("Exception restoring Timer triggers from the database: " & ex.Message)
            Return False
        End Try

        Return b

    End Function

    ''' <summary>
    ''' Each counter goes through AddCounter, so duplicate names make the result False and
    ''' CreateCounterDevices runs after every successful add.
    ''' </summary>
    Public Function DBSetCounters(Counters As clsCOUNTER()) As Boolean

        If Counters Is Nothing Then Return True
        If Counters.Count < 1 Then Return True

        Dim b As Boolean = True

        Try
            For Each c As clsCOUNTER In Counters
                If c Is Nothing Then Continue For
                If Not AddCounter(c) Then b = False
            Next
        Catch ex As Exception
            fDEBUG_DATABASE("Exception restoring Counter triggers from the database: " & ex.Message)
            Return False
        End Try

        Return b

    End Function

    ''' <summary>
    ''' Gives each counter that lacks a matching device a new virtual device showing its value, then
    ''' stores that device's reference in the counter's DeviceRef. A device matches when its type
    ''' string is "Counter" and its extra-data entry "countername" equals the counter name, so a
    ''' device whose display name has changed still matches.
    ''' </summary>
    Public Sub CreateCounterDevices()

        Dim DevEnum As clsDeviceEnumeration = Nothing

        ' Does nothing unless the global option gCreateVirtDevicesForCountersTimers is on, so
        ' AddCounter creates no devices while it is off.
        If gCreateVirtDevicesForCountersTimers = False Then Exit Sub

        ' One enumerator is fetched and rewound with Restart for every counter, so the work grows
        ' as counters times devices.
        DevEnum = DV_Request(DeviceList_Request.Get_Enumerator, "")
        If DevEnum Is Nothing Then Exit Sub

        Dim hs As DeviceClass
        Dim e As Boolean

        ' GetCounters returns a copy, so counters added while this loop runs are not visited.
        Dim Counters As clsCOUNTER() = EventManager.GetCounters
        If Counters Is Nothing Then Exit Sub

        For Each c As clsCOUNTER In Counters
            If c Is Nothing Then Continue For
            e = False
            DevEnum.Restart()
            Do While Not DevEnum.Finished
                hs = DevEnum.GetNext
                If hs Is Nothing Then Continue Do
                ' An exception while reading one device is swallowed, so a single bad device does
                ' not stop the search for the rest.
                Try
                    If hs.HSDevice_Type_String = "Counter" Then
                        If Not hs.HSPlugExtraData Is Nothing Then
                            If hs.HSPlugExtraData.GetNamed("countername") = c.CounterName Then
                                e = True
                                Exit Do
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
            Loop

            If e = False Then
                Dim d As New DeviceClass
                d = New DeviceClass
                d.HSName = c.CounterName : d.HSLocation = "Counters" : d.HSLocation2 = "Counters-Timers"
                d.HSDevice_Type_String = "Counter"
                ' GenDevRef supplies the new device reference before the device is handed to
                ' DV_Request for adding.
                d.HSRef = GenDevRef()
                d.HSdevValue = c.Value
                d.NewDevValue = c.Value
                Dim ep As New HomeSeerAPI.PlugExtraData.clsPlugExtraData
                ep.AddNamed("countername", c.CounterName) : d.HSPlugExtraData = ep
                Call DV_Request(DeviceList_Request.Add_Device, d)
                ' The status pair and the graphic pair both span the whole Int32 range, from
                ' -2147483648 to 2147483647. Every counter value therefore shows as a plain
                ' integer with no decimals or scale, always with the counters image.
                Dim p As New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.Range
                p.RangeStart = -2147483648
                p.RangeEnd = 2147483647
                p.IncludeValues = True
                p.ValueOffset = 0
                p.RangeStatusDecimals = 0
                p.HasScale = False
                ' The pairs are attached to the same DeviceClass object after Add_Device, and then
                ' the device is saved through SyvoNiaEvents.DoDBConfigItem.
                d.VSPairs.SetValue(p)
                Dim vg As New HomeSeerAPI.VSVGPairs.VGPair()
                vg.PairType = VSVGPairs.VSVGPairType.Range
                vg.RangeStart = -2147483648
                vg.RangeEnd = 2147483647
                vg.Graphic = "/images/HomeSeer/status/counters.png"
                d.VGPairs.SetValue(vg)
                SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveDevice, d, 0)
                ' DeviceRef links the counter to its device; CounterRemove uses it to delete the
                ' device.
                c.DeviceRef = d.HSRef
            End If
        Next

    End Sub

    ''' <summary>
    ''' Works like CreateCounterDevices but for timers: it matches on type string "Timer" and
    ''' extra-data "timername", creates the device when none matches, and records its reference in
    ''' DeviceRef. Unlike the counter version, no device value is set here; UpdateTimerDevices fills
    ''' it in later.
    ''' </summary>
    Public Sub CreateTimerDevices()

        Dim DevEnum As clsDeviceEnumeration = Nothing

        If gCreateVirtDevicesForCountersTimers = False Then Exit Sub

        DevEnum = DV_Request(DeviceList_Request.Get_Enumerator, "")
        If DevEnum Is Nothing Then Exit Sub

        Dim hs As DeviceClass
        Dim e As Boolean

        Dim Timers As clsTIMER() = EventManager.GetTimers
        If Timers Is Nothing Then Exit Sub

        For Each t As clsTIMER In Timers
            If t Is Nothing Then Continue For
            e = False
            DevEnum.Restart()
            Do While Not DevEnum.Finished
                hs = DevEnum.GetNext
                If hs Is Nothing Then Continue Do
                Try
                    If hs.HSDevice_Type_String = "Timer" Then
                        If Not hs.HSPlugExtraData Is Nothing Then
                            If hs.HSPlugExtraData.GetNamed("timername") = t.TimerName Then
                                e = True
                                Exit Do
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
            Loop

            If e = False Then
                Dim d As New DeviceClass
                d = New DeviceClass
                d.HSName = t.TimerName : d.HSLocation = "Timers" : d.HSLocation2 = "Counters-Timers"
                d.HSDevice_Type_String = "Timer"
                d.HSRef = GenDevRef()
                Dim ep As New HomeSeerAPI.PlugExtraData.clsPlugExtraData
                ep.AddNamed("timername", t.TimerName) : d.HSPlugExtraData = ep
                Call DV_Request(DeviceList_Request.Add_Device, d)
                Dim p As New HomeSeerAPI.VSVGPairs.VSPair(HomeSeerAPI.ePairStatusControl.Status)
                p.PairType = VSVGPairs.VSVGPairType.Range
                p.RangeStart = -2147483648
                p.RangeEnd = 2147483647
                p.IncludeValues = True
                p.ValueOffset = 0
                p.RangeStatusDecimals = 0
                p.HasScale = False
                d.VSPairs.SetValue(p)
                Dim vg As New HomeSeerAPI.VSVGPairs.VGPair()
                vg.PairType = VSVGPairs.VSVGPairType.Range
                vg.RangeStart = -2147483648
                vg.RangeEnd = 2147483647
                vg.Graphic = "/images/HomeSeer/status/timers.png"
                d.VGPairs.SetValue(vg)
                SyvoNiaEvents.DoDBConfigItem(DBDoWhat.SaveDevice, d, 0)
                ' UpdateTimerDevices and TimerRemove find the timer's device through this
                ' DeviceRef.
                t.DeviceRef = d.HSRef
            End If
        Next

    End Sub

    ''' <summary>
    ''' Pushes each timer's elapsed time to its device, both as total seconds (the value) and as a
    ''' formatted string. Each is written only when it differs from what the device already holds.
    ''' Timers whose DeviceRef finds no device are skipped.
    ''' </summary>
    Public Sub UpdateTimerDevices()

        Dim Timers As clsTIMER() = EventManager.GetTimers
        If Timers Is Nothing Then Exit Sub

        For Each t As clsTIMER In Timers
            If t Is Nothing Then Continue For

            Dim h As DeviceClass = GetDeviceByRef(t.DeviceRef)
            If h Is Nothing Then Continue For

            ' t.Value(Now) gives the timer's TimeSpan at this moment. The device value is
            ' TotalSeconds, so 90 seconds becomes 90 and an hour and a half becomes 5400.
            Dim ts As TimeSpan = t.Value(Now)

            ' Comparing before setting means an unchanged timer causes no SetDevValue call on this
            ' pass.
            If Not h.HSdevValue = ts.TotalSeconds Then SyvoNiaEvents.SetDevValue(t.DeviceRef, ts.TotalSeconds, True)
            Dim sVal As String

            ' The format widens with the span. One day, 2 h, 3 min and 4 s gives "1:02:03:04"; 2 h
            ' 5 min gives "02:05:00"; 90 s gives "01:30". Hours are left out below one hour and
            ' days below one day.
            If ts.Days > 0 Then
                sVal = ts.ToString("d\:hh\:mm\:ss")
            ElseIf ts.Hours > 0 Then
                sVal = ts.ToString("hh\:mm\:ss")
            Else
                sVal = ts.ToString("mm\:ss")
            End If

            If Not h.HSdevString = sVal Then Call SetDevString(h, sVal, False)

        Next

    End Sub

    ''' <summary>
    ''' Builds picker pairs. The first is "All Groups" with value "-1", followed by one pair per
    ''' group in lower-case name order. Each shows the stored group name and carries the trimmed
    ''' lower-case name as its value, which is the key GetEvGroup looks up.
    ''' </summary>
    Public Function GroupList() As Pair()

        Dim g As New List(Of Pair)
        Dim sEvGrp As EventGroup
        Dim m As Pair

        'put default entry of All Groups at the top
        m = New Pair
        m.Name = "All Groups" : m.Value = "-1"
        g.Add(m)

        If colEventGroups.Count > 0 Then
            For i As Integer = 0 To colEventGroups.Count - 1
                sEvGrp = colEventGroups.GetByIndex(i)
                If Not sEvGrp Is Nothing Then
                    m = New Pair
                    m.Name = sEvGrp.Group : m.Value = sEvGrp.Group.Trim.ToLower
                    g.Add(m)
                End If
            Next
        End If

        Return g.ToArray

    End Function

    ''' <summary>
    ''' Text version of GroupList: "All Groups" first, then each group name as stored (not
    ''' lower-cased), then "Not Grouped" last.
    ''' </summary>
    Public Function GroupListString() As String()

        Dim ts As New List(Of String)
        Dim sEvGrp As EventGroup
        'put default entry of All Groups at the top
        ts.Add("All Groups")

        If colEventGroups.Count > 0 Then
            For i As Integer = 0 To colEventGroups.Count - 1
                sEvGrp = colEventGroups.GetByIndex(i)
                If Not sEvGrp Is Nothing Then ts.Add(sEvGrp.Group)
            Next
        End If

        ts.Add("Not Grouped")

        Return ts.ToArray

    End Function

    ''' <summary>
    ''' Returns the distinct event type names, deduplicated ignoring case and surrounding spaces and
    ''' ordered by their lower-case form. The spelling kept is that of the first event met in key
    ''' order.
    ''' </summary>
    Public Function TypeListString() As String()

        Dim ts As New List(Of String)
        Dim colT As New SortedList
        Dim ev As EventClass = Nothing

        If colEventsRaw.Count > 0 Then
            SyncLock colEventsRaw.SyncRoot
                For i As Integer = 0 To colEventsRaw.Count - 1
                    ev = colEventsRaw.GetByIndex(i)
                    If ev IsNot Nothing Then
                        If StringIsNullOrEmpty(ev.sType) Then Continue For
                        ' An event whose type equals "All Types" in any case carries the filter
                        ' sentinel as a real type. Its type is cleared and the event saved, so
                        ' calling this can write to the database, and that type never appears in
                        ' the result.
                        If ev.sType.Trim.ToLower = "All Types".Trim.ToLower Then
                            ev.sType = ""
                            DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
                        Else
                            If colT.ContainsKey(ev.sType.Trim.ToLower) Then Continue For
                            ' ContainsKey just above already excludes duplicate keys; the Try only
                            ' guards the Add itself.
                            Try
                                colT.Add(ev.sType.Trim.ToLower, ev.sType)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Next

            End SyncLock
            ' Built after the event lock is released. Entries that trim to an empty string are
            ' left out.
            If colT.Count > 0 Then
                Dim _sType As String = ""
                For i As Integer = 0 To colT.Count - 1
                    _sType = colT.GetByIndex(i)
                    If _sType Is Nothing Then Continue For
                    If String.IsNullOrEmpty(_sType.Trim) Then Continue For
                    ts.Add(_sType)
                Next
            End If

        End If

        Return ts.ToArray

    End Function

    ''' <summary>
    ''' Get a pair list of event types (based on event list, dynamic).
    ''' </summary>
    ''' <returns></returns>
    Public Function TypeList() As Pair()

        ' Pair version of TypeListString, with the same rewrite of "All Types" events. Here the
        ' pairs follow event key order rather than type name order, because each pair is added
        ' when its type is first met; the pair value is the trimmed lower-case type.
        Dim ts As New List(Of Pair)
        Dim colT As New SortedList
        Dim ev As EventClass = Nothing
        Dim m As Pair

        If colEventsRaw.Count > 0 Then
            SyncLock colEventsRaw.SyncRoot
                For i As Integer = 0 To colEventsRaw.Count - 1
                    ev = colEventsRaw.GetByIndex(i)
                    If ev IsNot Nothing Then
                        If StringIsNullOrEmpty(ev.sType) Then Continue For
                        If ev.sType.Trim.ToLower = "All Types".Trim.ToLower Then
                            ev.sType = ""
                            DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
                        Else
                            If colT.ContainsKey(ev.sType.Trim.ToLower) Then Continue For
                            m = New Pair
                            m.Name = ev.sType : m.Value = ev.sType.Trim.ToLower
                            Try
                                colT.Add(ev.sType.Trim.ToLower, ev.sType)
                            Catch ex As Exception

                            End Try
                            ts.Add(m)
                        End If
                    End If
                Next

            End SyncLock
        End If

        Return ts.ToArray

    End Function

    ''' <summary>
    ''' Lists events as name and reference pairs, grouped by group in lower-case group name order.
    ''' Within a group the events follow GetEvents(String, String), which is event key order, not
    ''' name order. While any group exists, events without a group or with an unnamed group are not
    ''' listed.
    ''' </summary>
    Public Function EventListbyGroup() As Pair()

        Dim ts As New List(Of Pair)
        Dim sEvGrp As EventGroup
        Dim m As Pair

        If colEventGroups.Count > 0 Then
            For i As Integer = 0 To colEventGroups.Count - 1
                sEvGrp = colEventGroups.GetByIndex(i)
                If sEvGrp IsNot Nothing AndAlso Not StringIsNullOrEmpty(sEvGrp.Group) Then
                    ' GetEvents(String, String) matches group names ignoring case and holds
                    ' GetEventsLock while it runs.
                    For Each ev As EventClass In GetEvents(sEvGrp.Group, "All Types")
                        If ev Is Nothing Then Continue For
                        m = New Pair
                        m.Name = EventName(ev) : m.Value = ev.evRef.ToString
                        ts.Add(m)
                    Next
                End If
            Next
        Else
            ' With no groups at all, every event is listed in key order. Keys compare as text, so
            ' "K10" comes before "K2".
            Dim ev As EventClass = Nothing

            If colEventsRaw.Count > 0 Then
                SyncLock colEventsRaw.SyncRoot
                    For i As Integer = 0 To colEventsRaw.Count - 1
                        ev = colEventsRaw.GetByIndex(i)
                        If ev Is Nothing Then Continue For
                        m = New Pair
                        m.Name = EventName(ev) : m.Value = ev.evRef.ToString
                        ts.Add(m)
                    Next

                End SyncLock
            End If
        End If

        Return ts.ToArray

    End Function

    ''' <summary>
    ''' Returns a generic list of lists of events, grouped by their event group.  One list of events per each group.
    ''' </summary>
    ''' <param name="NewGroupFirst">If set to TRUE, any group that starts with "new group" will be ordered first in the list, if False they will be ordered alphabetically with all other groups</param>
    ''' <param name="Filtered">Set to TRUE to filter out events that the requested user does not have permission to see.  UserName is required when Filtered=True</param>
    ''' <param name="UserName">When Filtered = True a valid username is required that will be used to filter the events</param>
    ''' <returns>List(of List(Of EventClass))</returns>
    Public Function EventsbyGroup(NewGroupFirst As Boolean, Filtered As Boolean, UserName As String) As List(Of List(Of EventClass))

        ' Filtering needs a non-blank user name; without one the result is Nothing rather than an
        ' empty list.
        If Filtered = True And UserName Is Nothing Then Return Nothing
        If Filtered = True AndAlso String.IsNullOrEmpty(UserName.Trim) Then Return Nothing

        Dim AllGroups As New List(Of List(Of EventClass))
        Dim AllEvents As New SortedList
        Dim ev As EventClass = Nothing
        Dim cols As New List(Of SortedList)
        Dim colsNewGroupFirst As New List(Of SortedList)
        Dim newGroupName As String = ""
        Dim counter As Integer = 0
        Dim dupecounter As Integer = 0
        Dim UngroupedGrp As EventGroup = Nothing

        ' Orphans is the group that receives events whose group link is missing or has no usable
        ' Ref during the repair pass below.
        UngroupedGrp = Scheduler.Global_Vars2.EventManager.GetEvGroup("Orphans")

        If colEventsRaw.Count > 0 Then

            Dim bGrp As Boolean = False

            SyncLock colEventsRaw.SyncRoot
                ' Repair pass: every event must end up linked to a group with a positive Ref. Each
                ' fix is saved with DoDBConfigItem as it is made, so building this view can write
                ' to the database.
                For i As Integer = 0 To colEventsRaw.Count - 1
                    ev = colEventsRaw.GetByIndex(i)
                    If ev Is Nothing Then Continue For
                    'see if this event already has a reference to an eventgroup
                    bGrp = False

                    If ev.EvGroup Is Nothing Then
                        bGrp = True
                    Else
                        If ev.EvGroup.Ref < 1 Then bGrp = True
                    End If

                    ' The Orphans group is created at most once per call, for the first event that
                    ' needs it. It gets a fresh unique Ref and empty global action and condition
                    ' lists, and is registered through AddGroup, which also saves it.
                    If bGrp = True Then

                        'make sure that the orphans group exists
                        If UngroupedGrp Is Nothing Then
                            UngroupedGrp = New EventGroup
                            UngroupedGrp.Group = "Orphans"
                            UngroupedGrp.Ref = Scheduler.Global_Vars2.EventManager.GetUniqueEvGroupID()
                            UngroupedGrp.GlobalActions = New clsActionsInEvent(UngroupedGrp.Ref)
                            UngroupedGrp.GlobalConditions = New clsTriggersInEvent(UngroupedGrp.Ref)
                            Scheduler.Global_Vars2.EventManager.AddGroup(UngroupedGrp)
                        End If
                    End If

                    ' An event with no group at all is linked to Orphans by its Ref.
                    If ev.EvGroup Is Nothing Then
                        ev.SetEvGroup = UngroupedGrp.Ref
                        DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
                    End If

                    ' A group object without a valid Ref is resolved by name instead. A registered
                    ' group with that name is reused, receiving a Ref if it has none; otherwise
                    ' the event goes to Orphans.
                    If ev.EvGroup IsNot Nothing AndAlso ev.EvGroup.Ref < 1 Then
                        'bad Ref was specified, see if we can find a group by the specified name
                        Dim evg As EventGroup = Nothing

                        ' A Nothing name becomes a single space, the same key AddGroup and
                        ' GetEvGroup use for an unnamed group.
                        If ev.EvGroup.Group Is Nothing Then ev.EvGroup.Group = " "

                        evg = Scheduler.Global_Vars2.EventManager.GetEvGroup(ev.EvGroup.Group)

                        If evg Is Nothing Then
                            'group of that name did not exist either
                            ev.SetEvGroup = UngroupedGrp.Ref
                            DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
                        Else
                            If evg.Ref < 1 Then evg.Ref = GetUniqueEvGroupID()
                            'set the event to reference this eventgroup
                            ev.SetEvGroup = evg.Ref
                            DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
                        End If
                    End If
                Next
            End SyncLock
        End If

        ' GrpEvCol collects one group's events keyed by lower-case name, so each inner list comes
        ' out sorted by event name.
        Dim GrpEvCol As New SortedList
        dupecounter = 0

        ' Walks the groups in lower-case name order. An unnamed group collects every event that
        ' has no group name, and a named group collects its own events through GetEvents.
        If colEventGroups.Count > 0 Then
            Dim grp As EventGroup
            For i As Integer = 0 To colEventGroups.Count - 1
                grp = colEventGroups.GetByIndex(i)

                If grp Is Nothing Then Continue For
                If grp.Group Is Nothing Then grp.Group = ""

                If StringIsNullOrEmpty(grp.Group.Trim) Then
                    'find all the ungrouped events

                    If colEventsRaw.Count > 0 Then
                        SyncLock colEventsRaw.SyncRoot
                            For c As Integer = 0 To colEventsRaw.Count - 1
                                ev = colEventsRaw.GetByIndex(c)
                                If ev Is Nothing Then Continue For
                                If Not ev.EvGroup Is Nothing Then
                                    ' Events that have a group name are skipped here, because they
                                    ' are gathered under their own group.
                                    If Not String.IsNullOrEmpty(ev.EvGroup.Group) Then Continue For
                                End If

                                'does this grouped event belong to the specified user?

                                If Filtered = True Then
                                    ' With filtering on, an event is kept only when
                                    ' gSelectors.MatchesSelectors accepts it for UserName.
                                    If gSelectors.MatchesSelectors(ev, UserName) Then
                                        ' A name already present gets a suffix of seven spaces, an
                                        ' underscore and a running count. A second event keyed
                                        ' "porch" is therefore stored as "porch       _1", so both
                                        ' events are kept.
                                        If GrpEvCol.ContainsKey(ev.Name) Then
                                            'found a duplicate name
                                            dupecounter += 1
                                            Try
                                                GrpEvCol.Add(ev.Name.Trim.ToLower & "       _" & dupecounter.ToString, ev)
                                            Catch ex As Exception

                                            End Try

                                        Else
                                            Try
                                                GrpEvCol.Add(ev.Name.Trim.ToLower, ev)
                                            Catch ex As Exception

                                            End Try
                                        End If
                                    End If
                                Else

                                    If GrpEvCol.ContainsKey(ev.Name) Then
                                        'found a duplicate name
                                        dupecounter += 1
                                        Try
                                            GrpEvCol.Add(ev.Name.Trim.ToLower & "       _" & dupecounter.ToString, ev)
                                        Catch ex As Exception

                                        End Try

                                    Else
                                        Try
                                            GrpEvCol.Add(ev.Name.Trim.ToLower, ev)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            Next
                        End SyncLock

                    End If
                    ' The ungrouped list goes into cols, which is emitted before the named groups;
                    ' Continue For skips the named-group handling below.
                    cols.Add(GrpEvCol)
                    Continue For
                End If

                ''create a list of events that belong to grp

                counter = 0
                ' Each named group starts with a fresh list and a fresh duplicate counter.
                GrpEvCol = New SortedList
                dupecounter = 0

                For Each ev In GetEvents(grp.Group, "All Types")

                    If ev Is Nothing Then Continue For

                    If Filtered = True Then

                        ' Under filtering, events in a group whose name starts with "new group"
                        ' are kept even when the selectors reject them. Because Or evaluates both
                        ' sides, MatchesSelectors is called for every event.
                        If gSelectors.MatchesSelectors(ev, UserName) = True Or ev.EvGroup.Group.ToLower.StartsWith("new group") Then
                            'does this grouped event belong to the specified user?
                            If GrpEvCol.ContainsKey(ev.Name) Then
                                'found a duplicate name
                                dupecounter += 1
                                Try
                                    GrpEvCol.Add(ev.Name.Trim.ToLower & "       _" & dupecounter.ToString, ev)
                                Catch ex As Exception

                                End Try

                            Else
                                Try
                                    GrpEvCol.Add(ev.Name.Trim.ToLower, ev)
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    Else
                        If GrpEvCol.ContainsKey(ev.Name) Then
                            'found a duplicate name
                            dupecounter += 1
                            Try
                                GrpEvCol.Add(ev.Name.Trim.ToLower & "       _" & dupecounter.ToString, ev)
                            Catch ex As Exception

                            End Try

                        Else
                            Try
                                GrpEvCol.Add(ev.Name.Trim.ToLower, ev)
                            Catch ex As Exception

                            End Try
                        End If
                    End If

                Next

                'put this group list into the all groups list
                If grp.Group.Trim.ToLower.StartsWith("new group") And NewGroupFirst = True Then
                    ' Groups whose name starts with "new group" are set aside when NewGroupFirst
                    ' is True, so they are placed ahead of all other groups.
                    colsNewGroupFirst.Add(GrpEvCol)
                Else
                    ' Other groups are keyed by trimmed name, an underscore and a counter, such as
                    ' "Kitchen_0". If that key is taken, the counter climbs to "Kitchen_1" and so
                    ' on, so AllEvents orders the lists by group name.
                    newGroupName = grp.Group.Trim & "_" & counter.ToString

                    If AllEvents.ContainsKey(newGroupName) Then
                        Do
                            counter += 1
                            newGroupName = grp.Group.Trim & "_" & counter.ToString
                        Loop While AllEvents.ContainsKey(newGroupName)
                        Try
                            AllEvents.Add(newGroupName, GrpEvCol)
                        Catch ex As Exception

                        End Try
                    Else
                        Try
                            AllEvents.Add(newGroupName, GrpEvCol)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next
        Else
            '''' create a list of ungrouped events

            For Each ev In GetEvents("All Groups", "All Types")
                If ev Is Nothing Then Continue For

                ' With no groups defined, every event lands in this single list, under the same
                ' selector filter but without the "new group" exception.
                If Filtered = True Then

                    If gSelectors.MatchesSelectors(ev, UserName) = True Then
                        'does this grouped event belong to the specified user?
                        If GrpEvCol.ContainsKey(ev.Name) Then
                            'found a duplicate name
                            dupecounter += 1
                            Try
                                GrpEvCol.Add(ev.Name.Trim.ToLower & "       _" & dupecounter.ToString, ev)
                            Catch ex As Exception

                            End Try

                        Else
                            Try
                                GrpEvCol.Add(ev.Name.Trim.ToLower, ev)
                            Catch ex As Exception

                            End Try
                        End If
                    End If
                Else
                    If GrpEvCol.ContainsKey(ev.Name) Then
                        'found a duplicate name
                        dupecounter += 1
                        Try
                            GrpEvCol.Add(ev.Name.Trim.ToLower & "       _" & dupecounter.ToString, ev)
                        Catch ex As Exception

                        End Try

                    Else
                        Try
                            GrpEvCol.Add(ev.Name.Trim.ToLower, ev)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next

            ' That single list is then the whole result, apart from empty lists being dropped
            ' below.
            cols.Add(GrpEvCol)

        End If

        ''check the new group first list
        If colsNewGroupFirst.Count > 0 Then
            ' Output order is: "new group" lists (only when NewGroupFirst is True), then the
            ' ungrouped lists in cols, then the named groups from AllEvents in key order. Lists
            ' that end up empty are dropped at each stage.
            For Each evCol As SortedList In colsNewGroupFirst
                If evCol Is Nothing Then Continue For
                If evCol.Count < 1 Then Continue For
                Dim newlist As New List(Of EventClass)
                For i As Integer = 0 To evCol.Count - 1
                    ev = evCol.GetByIndex(i)
                    If ev Is Nothing Then Continue For
                    newlist.Add(ev)
                Next
                If newlist Is Nothing Then Continue For
                If newlist.Count < 1 Then Continue For
                AllGroups.Add(newlist)
            Next
        End If

        If cols.Count > 0 Then
            For Each evCol As SortedList In cols
                If evCol Is Nothing Then Continue For
                If evCol.Count < 1 Then Continue For
                Dim newlist As New List(Of EventClass)
                For i As Integer = 0 To evCol.Count - 1
                    ev = evCol.GetByIndex(i)
                    If ev Is Nothing Then Continue For
                    newlist.Add(ev)
                Next
                If newlist Is Nothing Then Continue For
                If newlist.Count < 1 Then Continue For
                AllGroups.Add(newlist)
            Next
        End If

        If AllEvents.Count > 0 Then
            For i As Integer = 0 To AllEvents.Count - 1
                GrpEvCol = AllEvents.GetByIndex(i)
                If GrpEvCol Is Nothing Then Continue For
                If GrpEvCol.Count < 1 Then Continue For
                Dim newlist As New List(Of EventClass)
                For c As Integer = 0 To GrpEvCol.Count - 1
                    ev = GrpEvCol.GetByIndex(c)
                    If ev Is Nothing Then Continue For
                    newlist.Add(ev)
                Next
                If newlist Is Nothing Then Continue For
                If newlist.Count < 1 Then Continue For
                AllGroups.Add(newlist)
            Next
        End If

        ' Each inner list holds events ordered by lower-case name. The outer list may be empty but
        ' is not Nothing once the filter check has passed.
        Return AllGroups

    End Function

    ''' <summary>
    ''' Lists events as name and reference pairs grouped by type, with types in lower-case order.
    ''' Events with no type are left out whenever at least one event has a type; if no event has
    ''' one, every event is listed in key order.
    ''' </summary>
    Public Function EventListbyType() As Pair()

        Dim ts As New List(Of Pair)
        Dim sEvTyp As String
        Dim ev As EventClass = Nothing
        Dim colT As New SortedList

        Dim m As Pair = Nothing

        If colEventsRaw.Count > 0 Then
            SyncLock colEventsRaw.SyncRoot
                For i As Integer = 0 To colEventsRaw.Count - 1
                    ev = colEventsRaw.GetByIndex(i)
                    If ev Is Nothing Then Continue For
                    If StringIsNullOrEmpty(ev.sType) Then Continue For
                    If colT.ContainsKey(ev.sType.Trim.ToLower) Then Continue For
                    ' No Try is needed here, because the ContainsKey check just above prevents a
                    ' duplicate key.
                    colT.Add(ev.sType.Trim.ToLower, ev.sType)
                Next

            End SyncLock
        End If

        If colT.Count > 0 Then
            For i As Integer = 0 To colT.Count - 1
                sEvTyp = colT.GetByIndex(i)
                If sEvTyp Is Nothing Then Continue For
                ' With "All Groups", GetEvents filters only by type, comparing it after trimming
                ' and ignoring case.
                For Each ev In GetEvents("All Groups", sEvTyp)
                    If ev Is Nothing Then Continue For
                    m = New Pair
                    m.Name = EventName(ev) : m.Value = ev.evRef.ToString
                    ts.Add(m)
                Next
            Next
        Else
            For Each ev In GetEvents("All Groups", "All Types")
                If ev Is Nothing Then Continue For
                m = New Pair
                m.Name = EventName(ev) : m.Value = ev.evRef.ToString
                ts.Add(m)
            Next
        End If

        Return ts.ToArray

    End Function

    ''' <summary>
    ''' Counts the entries in the event reference index, which is the same list as colEvents.
    ''' </summary>
    Public Function Count() As Integer
        Return colEventsRaw.Count
    End Function

    ''' <summary>
    ''' Get a HomeSeer event by its reference ID.
    ''' </summary>
    ''' <param name="evRef">Reference ID</param>
    ''' <returns>EventClass object if found, else Nothing</returns>
    Public Function GetEvent(evRef As Integer) As EventClass

        ' Valid event references are 1 or greater, so zero and negative values return Nothing
        ' without a lookup.
        If evRef < 1 Then Return Nothing

        Dim ev As EventClass

        Try
            ' A missing key makes the SortedList indexer return Nothing; the Catch covers any
            ' exception the lookup itself throws.
            ev = colEvents("K" & evRef.ToString)
        Catch ex As Exception
            ev = Nothing
        End Try

        Return ev

    End Function

    ''' <summary>
    ''' Gets a HomeSeer event, given the event name.
    ''' </summary>
    ''' <param name="evName">Name of the event to obtain.</param>
    ''' <returns>EventClass object of found, otherwise Nothing.</returns>
    Public Function GetEvent(evName As String) As EventClass

        If StringIsNullOrEmpty(evName) Then Return Nothing

        Dim ev As EventClass = Nothing

        ' Lookup is by trimmed lower-case name, so " Porch Light " finds an event named "porch
        ' light".
        Dim sname As String = evName.Trim.ToLower
        Try
            ev = colEVE_Sorted(sname)
        Catch ex As Exception
            ev = Nothing
        End Try
        If ev IsNot Nothing Then Return ev

        'old way
        Dim evg As String = ""

        ' Fallback that accepts the group name and event name joined by one space, ignoring case.
        ' "Kitchen Lights On" finds the event "Lights On" in group "Kitchen"; events without a
        ' group name never match here.
        If colEventsRaw.Count > 0 Then
            SyncLock colEventsRaw.SyncRoot
                For i As Integer = 0 To colEventsRaw.Count - 1
                    ev = colEventsRaw.GetByIndex(i)
                    If ev Is Nothing Then Continue For
                    If ev.EvGroup Is Nothing Then Continue For
                    If StringIsNullOrEmpty(ev.EvGroup.Group) Then Continue For
                    evg = ev.EvGroup.Group.Trim & " " & ev.Name.Trim
                    If evName.Trim.ToLower = evg.Trim.ToLower Then Return ev
                Next
            End SyncLock
        End If

        'not found
        Return Nothing

    End Function

    ''' <summary>
    ''' Gets a HomeSeer event, given the event name for a specific group
    ''' </summary>
    ''' <param name="evName">Name of the event to obtain.</param>
    ''' <param name="Group"></param>
    ''' <returns>EventClass object of found, otherwise Nothing.</returns>
    Public Function GetEvent(evName As String, Group As String) As EventClass

        ' A blank name returns Nothing, and a blank group falls back to the one-argument overload.
        If StringIsNullOrEmpty(evName) Then Return Nothing
        If StringIsNullOrEmpty(Group) Then Return GetEvent(evName)

        Dim ev As EventClass = Nothing

        ''find the first instance of an event with the specified name
        Dim sName As String = evName.Trim.ToLower

        Try
            ev = colEVE_Sorted(sName)
        Catch ex As Exception
            ev = Nothing
        End Try

        ' If no event has this name in the name index, the scan below is never attempted and
        ' Nothing is returned.
        If ev Is Nothing Then Return Nothing

        ' The indexed event is returned only when its group name matches the requested group,
        ' ignoring case.
        If Not ev.EvGroup Is Nothing Then
            If Not StringIsNullOrEmpty(ev.EvGroup.Group) Then
                'found event, check that this event's group is the specified group
                If Group.Trim.ToLower = ev.EvGroup.Group.Trim.ToLower Then Return ev

            End If
        End If

        'not found
        If colEventsRaw.Count > 0 Then
            ' Otherwise every event is scanned for a match on both name and group, ignoring case.
            ' An exception while comparing one event is swallowed and the scan moves on.
            SyncLock colEventsRaw.SyncRoot
                For i As Integer = 0 To colEventsRaw.Count - 1
                    ev = colEventsRaw.GetByIndex(i)
                    If ev Is Nothing Then Continue For
                    If ev.EvGroup Is Nothing Then Continue For
                    If StringIsNullOrEmpty(ev.EvGroup.Group) Then Continue For
                    Try
                        If ev.Name.Trim.ToLower = evName.Trim.ToLower AndAlso ev.EvGroup.Group.Trim.ToLower = Group.Trim.ToLower Then
                            Return ev
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End SyncLock
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Gets a list of HomeSeer events matching both the requested group and event type criteria.
    ''' </summary>
    ''' <param name="GroupRef">if less than one, all groups are matched.</param>
    ''' <param name="sType">Event type to find, All Types matches all event types</param>
    ''' <returns></returns>
    Public Function GetEvents(GroupRef As Integer, sType As String) As List(Of EventClass)

        ' Returns a new list on every call. A GroupRef below 1 means any group, and the sentinel
        ' "All Types" means any type. A blank type with no group gives an empty list, while a
        ' blank type with a group is treated as "All Types".
        Dim evs As New List(Of EventClass)

        If GroupRef < 1 AndAlso StringIsNullOrEmpty(sType) Then
            Return evs
        End If

        If StringIsNullOrEmpty(sType) Then sType = "All Types"

        Dim ev As EventClass = Nothing

        'return all events if no group is specified and sType is "All Types"
        If GroupRef < 1 And sType = "All Types" Then
            ' With both filters open, every non-Nothing event is collected before the name sort
            ' below.
            If colEventsRaw.Count > 0 Then
                SyncLock colEventsRaw.SyncRoot
                    For i As Integer = 0 To colEventsRaw.Count - 1
                        ev = colEventsRaw.GetByIndex(i)
                        If ev Is Nothing Then Continue For

                        evs.Add(ev)
                    Next
                End SyncLock
            End If
        Else
            ''return events of the specified group and type

            If GroupRef < 1 Then
                'collect all events of the requested type
                If colEventsRaw.Count > 0 Then
                    ' Any group with a specific type: the type is compared after trimming and
                    ' lower-casing, and events without a type are skipped.
                    SyncLock colEventsRaw.SyncRoot
                        For i As Integer = 0 To colEventsRaw.Count - 1
                            ev = colEventsRaw.GetByIndex(i)
                            If ev Is Nothing Then Continue For
                            If Not StringIsNullOrEmpty(ev.sType) Then
                                If sType.Trim.ToLower = ev.sType.Trim.ToLower Then evs.Add(ev)
                            End If
                        Next
                    End SyncLock
                End If

            Else
                'collect all events of the requested event group
                If sType = "All Types" Then
                    ' A specific group by Ref with any type; events with no group object are
                    ' skipped.
                    If colEventsRaw.Count > 0 Then
                        SyncLock colEventsRaw.SyncRoot
                            For i As Integer = 0 To colEventsRaw.Count - 1
                                ev = colEventsRaw.GetByIndex(i)
                                If ev Is Nothing Then Continue For
                                If ev.EvGroup Is Nothing Then Continue For

                                If Not ev.EvGroup.Ref = GroupRef Then Continue For

                                evs.Add(ev)

                            Next
                        End SyncLock
                    End If
                Else
                    ' A specific group by Ref and a specific type; events missing either a group
                    ' or a type are skipped.
                    If colEventsRaw.Count > 0 Then
                        SyncLock colEventsRaw.SyncRoot
                            For i As Integer = 0 To colEventsRaw.Count - 1
                                ev = colEventsRaw.GetByIndex(i)
                                If ev Is Nothing Then Continue For
                                If ev.EvGroup Is Nothing Then Continue For
                                If StringIsNullOrEmpty(ev.sType) Then Continue For
                                If ev.EvGroup.Ref = GroupRef Then
                                    If ev.sType.Trim.ToLower = sType.Trim.ToLower Then evs.Add(ev)
                                End If
                            Next

                        End SyncLock
                    End If
                End If
            End If
        End If

        ' Sorting rebuilds the list through a SortedList keyed by trimmed lower-case name.
        If evs.Count < 1 Then Return evs

        'sort the list
        Dim colS As New SortedList
        Dim cCounter As Integer = 0

        For Each ev In evs
            If ev Is Nothing Then Continue For
            ' A Nothing name is replaced by an empty string on the event object itself, not just
            ' in this list.
            If ev.Name Is Nothing Then ev.Name = ""
            ' Events with blank names are keyed by a four-digit counter. The first takes "0000",
            ' and each key clash bumps the counter, so a second blank-named event becomes "0001".
            If String.IsNullOrEmpty(ev.Name.Trim) Then
                If colS.ContainsKey(cCounter.ToString("0000")) Then
                    cCounter += 1
                    Try
                        colS.Add(cCounter.ToString("0000"), ev)
                    Catch ex As Exception

                    End Try
                Else
                    Try
                        colS.Add(cCounter.ToString("0000"), ev)
                    Catch ex As Exception

                    End Try
                End If
                Continue For
            End If

            ' A repeated name is keyed with "__" and the counter, so two events named "Porch"
            ' become "porch" and "porch__0001". This counter is shared with the blank-name case
            ' above.
            If colS.ContainsKey(ev.Name.Trim.ToLower) Then
                cCounter += 1
                Try
                    colS.Add(ev.Name.Trim.ToLower & "__" & cCounter.ToString("0000"), ev)
                Catch ex As Exception

                End Try

            Else
                Try
                    colS.Add(ev.Name.Trim.ToLower, ev)
                Catch ex As Exception

                End Try
            End If

        Next

        ' The list is refilled in SortedList order, giving the caller events in name order.
        evs.Clear()

        If colS.Count < 1 Then Return evs

        For i As Integer = 0 To colS.Count - 1
            ev = colS.GetByIndex(i)

            If ev Is Nothing Then Continue For
            evs.Add(ev)
        Next

        Return evs

    End Function

    ''' <summary>
    ''' All events, of every group and type.
    ''' </summary>
    Public Function GetEvents() As List(Of EventClass)
        ' Same as GetEvents(0, "All Types"): every event, sorted by lower-case name.
        Return GetEvents(0, "All Types")
    End Function

    ''used by web page be fast
    Public Function GetEvents(Group As String, sType As String) As List(Of EventClass)

        ' GetEventsLock lets only one caller at a time run this overload. The scans also lock
        ' colEventsRaw.SyncRoot, so writers going through the wrappers wait. Unlike the Integer
        ' overload, groups are matched by name ignoring case, and results stay in event key order
        ' without a name sort.
        SyncLock GetEventsLock

            Dim evs As New List(Of EventClass)

            ' Both filters blank gives an empty list; a single blank filter is replaced by its
            ' sentinel.
            If StringIsNullOrEmpty(Group) And StringIsNullOrEmpty(sType) = True Then
                Return evs
            End If

            If StringIsNullOrEmpty(Group) Then Group = "All Groups"
            If StringIsNullOrEmpty(sType) Then sType = "All Types"

            Dim ev As EventClass = Nothing

            'return all events if no group is specified and sType is "All Types"

            If Group = "All Groups" And sType = "All Types" Then
                If colEventsRaw.Count > 0 Then
                    SyncLock colEventsRaw.SyncRoot
                        For i As Integer = 0 To colEventsRaw.Count - 1
                            ev = colEventsRaw.GetByIndex(i)
                            If ev Is Nothing Then Continue For

                            evs.Add(ev)
                        Next

                    End SyncLock
                End If
                Return evs

            Else

                ''return events of the specified group and type
                'collect all events matching the requested group first

                If Not StringIsNullOrEmpty(Group) Then

                    ' All groups with one type: the type is compared after trimming and
                    ' lower-casing, and events without a type are skipped.
                    If Group = "All Groups" Then

                        'collect all events of the requested type
                        If colEventsRaw.Count > 0 Then
                            SyncLock colEventsRaw.SyncRoot
                                For i As Integer = 0 To colEventsRaw.Count - 1
                                    ev = colEventsRaw.GetByIndex(i)
                                    If ev Is Nothing Then Continue For
                                    If Not StringIsNullOrEmpty(ev.sType) Then
                                        If sType.Trim.ToLower = ev.sType.Trim.ToLower Then evs.Add(ev)
                                    End If

                                Next
                            End SyncLock

                        End If
                        'no group events can be filtered by type and returned
                        Return evs
                    Else
                        ' One group by name with any type; events whose group is missing or
                        ' unnamed are skipped.
                        If sType = "All Types" Then
                            'collect all events of the requested event group
                            If colEventsRaw.Count > 0 Then
                                SyncLock colEventsRaw.SyncRoot
                                    For i As Integer = 0 To colEventsRaw.Count - 1
                                        ev = colEventsRaw.GetByIndex(i)
                                        If ev Is Nothing Then Continue For
                                        If ev.EvGroup Is Nothing Then Continue For
                                        If StringIsNullOrEmpty(ev.EvGroup.Group) Then Continue For

                                        If ev.EvGroup.Group.Trim.ToLower = Group.Trim.ToLower Then evs.Add(ev)

                                    Next
                                End SyncLock
                            End If
                            Return evs
                        Else
                            'collect all events of the requested event group and event type
                            If colEventsRaw.Count > 0 Then
                                ' One group name and one type, both compared after trimming and
                                ' ignoring case.
                                SyncLock colEventsRaw.SyncRoot
                                    For i As Integer = 0 To colEventsRaw.Count - 1
                                        ev = colEventsRaw.GetByIndex(i)
                                        If ev Is Nothing Then Continue For

                                        ' check if event group was set
                                        If (ev.EvGroup Is Nothing) Then Continue For

                                        ' check if event group name was set
                                        If (StringIsNullOrEmpty(ev.EvGroup.Group)) Then Continue For

                                        ' check if event type name was set
                                        If (StringIsNullOrEmpty(ev.sType)) Then Continue For

                                        ' filter by event group and event type 
                                        If ev.EvGroup.Group.Trim.ToLower = Group.Trim.ToLower Then
                                            If ev.sType.Trim.ToLower = sType.Trim.ToLower Then evs.Add(ev)
                                        End If
                                    Next
                                End SyncLock
                            End If

                        End If
                    End If
                End If

            End If

            If Not StringIsNullOrEmpty(sType) Then
                If sType = "All Types" Then
                    'collect all events of the requested group
                    If colEventsRaw.Count > 0 Then
                        SyncLock colEventsRaw.SyncRoot
                            For i As Integer = 0 To colEventsRaw.Count - 1
                                ev = colEventsRaw.GetByIndex(i)
                                If ev Is Nothing Then Continue For
                                If ev.EvGroup Is Nothing Then Continue For
                                If Not StringIsNullOrEmpty(ev.EvGroup.Group) Then
                                    If ev.EvGroup.Group.Trim.ToLower = Group.Trim.ToLower Then evs.Add(ev)
                                End If
                            Next
                        End SyncLock
                    End If
                    Return evs
                Else
                    If Group = "All Groups" Then

                    Else

                    End If

                End If

            End If

            ' Results for a named group with a specific type come through to this return.
            Return evs

        End SyncLock

    End Function

    ''' <summary>
    ''' changes the name of the event given by OldName to NewName
    ''' </summary>
    ''' <param name="ref"></param>
    ''' <param name="OldName"></param>
    ''' <param name="NewName"></param>
    Public Sub RenameName(ref As Integer, OldName As String, NewName As String)

        ' Renames an event found by reference and moves its entry in the name index; nothing is
        ' saved to the database here. OldName must be the name the event was indexed under,
        ' because the old key is built from it and not from ev.Name.
        Dim ev As EventClass = GetEvent(ref)
        If ev Is Nothing Then Exit Sub
        ev.Name = NewName
        ' If another event already holds NewName, the Add on the next line throws after ev.Name
        ' has already been changed.
        If colEVE_Sorted.Contains(OldName.Trim.ToLower) Then colEVE_Sorted.Remove(OldName.Trim.ToLower)
        colEVE_Sorted.Add(NewName.Trim.ToLower, ev)

    End Sub

    ''' <summary>
    ''' Renames an event group with the given RefGroup
    ''' </summary>
    ''' <param name="GroupRef"></param>
    ''' <param name="NewName"></param>
    Public Sub RenameGroup(GroupRef As Integer, NewName As String)

        ' Renames a group found through the reference index. Its key there does not change,
        ' because the Ref stays the same.
        If GroupRef < 1 Then Exit Sub
        If NewName Is Nothing Then Exit Sub
        If String.IsNullOrEmpty(NewName.Trim) Then Exit Sub
        Dim grp As EventGroup = Nothing

        Try
            grp = colEventGroupsRef("K" & GroupRef.ToString)
        Catch ex As Exception
            grp = Nothing
        End Try

        If grp Is Nothing Then
            WriteMon("Warning", "An attempt was made to change an event group name (ID=" & GroupRef.ToString & ") to '" & NewName & "', but the event group referenced by ID=" & GroupRef.ToString & " was not found.", "", 0, "HomeSeer", 0, True)
            Exit Sub
        End If

        Dim sGroup As String = grp.Group
        If sGroup Is Nothing Then sGroup = ""

        ' The new name must not be the key of any group, this one included. A case-only change
        ' such as "kitchen" to "Kitchen" is therefore refused with a warning.
        If colEventGroups.ContainsKey(NewName.Trim.ToLower) Then
            WriteMon("Warning", "An attempt was made to change the event group '" & sGroup & "' to '" & NewName & "', but that name is already in use.", "", 0, "HomeSeer", 0, True)
            Exit Sub
        End If

        If Not String.IsNullOrEmpty(sGroup.Trim) Then
            Try
                ' For a named group, the old name key and its database row are removed first; the
                ' group is then renamed, re-added and saved under the new name, all while the name
                ' index lock is held.
                SyncLock colEventGroups.SyncRoot

                    colEventGroups.Remove(sGroup.Trim.ToLower)
                    Call DoDBConfigItem(DBDoWhat.DeleteEventGroup, sGroup, grp.Ref)
                    grp.Group = NewName.Trim
                    colEventGroups.Add(NewName.Trim.ToLower, grp)
                    Call DoDBConfigItem(DBDoWhat.SaveEventGroup, grp, grp.Ref)
                End SyncLock

            Catch ex As Exception
                WriteMon("Error", "An attempt to rename an event group from " & sGroup & " to " & NewName & " caused an exception and may result in inconsistent event data: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Exit Sub
            End Try
        Else
            'has no name yet?
            Try
                ' A group whose name is blank has no name key to take out, so it is only added
                ' under the new name and saved.
                SyncLock colEventGroups.SyncRoot
                    grp.Group = NewName.Trim
                    colEventGroups.Add(NewName.Trim.ToLower, grp)
                    Call DoDBConfigItem(DBDoWhat.SaveEventGroup, grp, grp.Ref)
                End SyncLock
            Catch ex As Exception
                WriteMon("Error", "An attempt to rename an event group from (ID=" & GroupRef.ToString & ") to " & NewName & " caused an exception and may result in inconsistent event data: " & ex.Message, "", 0, "HomeSeer", 0, True)
                Exit Sub
            End Try
        End If

        ' Both paths end by raising a Modified change event that carries the old and new names.
        SetConfigChangeEvent(EConfigChangeTarget.EventGroup, 0, grp.Ref, EConfigChangeAction.Modified, "Group Name Changed: Old=" & sGroup & ", New=" & NewName)

    End Sub

    ''' <summary>
    ''' Called when an event group may have changed and needs to be updated where necessary
    ''' </summary>
    ''' <param name="ev"></param>
    ''' <param name="OldGroup"></param>
    ''' <remarks>Currently event groups are associated with events via OldGroup in the database, thus the events .EvGroup element is useless during deserialization.
    ''' when an event group is changed on the event page, this code handles cleaning up and making sure all references and other changes are made.  This function is
    ''' expected to be called when an event is saves in hs_edit_events BEFORE any event comparison/change events occur</remarks>
    Public Sub EvGroupChangeCheck(ByRef ev As EventClass, OldGroup As String)

        'handle removing the event group from the event group collection if this is the last event that used that name
        'and also handle creating a new event group if necessary

        Dim e As EventClass = Nothing
        Dim grp As EventGroup = Nothing

        ' Step one: if the event had an old group name and no event still uses that name (ignoring
        ' case), the group is removed from both indexes and deleted from the database by name.
        If Not StringIsNullOrEmpty(OldGroup) Then
            'there was some group name to begin with

            'see if any other events use this group name.
            Dim bFound As Boolean = False

            ' The scan includes ev itself if it is in colEventsRaw, so OldGroup survives whenever
            ' ev still carries that group name.
            SyncLock colEventsRaw.SyncRoot
                For i As Integer = 0 To colEventsRaw.Count - 1
                    e = colEventsRaw.GetByIndex(i)
                    If e Is Nothing Then Continue For
                    If e.EvGroup Is Nothing Then Continue For
                    If StringIsNullOrEmpty(e.EvGroup.Group) Then Continue For

                    If e.EvGroup.Group.Trim.ToLower = OldGroup.Trim.ToLower Then
                        'found an event that uses this group name so we can leave the group as is
                        bFound = True
                        Exit For
                    End If
                Next
            End SyncLock

            If bFound = False Then
                ' did not find an event that refs this name, remove it
                Try
                    SyncLock colEventGroups.SyncRoot
                        colEventGroups.Remove(OldGroup.Trim.ToLower)
                    End SyncLock
                Catch
                End Try

                'removed the group from the collection, now look up by the ref id to remove it.
                Dim sKey As String = ""

                Try
                    ' The reference index is keyed by Ref, so the group is found by scanning for a
                    ' matching name, and only the first match is removed.
                    For i As Integer = 0 To colEventGroupsRef.Count - 1
                        grp = colEventGroupsRef.GetByIndex(i)
                        If grp Is Nothing Then Continue For
                        If StringIsNullOrEmpty(grp.Group) Then Continue For

                        If grp.Group.Trim.ToLower = OldGroup.Trim.ToLower Then
                            'found the group with this name, remember its key
                            sKey = colEventGroupsRef.GetKey(i).ToString
                            Exit For
                        End If
                    Next

                    If Not StringIsNullOrEmpty(sKey) Then
                        'we found a matching group. remove it from the reference list
                        SyncLock colEventGroupsRef.SyncRoot
                            colEventGroupsRef.Remove(sKey)
                        End SyncLock
                    End If

                Catch
                End Try

                'delete this event group from the DB as well
                Try : DoDBConfigItem(DBDoWhat.DeleteEventGroup, OldGroup.Trim, 0) : Catch : End Try
            Else
                'event still querying this group.
            End If
        End If

        ' Step two runs even when OldGroup was blank: it links ev to a registered group.
        If ev Is Nothing Then
            Exit Sub
        End If

        If Not ev.EvGroup Is Nothing AndAlso Not StringIsNullOrEmpty(ev.EvGroup.Group) Then
            'have a new event group name, add it to the event group collection if it has not been added already.
            'since event groups are not referenced anywhere else, then this is the only save routine required besides saving the event itself
            'which would already be handled by the calling routine
            Dim NewGroup As EventGroup = Nothing

            ' When a group with that name already exists, the event is re-pointed to it by Ref and
            ' receives a fresh Ref if its group still has none.
            NewGroup = GetEvGroup(ev.EvGroup.Group)
            If Not NewGroup Is Nothing Then
                ev.SetEvGroup = NewGroup.Ref
                If ev.EvGroup.Ref < 1 Then ev.EvGroup.Ref = GetUniqueEvGroupID()
            Else
                If String.IsNullOrEmpty(ev.EvGroup.Group) Then ev.EvGroup.Group = "Ungrouped"
                ' When no group has that name, the event's own EventGroup object becomes the new
                ' group, with a Ref from GetUniqueEvGroupID.
                If ev.EvGroup.Ref < 1 Then ev.EvGroup.Ref = EventManager.GetUniqueEvGroupID()
                If Not colEventGroups.ContainsKey(ev.EvGroup.Group.Trim.ToLower) Then
                    Try
                        SyncLock colEventGroups.SyncRoot
                            colEventGroups.Add(ev.EvGroup.Group.Trim.ToLower, ev.EvGroup)
                        End SyncLock
                    Catch ex As Exception

                    End Try
                End If
                'add to the ref collection by ref
                Do While colEventGroupsRef.ContainsKey("K" & ev.EvGroup.Ref.ToString)
                    ev.EvGroup.Ref = GetUniqueEvGroupID()
                Loop
                ' By this point the Ref is free in the reference index. The group is added there,
                ' but this method does not save it to the database.
                Try
                    SyncLock colEventGroupsRef.SyncRoot
                        colEventGroupsRef.Add("K" & ev.EvGroup.Ref.ToString, ev.EvGroup)
                    End SyncLock
                Catch ex As Exception

                End Try
            End If


        Else
            'event group is empty, use the 'Ungrouped' group if it exists.
            'event groups are not referenced anywhere else, so we don't need to save anything in this routine, but the calling routine is expected
            ' to save the event itself.
            Dim UnGroup As EventGroup = Nothing
            ' An event with no group name joins "Ungrouped". When that group is missing it is
            ' created and registered through AddGroup, which gives it a Ref and saves it.
            UnGroup = GetEvGroup("Ungrouped")
            If Not UnGroup Is Nothing Then
                ev.SetEvGroup = UnGroup.Ref
                If ev.EvGroup.Ref < 1 Then ev.EvGroup.Ref = GetUniqueEvGroupID()
            Else
                'the ungrouped event does not exist. we have to create it.
                Dim UngroupedGrp As EventGroup = Nothing
                Try
                    UngroupedGrp = Scheduler.Global_Vars2.EventManager.GetEvGroup("Ungrouped")
                Catch ex As Exception
                    UngroupedGrp = Nothing
                End Try
                If UngroupedGrp Is Nothing Then
                    UngroupedGrp = New EventGroup
                    UngroupedGrp.Group = "Ungrouped"
                    Try
                        Scheduler.Global_Vars2.EventManager.AddGroup(UngroupedGrp)
                    Catch ex As Exception

                    End Try
                End If
                If Not UngroupedGrp Is Nothing Then
                    'set the event group name to Ungrouped to put the event into that category
                    ev.SetEvGroup = UngroupedGrp.Ref
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Registers an event in the reference and name indexes, links it to a group, registers its
    ''' plugin triggers and actions, and optionally saves it. It returns False for Nothing, when no
    ''' reference can be generated, or when adding to the reference index throws, for example
    ''' because that reference is already used.
    ''' </summary>
    Public Function AddEvent(ByRef ev As EventClass, Optional ByVal SaveToFile As Boolean = True) As Boolean

        If ev Is Nothing Then Return False

        If StringIsNullOrEmpty(ev.sType) Then ev.sType = ""
        'ensure that we have a unique evRef, and is greater than 0
        If ev.evRef < 1 Then ev.evRef = GenEvRef()

        ' GenEvRef returns -1 once more than 9000 events exist, and that case is reported and
        ' rejected here.
        If ev.evRef < 1 Then
            WriteMon("Error", "Failed to generate an event reference ID for the event being added to HomeSeer.", "", 0, "HomeSeer", 0, True)
            Return False
        End If

        'we must allow groups with no name just in case this is set.
        Try
            ' An event with no group joins "Ungrouped". AddGroup returns True without changes when
            ' that group already exists, so calling it for every such event is harmless.
            If ev.EvGroup Is Nothing Then
                'group not set, assign to "Ungrouped"
                Dim allgrp As EventGroup = Nothing
                Try
                    allgrp = GetEvGroup("Ungrouped")
                Catch ex As Exception
                    allgrp = Nothing
                End Try
                If allgrp Is Nothing Then
                    allgrp = New EventGroup
                    allgrp.Group = "Ungrouped"
                End If
                AddGroup(allgrp)
                ev.SetEvGroup = allgrp.Ref
            End If

            ' Done before indexing, so the name key is free: with "Lights" already taken, the new
            ' event becomes "Lights - 1".
            ev.Name = MakeNameUnique(ev.Name)

            'add to event name collection
            colEvents.Add("K" & ev.evRef.ToString, ev)

            ' make sure it has a name or set one
            If StringIsNullOrEmpty(ev.Name) Then ev.Name = "UnNamed " & ev.evRef.ToString

            ' add event to the name list
            Try
                ' Name index failures are ignored, and the event stays reachable by its reference.
                colEVE_Sorted.Add(ev.Name.Trim.ToLower, ev)
            Catch ex As Exception

            End Try
            If StringIsNullOrEmpty(ev.sType) Then ev.sType = ""

            'add event reference to trigger reference collection
            Try
                ' Errors while registering triggers or actions are logged but do not fail the add.
                AddTrigRefsFromEvent(ev)
            Catch ex As Exception
                fDEBUG_EVENTS("Error, exception adding event trigger reference from event " & EventName(ev) & ": " & ex.Message)
            End Try

            'add event reference to action reference collection
            Try
                AddActRefsFromEvent(ev)
            Catch ex As Exception
                fDEBUG_EVENTS("Error, exception adding event action reference from event " & EventName(ev) & ": " & ex.Message)
            End Try

            ' With SaveToFile False, both the change notification and the database write are
            ' skipped, leaving persistence to the caller.
            If SaveToFile = True Then
                SetConfigChangeEvent(EConfigChangeTarget.Event, 0, ev.evRef, EConfigChangeAction.Created, "Event Added")
                'save changes
                DoDBConfigItem(DBDoWhat.SaveEvents, ev, ev.evRef)
            End If

            Return True
        Catch ex As Exception
            fDEBUG_EVENTS("Exception adding a new event to the collections, Name=" & ev.Name & ", Ref=" & ev.evRef.ToString & ", Exception=" & ex.Message)
            WriteMon("Error", "Exception adding a new event to the collections, Name=" & ev.Name & ", Ref=" & ev.evRef.ToString & ", Exception=" & ex.Message, "", 0, "HomeSeer", 0, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Adds a unique group to the collection, if Group.Group exists it is used to generate the unique reference
    ''' </summary>
    ''' <param name="Group"></param>
    ''' <returns></returns>
    Public Function AddGroup(ByRef Group As EventGroup) As Boolean

        ' Adds a group to both indexes, saves it and raises a Created change event. A blank name
        ' is normalised to a single space, which is also its key. An existing name, or a Ref
        ' already in the reference index, returns True without adding anything, so True means a
        ' group is present rather than that this object was added.
        If Group Is Nothing Then Return False
        If Group.Group Is Nothing Then Return False
        Dim sKey As String = ""

        If String.IsNullOrEmpty(Group.Group.Trim) Then
            'the name will be a single space instead
            sKey = " " : Group.Group = sKey
        Else
            sKey = Group.Group.Trim.ToLower
        End If

        If colEventGroups.ContainsKey(sKey) Then Return True

        ' The Ref is assigned before the duplicate check, so Group.Ref is set even when the group
        ' ends up not added.
        If Group.Ref < 1 Then Group.Ref = GetUniqueEvGroupID()
        If colEventGroupsRef.ContainsKey("K" & Group.Ref.ToString) Then Return True

        Try
            SyncLock colEventGroups.SyncRoot
                colEventGroups.Add(sKey, Group)
            End SyncLock
        Catch ex As Exception
            Return False
        End Try

        ' If the reference insert fails, the name entry is rolled back so the two indexes stay in
        ' step.
        Try
            SyncLock colEventGroupsRef.SyncRoot
                colEventGroupsRef.Add("K" & Group.Ref.ToString, Group)
            End SyncLock
        Catch ex As Exception
            'remove group name from the other collection
            Try
                SyncLock colEventGroups.SyncRoot
                    colEventGroups.Remove(sKey)
                End SyncLock
            Catch
            End Try

            Return False
        End Try

        DoDBConfigItem(DBDoWhat.SaveEventGroup, Group, Group.Ref)

        SetConfigChangeEvent(EConfigChangeTarget.EventGroup, 0, Group.Ref, EConfigChangeAction.Created, "Group Added=" & Group.Group)

        Return True

    End Function

    ''' <summary>
    ''' Returns Name unchanged when its trimmed lower-case form is not in the name index. Otherwise
    ''' it appends " - 1", " - 2" and so on until one is free: "Porch", with "Porch" and "Porch - 1"
    ''' taken, gives "Porch - 2". The checks ignore case, so "porch" also clashes with "Porch".
    ''' </summary>
    Function MakeNameUnique(ByVal Name As String) As String

        ' makes sure all event names are unique

        Dim response As Short = 0
        Dim tempname As String = ""

        ' When the name index wrapper is Nothing, it is rebuilt over colEVE_S and the name is
        ' returned without any clash check.
        If colEVE_S Is Nothing Then colEVE_S = New SortedList
        If colEVE_Sorted Is Nothing Then
            colEVE_Sorted = SortedList.Synchronized(colEVE_S)
            Return Name
        Else
            ' A blank name is replaced by "UnNamed Event", which is itself made unique.
            If StringIsNullOrEmpty(Name) Then Return MakeNameUnique("UnNamed Event")

            If Not colEVE_Sorted.ContainsKey(Name.Trim.ToLower) Then Return Name

            response = 1

            Do
                tempname = Name & " - " & response.ToString
                If Not colEVE_Sorted.ContainsKey(tempname.Trim.ToLower) Then Return tempname
                response += 1

            Loop

        End If

    End Function

    ''' <summary>
    ''' Draws a random number from 1 to 9999 and repeats until it is not a key in the plugin trigger
    ''' registry.
    ''' </summary>
    Public Function GenTrigRef() As Integer

        Dim ev As EvTrig_BASE = Nothing

        Do
            Dim response As Integer
            ' Randomize reseeds from the system timer before every draw.
            Randomize()
            ' Rnd returns a value in [0,1), so 9999*Rnd()+1 lies in [1,10000) and Int gives 1
            ' through 9999.
            response = Int((9999 * Rnd()) + 1)

            'see if found in collection
            Dim Found As Boolean = False
            Try
                ' An absent key makes the indexer return Nothing, and the check below then returns
                ' the number; a hit loops for a new draw.
                ev = colTrigRefs("K" & response.ToString)
                Found = True
            Catch ex As Exception
                Return response
            End Try

            If ev Is Nothing Then Return response

            If Found = True Then Continue Do

            Return response

        Loop

    End Function

    ''' <summary>
    ''' Same draw as GenTrigRef, from 1 to 9999, checked against the plugin action registry.
    ''' </summary>
    Public Function GenActRef() As Integer

        Dim ev As EvAct_BASE = Nothing

        Do
            Dim response As Integer
            Randomize()
            response = Int((9999 * Rnd()) + 1)

            'see if found in collection
            Dim Found As Boolean = False
            Try
                ev = colActRefs("K" & response.ToString)
                Found = True
            Catch ex As Exception
                Return response
            End Try

            If ev Is Nothing Then Return response

            If Found = True Then Continue Do

            Return response

        Loop

    End Function

    ''' <summary>
    ''' Outcome codes for the registry methods. The values are explicit, so Error_Unknown is 0, the
    ''' default of an unset variable of this type.
    ''' </summary>
    <Serializable()> Enum eTrigActRefStatus
        Added = 2
        Removed = 3
        AlreadyExists = 4
        NotPresent = 5
        Bad_Object = 1
        Error_Unknown = 0
    End Enum

    ''' <summary>
    ''' Registers a plugin trigger under "K" &amp; UID. A trigger with no UID gets one from
    ''' GenTrigRef, written back into the trigger. Non-plugin triggers and Nothing give Bad_Object,
    ''' and a UID already present gives AlreadyExists, so registering a shared trigger twice leaves
    ''' a single entry.
    ''' </summary>
    Public Function AddTrigRef(ByRef Trig As EvTrig_BASE) As eTrigActRefStatus

        If Trig Is Nothing Then Return eTrigActRefStatus.Bad_Object
        If Not Trig.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then Return eTrigActRefStatus.Bad_Object

        Dim t As EvTrig_PLUGIN = Nothing
        Try
            ' Implicit narrowing to EvTrig_PLUGIN. An object that reports the plugin type but is
            ' of another class throws here, which is reported as Error_Unknown.
            t = Trig
        Catch ex As Exception
            t = Nothing
        End Try
        If t Is Nothing Then Return eTrigActRefStatus.Error_Unknown

        ' The UID check and the insert happen in two separate steps, and only the insert holds the
        ' registry lock.
        If t.mvarTI.UID < 1 Then t.mvarTI.UID = GenTrigRef()
        Dim sKey As String = t.mvarTI.UID.ToString
        If colTrigRefs.ContainsKey("K" & sKey) Then Return eTrigActRefStatus.AlreadyExists

        Try
            SyncLock colTrigRefs.SyncRoot
                colTrigRefs.Add("K" & sKey, t)
            End SyncLock
        Catch ex As Exception
            Return eTrigActRefStatus.Error_Unknown
        End Try

        Return eTrigActRefStatus.Added

    End Function
    ''' <summary>
    ''' Removes by UID and returns NotPresent when the key is absent.
    ''' </summary>
    Public Function RemoveTrigRef(ByVal TrigRef As Integer) As eTrigActRefStatus
        If colTrigRefs.ContainsKey("K" & TrigRef.ToString) Then
            Try
                SyncLock colTrigRefs.SyncRoot
                    colTrigRefs.Remove("K" & TrigRef.ToString)
                End SyncLock
            Catch ex As Exception
                Return eTrigActRefStatus.Error_Unknown
            End Try
        Else
            Return eTrigActRefStatus.NotPresent
        End If
        Return eTrigActRefStatus.Removed

    End Function
    ''' <summary>
    ''' Removes by the trigger's own UID. A trigger never given a UID (below 1) is reported as
    ''' NotPresent.
    ''' </summary>
    Public Function RemoveTrigRef(ByRef Trig As EvTrig_BASE) As eTrigActRefStatus

        If Trig Is Nothing Then Return eTrigActRefStatus.Bad_Object
        If Not Trig.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then Return eTrigActRefStatus.Bad_Object

        Dim t As EvTrig_PLUGIN = Nothing

        Try
            t = Trig
        Catch ex As Exception
            t = Nothing
        End Try

        If t Is Nothing Then Return eTrigActRefStatus.Error_Unknown
        Dim tref As Integer = t.mvarTI.UID
        If tref < 1 Then Return eTrigActRefStatus.NotPresent

        If colTrigRefs.ContainsKey("K" & tref.ToString) Then
            Try
                SyncLock colTrigRefs.SyncRoot
                    colTrigRefs.Remove("K" & tref.ToString)
                End SyncLock
            Catch ex As Exception
                Return eTrigActRefStatus.Error_Unknown
            End Try
        Else
            Return eTrigActRefStatus.NotPresent
        End If

        Return eTrigActRefStatus.Removed

    End Function

    ''' <summary>
    ''' Unregisters plugin triggers from three sources: the event's triggers, the conditions of its
    ''' conditional actions, and its group's global conditions. The status returned for each removal
    ''' is ignored.
    ''' </summary>
    Public Sub RemoveTrigRefsFromEvent(ByRef ev As EventClass)

        If ev Is Nothing Then Exit Sub
        Dim tarray() As EvTrig_BASE
        'remove references from trigger reference collection
        If Not ev.Triggers Is Nothing Then
            If ev.Triggers.Count > 0 Then
                tarray = ev.Triggers.GetAll
                For Each Trigger As EvTrig_BASE In tarray
                    If Trigger Is Nothing Then Continue For
                    If Trigger.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then RemoveTrigRef(Trigger)

                Next
            End If
        End If


        'remove references from trigger reference collection
        tarray = ev.GetAllActionConditions
        If Not tarray Is Nothing Then
            For Each Trigger As EvTrig_BASE In tarray
                If Trigger.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then RemoveTrigRef(Trigger)
            Next
        End If

        If Not ev.EvGroup Is Nothing Then
            If Not ev.EvGroup.GlobalConditions Is Nothing Then
                If ev.EvGroup.GlobalConditions.Count > 0 Then
                    tarray = ev.EvGroup.GlobalConditions.GetAll
                    For Each Trigger As EvTrig_BASE In tarray
                        If Trigger.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then RemoveTrigRef(Trigger)
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' adds all trigger references from the given event to the collectoin if they are not already in the collection
    ''' </summary>
    ''' <param name="ev"></param>
    ''' <remarks>usually called after a new event is deserialized or a new event is added to the collection.  this is a relatively lightweight function and the collection is far less likely
    ''' to cause a readlock than the names collection</remarks>
    Public Sub AddTrigRefsFromEvent(ByRef ev As EventClass)
        ' Registers the same three sources that RemoveTrigRefsFromEvent clears: main triggers,
        ' action conditions and group global conditions.
        If ev Is Nothing Then Exit Sub
        Dim tarray() As EvTrig_BASE
        'add references to trigger reference collection
        If Not ev.Triggers Is Nothing Then
            If ev.Triggers.Count > 0 Then
                tarray = ev.Triggers.GetAll
                For Each Trigger As EvTrig_BASE In tarray
                    If Trigger Is Nothing Then Continue For
                    If Trigger.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then AddTrigRef(Trigger)

                Next
            End If
        End If


        'add references to trigger reference collection
        tarray = ev.GetAllActionConditions
        If Not tarray Is Nothing Then
            For Each Trigger As EvTrig_BASE In tarray
                If Trigger.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then AddTrigRef(Trigger)
            Next
        End If

        ' Group global conditions are reached through every member event. The second and later
        ' events get AlreadyExists from AddTrigRef, so the registry holds each condition once.
        If Not ev.EvGroup Is Nothing Then
            If Not ev.EvGroup.GlobalConditions Is Nothing Then
                If ev.EvGroup.GlobalConditions.Count > 0 Then
                    tarray = ev.EvGroup.GlobalConditions.GetAll
                    For Each Trigger As EvTrig_BASE In tarray
                        If Trigger.TriggerType = TRIGGER_TYPE.TYPE_PLUGIN Then AddTrigRef(Trigger)
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Registers a plugin action under "K" &amp; UID, assigning a UID from GenActRef when it has
    ''' none. The status codes follow AddTrigRef.
    ''' </summary>
    Public Function AddActRef(ByRef Act As EvAct_BASE) As eTrigActRefStatus

        If Act Is Nothing Then Return eTrigActRefStatus.Bad_Object
        If Not Act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then Return eTrigActRefStatus.Bad_Object

        Dim ea As EvACT_PLUGIN = Nothing
        Try
            ea = Act
        Catch ex As Exception
            ea = Nothing
        End Try
        If ea Is Nothing Then Return eTrigActRefStatus.Error_Unknown
        If ea.mvarAI.UID < 1 Then ea.mvarAI.UID = GenActRef()

        Dim sKey As String = ea.mvarAI.UID.ToString
        If colActRefs.ContainsKey("K" & sKey) Then Return eTrigActRefStatus.AlreadyExists

        Try
            SyncLock colActRefs.SyncRoot
                colActRefs.Add("K" & sKey, ea)
            End SyncLock
        Catch ex As Exception
            Return eTrigActRefStatus.Error_Unknown
        End Try

        Return eTrigActRefStatus.Added

    End Function
    ''' <summary>
    ''' Removes a plugin action by UID and returns NotPresent when the key is absent.
    ''' </summary>
    Public Function RemoveActRef(ByVal ActRef As Integer) As eTrigActRefStatus
        If colActRefs.ContainsKey("K" & ActRef.ToString) Then
            Try
                SyncLock colActRefs.SyncRoot
                    colActRefs.Remove("K" & ActRef.ToString)
                End SyncLock
            Catch ex As Exception
                Return eTrigActRefStatus.Error_Unknown
            End Try
        Else
            Return eTrigActRefStatus.NotPresent
        End If
        Return eTrigActRefStatus.Removed
    End Function

    ''' <summary>
    ''' Removes by the action's own UID; an action never given a UID is reported as NotPresent.
    ''' </summary>
    Public Function RemoveActRef(ByRef Act As EvAct_BASE) As eTrigActRefStatus

        If Act Is Nothing Then Return eTrigActRefStatus.Bad_Object
        If Not Act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then Return eTrigActRefStatus.Bad_Object

        Dim ea As EvACT_PLUGIN = Nothing
        Try
            ea = Act
        Catch ex As Exception
            ea = Nothing
        End Try
        If ea Is Nothing Then Return eTrigActRefStatus.Error_Unknown

        Dim aref As Integer = ea.mvarAI.UID

        If aref < 1 Then Return eTrigActRefStatus.NotPresent

        If colActRefs.ContainsKey("K" & aref.ToString) Then
            Try
                SyncLock colActRefs.SyncRoot
                    colActRefs.Remove("K" & aref.ToString)
                End SyncLock
            Catch ex As Exception
                Return eTrigActRefStatus.Error_Unknown
            End Try
        Else
            Return eTrigActRefStatus.NotPresent
        End If

        Return eTrigActRefStatus.Removed

    End Function

    ''' <summary>
    ''' Unregisters plugin actions from the event's own actions and from its group's global actions.
    ''' </summary>
    Public Sub RemoveActRefsFromEvent(ByRef ev As EventClass)

        If ev Is Nothing Then Exit Sub

        'remove references from action reference collection
        Dim aarray() As EvAct_BASE = ev.GetEventActions
        If Not aarray Is Nothing Then
            If aarray.Count > 0 Then
                For Each act As EvAct_BASE In aarray
                    If act Is Nothing Then Continue For
                    If act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then RemoveActRef(act)
                Next
            End If
        End If

        If Not ev.EvGroup Is Nothing Then
            If Not ev.EvGroup.GlobalActions Is Nothing Then
                If ev.EvGroup.GlobalActions.Count > 0 Then
                    aarray = ev.EvGroup.GlobalActions.GetAll
                    For Each act As EvAct_BASE In aarray
                        If act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then RemoveActRef(act)
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Registers plugin actions from the event's own actions and its group's global actions. A
    ''' shared group action already present returns AlreadyExists and is not added twice.
    ''' </summary>
    Public Sub AddActRefsFromEvent(ByRef ev As EventClass)

        'add references to action reference collection
        If ev Is Nothing Then Exit Sub

        Dim aarray() As EvAct_BASE = ev.GetEventActions
        If Not aarray Is Nothing Then
            If aarray.Count > 0 Then
                For Each act As EvAct_BASE In aarray
                    If act Is Nothing Then Continue For
                    If act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then AddActRef(act)
                Next
            End If
        End If

        If Not ev.EvGroup Is Nothing Then
            If Not ev.EvGroup.GlobalActions Is Nothing Then
                If ev.EvGroup.GlobalActions.Count > 0 Then
                    aarray = ev.EvGroup.GlobalActions.GetAll
                    For Each act As EvAct_BASE In aarray
                        If act.Action_Type = ACTION_TYPE.ACTION_PLUGIN Then AddActRef(act)
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Hands out event references from the persistent counter colref, with calls serialized by
    ''' GenEvRefLock. The counter advances first, wraps from 16000 back to 1, then moves upward past
    ''' references in use. With colref at 15999 and K1 taken, the next call reaches 16000, wraps to
    ''' 1, finds it used and returns 2. Returns -1 when more than 9000 events exist.
    ''' </summary>
    Public Function GenEvRef() As Integer

        SyncLock GenEvRefLock

            Dim ev As EventClass = Nothing
            colref += 1
            If colref >= 16000 Then colref = 1
            If colEvents.Count > 9000 Then
                WriteMon("Error", "Too many events, cannot create more than 9000 events", "", 0, "HomeSeer", 0, True)
                Return -1
            End If

            Do
                'find an unused reference key
                Dim Found As Boolean = False
                Try
                    If colEvents.ContainsKey("K" & colref.ToString) Then Found = True
                Catch ex As Exception
                    'do not need to do anything here
                End Try

                If Found = False Then Return colref
                colref += 1
            Loop

        End SyncLock

    End Function

    ''' <summary>
    ''' Removes an event from the reference and name indexes, deletes it from the database, raises a
    ''' Deleted change event and unregisters its plugin triggers and actions. When no remaining
    ''' event uses its group name, the group is dropped from both indexes and the database too.
    ''' Calls are serialized by RemoveEventLock, and references below 1 or not found return False.
    ''' </summary>
    Public Function RemoveEvent(evRef As Integer) As Boolean

        SyncLock RemoveEventLock
            If evRef < 1 Then Return False

            Dim ev As EventClass = Nothing
            Try
                ev = colEvents("K" & evRef.ToString)
            Catch

                ev = Nothing
            End Try

            If ev Is Nothing Then Return False
            Dim grp As String = ""
            'remove event group entry if this is the last even that uses the group
            Dim grpRef As Integer = -1

            ' The group name and Ref are captured before the event leaves the collections, because
            ' the group check afterwards needs them.
            If Not ev.EvGroup Is Nothing Then
                grp = ev.EvGroup.Group
                grpRef = ev.EvGroup.Ref
            End If

            colEvents.Remove("K" & evRef.ToString)
            ' The name key comes from the event's current name, which is the key AddEvent and
            ' RenameName indexed it under.
            colEVE_Sorted.Remove(ev.Name.Trim.ToLower)
            DoDBConfigItem(DBDoWhat.DeleteEvent, Nothing, evRef)
            SetConfigChangeEvent(EConfigChangeTarget.Event, 0, evRef, EConfigChangeAction.Deleted, "Event Deleted")

            'remove references from trigger reference collection
            Try
                RemoveTrigRefsFromEvent(ev)
            Catch ex As Exception
                fDEBUG_EVENTS("Error, exception removing event trigger reference from event " & EventName(ev) & ": " & ex.Message)
            End Try

            'remove references from action reference collection
            Try
                RemoveActRefsFromEvent(ev)
            Catch ex As Exception
                fDEBUG_EVENTS("Error, exception removing event action reference from event " & EventName(ev) & ": " & ex.Message)
            End Try

            Dim e As EventClass = Nothing

            ' The group check scans the remaining events, so the removed event no longer counts;
            ' names are compared ignoring case.
            If Not StringIsNullOrEmpty(grp) Then
                'only remove the group if no more events use it
                Dim bGroupInUse As Boolean = False
                SyncLock colEventsRaw.SyncRoot
                    For i As Integer = 0 To colEventsRaw.Count - 1
                        e = colEventsRaw.GetByIndex(i)
                        If e Is Nothing Then Continue For
                        If e.EvGroup Is Nothing Then Continue For
                        If StringIsNullOrEmpty(e.EvGroup.Group) Then Continue For

                        If e.EvGroup.Group.Trim.ToLower = grp.Trim.ToLower Then
                            bGroupInUse = True
                            Exit For
                        End If
                    Next
                End SyncLock
                If bGroupInUse = False Then
                    Try
                        ' Failures while removing the group, such as a key already gone, are
                        ' ignored.
                        colEventGroups.Remove(grp.Trim.ToLower)
                    Catch
                    End Try
                    Try
                        colEventGroupsRef.Remove("K" & grpRef.ToString)
                    Catch
                    End Try
                    Try : DoDBConfigItem(DBDoWhat.DeleteEventGroup, grp, 0) : Catch : End Try
                    SetConfigChangeEvent(EConfigChangeTarget.EventGroup, 0, grpRef, EConfigChangeAction.Deleted, "Deleted Event Group=" & grp)
                End If
            End If

            'see if we need to remove any special event types
            CheckSpecialTriggers()
            ev = Nothing
            Return True

        End SyncLock

    End Function

    ''' <summary>
    ''' Removes any event groups from groups collection that are not associated with any events anymore
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemoveOrphanGroups()

        ' Deletes every group whose name matches no event according to GetEvents(String, String):
        ' first the database row, then both index entries, then a Deleted change event. It loops
        ' over a snapshot from DBGetGroups, so removing groups during the loop is allowed.
        Dim g() As EventGroup = Nothing

        g = EventManager.DBGetGroups
        If g Is Nothing Then Exit Sub
        If g.Count < 1 Then Exit Sub

        Dim eList As List(Of EventClass) = Nothing
        Dim empty As Boolean

        For Each grp As EventGroup In g
            If grp Is Nothing Then Continue For
            'find the events for this group
            empty = False
            Try
                eList = EventManager.GetEvents(grp.Group, "All Types")
            Catch ex As Exception
                eList = Nothing
            End Try

            If eList Is Nothing Then
                empty = True
            Else
                If eList.Count < 1 Then empty = True
            End If

            If empty = True Then
                DoDBConfigItem(DBDoWhat.DeleteEventGroup, grp.Group, grp.Ref)
                Try
                    SyncLock colEventGroups.SyncRoot
                        colEventGroups.Remove(grp.Group.Trim.ToLower())
                    End SyncLock
                Catch ex As Exception

                End Try
                Try
                    SyncLock colEventGroupsRef.SyncRoot
                        colEventGroupsRef.Remove("K" & grp.Ref.ToString)
                    End SyncLock
                Catch ex As Exception

                End Try
                SetConfigChangeEvent(EConfigChangeTarget.EventGroup, 0, grp.Ref, EConfigChangeAction.Deleted, "Event Group Deleted = " & grp.Group)
            End If
        Next

    End Sub

    Public Sub CheckSpecialTriggers()

    End Sub

    ''' <summary>
    ''' Empties every in-memory collection after raising Deleted change events for all events and
    ''' all groups; nothing is deleted from the database here. The first exception stops the
    ''' remaining clears and is logged.
    ''' </summary>
    Public Sub RemoveAllEventsIHopeYouKnowWhatYouAreDoing()

        'clear all collections
        Try
            SetConfigChangeEvent(EConfigChangeTarget.Event, 0, 0, EConfigChangeAction.Deleted, "ALL EVENTS DELETED")
            SetConfigChangeEvent(EConfigChangeTarget.EventGroup, 0, 0, EConfigChangeAction.Deleted, "ALL EVENT GROUPS DELETED")
            If colEvents.Count > 0 Then colEvents.Clear()
            If colEventGroups.Count > 0 Then colEventGroups.Clear()
            If colEventGroupsRef.Count > 0 Then colEventGroupsRef.Clear()
            colTimers.Clear()
            colCounters.Clear()
            If colEVE_Sorted.Count > 0 Then colEVE_Sorted.Clear()
            If colTrigRefs.Count > 0 Then colTrigRefs.Clear()
            If colActRefs.Count > 0 Then colActRefs.Clear()
        Catch ex As Exception
            WriteMon("Error", "Exception clearing event collections: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a group by trimmed lower-case name. A blank name maps to the single-space key
    ''' AddGroup uses for unnamed groups, and Nothing returns Nothing.
    ''' </summary>
    Public Function GetEvGroup(Group As String) As EventGroup

        If Group Is Nothing Then Return Nothing
        Dim sGrp As String = ""

        If String.IsNullOrEmpty(Group.Trim) Then
            sGrp = " "
        Else
            sGrp = Group.Trim.ToLower
        End If

        Dim group2 As EventGroup = Nothing

        Try
            group2 = colEventGroups(sGrp)
        Catch ex As Exception
            group2 = Nothing
        End Try

        Return group2

    End Function

    ''' <summary>
    ''' Returns a new list of the groups in lower-case name order, never Nothing. An exception
    ''' partway through returns whatever was gathered up to that point.
    ''' </summary>
    Public Function GetAllEvGroups() As List(Of EventGroup)

        Dim grps As New List(Of EventGroup)

        Try
            If colEventGroups Is Nothing Then Return grps
            If colEventGroups.Count < 1 Then Return grps

            Dim group2 As EventGroup = Nothing

            For i As Integer = 0 To colEventGroups.Count - 1
                group2 = colEventGroups.GetByIndex(i)
                If group2 Is Nothing Then Continue For
                grps.Add(group2)
            Next

            Return grps

        Catch ex As Exception

        End Try

        Return grps

    End Function

    ''' <summary>
    ''' True when any event's group name equals sGroup after trimming, ignoring case; a blank sGroup
    ''' or an empty registry gives False.
    ''' </summary>
    Public Function EvGroupInUse(sGroup As String) As Boolean
        If StringIsNullOrEmpty(sGroup) Then Return False
        If colEventsRaw.Count < 1 Then Return False
        Dim ev As EventClass = Nothing
        SyncLock colEventsRaw.SyncRoot
            For i As Integer = 0 To colEventsRaw.Count - 1
                ev = colEventsRaw.GetByIndex(i)
                If ev Is Nothing Then Continue For
                If ev.EvGroup Is Nothing Then Continue For
                If ev.EvGroup.Group Is Nothing Then Continue For

                If ev.EvGroup.Group.Trim.ToLower = sGroup.Trim.ToLower Then Return True
            Next

        End SyncLock

        Return False

    End Function

    ''' <summary>
    ''' Looks up a group by "K" &amp; GroupRef; values below 1 return Nothing without a lookup.
    ''' </summary>
    Public Function GetEvGroup(GroupRef As Integer) As EventGroup

        If GroupRef < 1 Then Return Nothing
        Dim group2 As EventGroup = Nothing

        Try
            group2 = colEventGroupsRef("K" & GroupRef.ToString)
        Catch ex As Exception
            group2 = Nothing
        End Try

        Return group2

    End Function

    ''' <summary>
    ''' Collects events whose main triggers include a device-value trigger on dvRef, or one set to
    ''' fire for any device. Each event is added once, at its first matching trigger, and events
    ''' come out in key order.
    ''' </summary>
    Public Function GetEventsWithDeviceTrigger(dvRef As Integer) As List(Of EventClass)

        Dim r As New List(Of EventClass)
        Dim ev As EventClass = Nothing
        Dim e As EvTrig_DEVICE_VALUE = Nothing
        Dim myarray() As EvTrig_BASE

        SyncLock colEventsRaw.SyncRoot
            For i As Integer = 0 To colEventsRaw.Count - 1
                ev = colEventsRaw.GetByIndex(i)
                If Not ev Is Nothing Then
                    myarray = ev.Triggers.GetAllMains
                    If myarray Is Nothing Then Continue For
                    If myarray.Count < 1 Then Continue For
                    For Each t As EvTrig_BASE In myarray
                        If t Is Nothing Then Continue For
                        If t.TriggerType = TRIGGER_TYPE.TYPE_VALUE_CHANGE Then
                            Try
                                e = t
                            Catch
                                e = Nothing
                            End Try
                            If e Is Nothing Then Continue For
                            ' The any-device setting makes a trigger match every dvRef, including
                            ' values below 1.
                            If e.ev_trig_dvRef = dvRef Or e.AnyDevice = True Then
                                r.Add(ev)
                                Exit For
                            End If
                        End If
                    Next
                End If
            Next

        End SyncLock

        Return r

    End Function

    ''' <summary>
    ''' Collects events whose main triggers include a counter trigger naming CounterName, ignoring
    ''' case and surrounding spaces. A blank name returns an empty list.
    ''' </summary>
    Public Function GetEventsWithCounterTrigger(CounterName As String) As List(Of EventClass)

        Dim r As New List(Of EventClass)

        If StringIsNullOrEmpty(CounterName) Then Return r

        Dim ev As EventClass = Nothing
        Dim c As EvTrig_COUNTER = Nothing
        Dim myarray() As EvTrig_BASE

        SyncLock colEventsRaw.SyncRoot
            For i As Integer = 0 To colEventsRaw.Count - 1
                ev = colEventsRaw.GetByIndex(i)
                If Not ev Is Nothing Then
                    myarray = ev.Triggers.GetAllMains
                    If myarray Is Nothing Then Continue For
                    If myarray.Count < 1 Then Continue For
                    For Each t As EvTrig_BASE In myarray
                        If t Is Nothing Then Continue For
                        If t.TriggerType = TRIGGER_TYPE.TYPE_COUNTER Then
                            Try
                                c = t
                            Catch
                                c = Nothing
                            End Try
                            If c Is Nothing Then Continue For
                            If c.CounterName.Trim.ToLower = CounterName.Trim.ToLower Then
                                r.Add(ev)
                                Exit For
                            End If
                        End If
                    Next
                End If
            Next

        End SyncLock

        Return r

    End Function

    ''' <summary>
    ''' Timer version of GetEventsWithCounterTrigger, except that a blank TimerName returns Nothing
    ''' instead of an empty list, so callers must test for Nothing.
    ''' </summary>
    Public Function GetEventsWithTimerTrigger(TimerName As String) As List(Of EventClass)

        If StringIsNullOrEmpty(TimerName) Then Return Nothing

        Dim r As New List(Of EventClass)
        Dim ev As EventClass = Nothing
        Dim t As EvTrig_TIMER
        Dim myarray() As EvTrig_BASE

        SyncLock colEventsRaw.SyncRoot
            For i As Integer = 0 To colEventsRaw.Count - 1
                ev = colEventsRaw.GetByIndex(i)
                If Not ev Is Nothing Then
                    myarray = ev.Triggers.GetAllMains
                    If myarray Is Nothing Then Continue For
                    If myarray.Count < 1 Then Continue For
                    For Each trig As EvTrig_BASE In myarray
                        If trig Is Nothing Then Continue For
                        If trig.TriggerType = TRIGGER_TYPE.TYPE_TIMER Then
                            Try
                                t = trig
                            Catch
                                t = Nothing
                            End Try
                            If t Is Nothing Then Continue For
                            If t.TimerName.Trim.ToLower = TimerName.Trim.ToLower Then
                                r.Add(ev)
                                Exit For
                            End If
                        End If
                    Next
                End If
            Next

        End SyncLock

        Return r

    End Function

    ''' <summary>
    ''' Collects events that have at least one main trigger of the given type. An exception is
    ''' logged, and the events found so far are still returned.
    ''' </summary>
    Public Function GetEventsWithTrigger(Trigger As TRIGGER_TYPE) As List(Of EventClass)

        Dim r As New List(Of EventClass)

        Try
            Dim ev As EventClass = Nothing
            Dim myarray() As EvTrig_BASE

            SyncLock colEventsRaw.SyncRoot
                For i As Integer = 0 To colEventsRaw.Count - 1
                    ev = colEventsRaw.GetByIndex(i)
                    If Not ev Is Nothing Then
                        myarray = ev.Triggers.GetAllMains
                        If myarray Is Nothing Then Continue For
                        If myarray.Count < 1 Then Continue For
                        For Each trig As EvTrig_BASE In myarray
                            If trig Is Nothing Then Continue For

                            If trig.TriggerType = Trigger Then
                                r.Add(ev)
                                Exit For
                            End If
                        Next
                    End If
                Next

            End SyncLock

        Catch ex As Exception
            WriteMon("Error", "Getting events in GetEventsWithTrigger: " & ex.Message, "", 0, "HomeSeer", 0, True)
        End Try

        Return r

    End Function

    ''' <summary>
    ''' Adds a timer keyed by trimmed lower-case name, then runs CreateTimerDevices, which covers
    ''' every timer still lacking a device. A Nothing name is stored as an empty string. A name
    ''' already present, ignoring case, returns False and leaves the existing timer in place.
    ''' </summary>
    Public Function AddTimer(ByRef T As clsTIMER) As Boolean

        If T Is Nothing Then Return False
        If StringIsNullOrEmpty(T.TimerName) Then T.TimerName = ""

        If colTimers.ContainsKey(T.TimerName.Trim.ToLower) Then Return False

        Try
            colTimers.Add(T.TimerName.Trim.ToLower, T)
        Catch ex As Exception
            Return False
        End Try

        CreateTimerDevices()

        Return True

    End Function

    ''' <summary>
    ''' Counter version of AddTimer: it keys by trimmed lower-case name, refuses duplicates with
    ''' False, and then runs CreateCounterDevices for all counters.
    ''' </summary>
    Public Function AddCounter(ByRef C As clsCOUNTER) As Boolean

        If C Is Nothing Then Return False
        If StringIsNullOrEmpty(C.CounterName) Then C.CounterName = ""

        If colCounters.ContainsKey(C.CounterName.Trim.ToLower) Then Return False

        Try
            colCounters.Add(C.CounterName.Trim.ToLower, C)
        Catch ex As Exception
            Return False
        End Try

        CreateCounterDevices()

        Return True

    End Function

    ''' <summary>
    ''' Moves a counter to a new name: it removes the old key, deletes the old database row, renames
    ''' the counter, re-indexes it and saves it. The new name must be unused ignoring case, so a
    ''' case-only rename is refused. Each failing step returns False at once, and the steps already
    ''' done stay done.
    ''' </summary>
    Public Function CounterRename(OldName As String, NewName As String) As Boolean

        If StringIsNullOrEmpty(OldName) Then Return False
        If StringIsNullOrEmpty(NewName) Then Return False
        If CounterExists(NewName) Then Return False

        Dim c As clsCOUNTER = Nothing

        Try
            c = colCounters(OldName.Trim.ToLower)
        Catch ex As Exception
            c = Nothing
        End Try

        If c Is Nothing Then Return False

        Try
            colCounters.Remove(OldName.Trim.ToLower)
        Catch ex As Exception
            Return False
        End Try

        Try
            DoDBConfigItem(DBDoWhat.DeleteCounter, OldName, 0)
        Catch ex As Exception
            Return False
        End Try

        ' The stored name is the trimmed NewName, and its lower-case form becomes the new key.
        c.CounterName = NewName.Trim

        Try
            colCounters.Add(NewName.Trim.ToLower, c)
        Catch ex As Exception
            Return False
        End Try

        DoDBConfigItem(DBDoWhat.SaveCounter, c, 0)

        Return True

    End Function

    ''' <summary>
    ''' Timer version of CounterRename. Here the index removal and the database delete share one
    ''' Try, so a failure in either returns False.
    ''' </summary>
    Public Function TimerRename(OldName As String, NewName As String) As Boolean

        If StringIsNullOrEmpty(OldName) Then Return False
        If StringIsNullOrEmpty(NewName) Then Return False
        If TimerExists(NewName) Then Return False

        Dim t As clsTIMER = Nothing

        Try
            t = colTimers(OldName.Trim.ToLower)
        Catch ex As Exception
            t = Nothing
        End Try

        If t Is Nothing Then Return False

        Try
            colTimers.Remove(OldName.Trim.ToLower)
            DoDBConfigItem(DBDoWhat.DeleteTimer, OldName, 0)
        Catch ex As Exception
            Return False
        End Try

        t.TimerName = NewName.Trim

        Try
            colTimers.Add(NewName.Trim.ToLower, t)
        Catch ex As Exception
            Return False
        End Try

        DoDBConfigItem(DBDoWhat.SaveTimer, t, 0)

        Return True

    End Function

    ''' <summary>
    ''' Checks the counter index ignoring case and surrounding spaces; a blank name returns False.
    ''' </summary>
    Public Function CounterExists(CounterName As String) As Boolean

        If StringIsNullOrEmpty(CounterName) Then Return False
        If colCounters.ContainsKey(CounterName.Trim.ToLower) Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Returns zero when the index wrapper is Nothing.
    ''' </summary>
    Public Function CounterCount() As Integer
        If colCounters Is Nothing Then Return 0
        Return colCounters.Count
    End Function

    ''' <summary>
    ''' True when any event trigger of class EvTrig_TIMER names TimerName, ignoring case. Actions
    ''' and group global conditions are not checked here, unlike in CleanTimersCounters.
    ''' </summary>
    Public Function TimerInUse(TimerName As String) As Boolean

        If StringIsNullOrEmpty(TimerName) Then Return False

        ' GetEvents(String, String) holds GetEventsLock while it builds this list of every event.
        Dim evList As List(Of EventClass) = GetEvents("All Groups", "All Types")
        Dim tmr As EvTrig_TIMER = Nothing

        For Each ev As EventClass In evList

            If ev Is Nothing Then Continue For

            For Each trig In ev.Triggers.GetAll
                If trig Is Nothing Then Continue For
                If TypeOf trig Is EvTrig_TIMER Then
                    Try
                        tmr = trig
                    Catch ex As Exception
                        tmr = Nothing
                    End Try
                    If tmr Is Nothing Then Continue For
                    If tmr.TimerName.Trim.ToLower = TimerName.Trim.ToLower Then Return True
                End If
            Next

        Next

        Return False

    End Function

    ''' <summary>
    ''' Checks the timer index ignoring case and surrounding spaces; a blank name returns False.
    ''' </summary>
    Public Function TimerExists(TimerName As String) As Boolean

        If StringIsNullOrEmpty(TimerName) Then Return False
        If colTimers.ContainsKey(TimerName.Trim.ToLower) Then Return True
        Return False

    End Function

    Public Function TimerCount() As Integer
        If colTimers Is Nothing Then Return 0

        Return colTimers.Count
    End Function


    ''' <summary>
    ''' True when any event trigger of class EvTrig_COUNTER names CounterName, ignoring case;
    ''' actions and group global conditions are not checked.
    ''' </summary>
    Public Function CounterInUse(CounterName As String) As Boolean

        If StringIsNullOrEmpty(CounterName) Then Return False

        Dim evList As List(Of EventClass) = GetEvents("All Groups", "All Types")
        Dim c As EvTrig_COUNTER = Nothing

        For Each ev As EventClass In evList

            If ev Is Nothing Then Continue For

            For Each trig In ev.Triggers.GetAll
                If trig Is Nothing Then Continue For
                If TypeOf trig Is EvTrig_COUNTER Then
                    Try
                        c = trig
                    Catch ex As Exception
                        c = Nothing
                    End Try
                    If c Is Nothing Then Continue For
                    If c.CounterName.Trim.ToLower = CounterName.Trim.ToLower Then Return True
                End If
            Next

        Next

        Return False

    End Function

    ''' <summary>
    ''' Removes a counter unless an event trigger still uses it. A blank name returns False, and an
    ''' unknown name returns True because there is nothing to remove. The counter's virtual device
    ''' is removed through DeviceRef, then the index entry and database row; failures in those last
    ''' two steps are ignored and True is still returned.
    ''' </summary>
    Public Function CounterRemove(CounterName As String) As Boolean

        If StringIsNullOrEmpty(CounterName) Then Return False
        If Not colCounters.ContainsKey(CounterName.Trim.ToLower) Then Return True
        If CounterInUse(CounterName) = True Then Return False

        ' remove the associated virtual HS device
        Dim c As clsCOUNTER = colCounters.Item(CounterName.Trim.ToLower)
        If c IsNot Nothing Then
            Dim hsDevice As DeviceClass = GetDeviceByRef(c.DeviceRef)
            RemoveDeviceFromHomeSeer(hsDevice)
        End If

        Try
            colCounters.Remove(CounterName.Trim.ToLower)
        Catch ex As Exception

        End Try
        Try
            DoDBConfigItem(DBDoWhat.DeleteCounter, CounterName.Trim, 0)
        Catch ex As Exception

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Timer version of CounterRemove: it refuses while a trigger uses the timer, removes the
    ''' timer's device through DeviceRef, then the index entry and database row.
    ''' </summary>
    Public Function TimerRemove(TimerName As String) As Boolean

        If StringIsNullOrEmpty(TimerName) Then Return False
        If Not colTimers.ContainsKey(TimerName.Trim.ToLower) Then Return True
        If TimerInUse(TimerName) = True Then Return False

        ' remove the associated virtual HS device
        Dim t As clsTIMER = colTimers.Item(TimerName.Trim.ToLower)
        If t IsNot Nothing Then
            Dim hsDevice As DeviceClass = GetDeviceByRef(t.DeviceRef)
            RemoveDeviceFromHomeSeer(hsDevice)
        End If

        Try
            colTimers.Remove(TimerName.Trim.ToLower)
        Catch ex As Exception

        End Try
        Try
            DoDBConfigItem(DBDoWhat.DeleteTimer, TimerName.Trim, 0)
        Catch ex As Exception

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns the counter for a name, ignoring case and surrounding spaces, or Nothing when it is
    ''' blank or unknown.
    ''' </summary>
    Public Function CounterGet(Name As String) As clsCOUNTER

        If StringIsNullOrEmpty(Name) Then Return Nothing
        If Not colCounters.ContainsKey(Name.Trim.ToLower) Then Return Nothing

        Dim c As clsCOUNTER = Nothing

        Try
            c = colCounters(Name.Trim.ToLower)
        Catch ex As Exception
            c = Nothing
        End Try

        Return c

    End Function

    ''' <summary>
    ''' Returns the timer for a name, ignoring case and surrounding spaces, or Nothing when it is
    ''' blank or unknown.
    ''' </summary>
    Public Function TimerGet(Name As String) As clsTIMER

        If StringIsNullOrEmpty(Name) Then Return Nothing
        If Not colTimers.ContainsKey(Name.Trim.ToLower) Then Return Nothing

        Dim T As clsTIMER = Nothing

        Try
            T = colTimers(Name.Trim.ToLower)
        Catch ex As Exception
            T = Nothing
        End Try

        Return T

    End Function

    ''' <summary>
    ''' Deletes counters and timers that no event refers to. Names are gathered, trimmed and
    ''' lower-cased, from event triggers, group global conditions, event actions and group global
    ''' actions. Separate passes are used, so an event with no triggers still contributes its
    ''' actions. Any counter or timer whose key is missing from the gathered sets is removed from
    ''' its index and deleted from the database.
    ''' </summary>
    Public Sub CleanTimersCounters()

        Dim ev As EventClass = Nothing
        Dim evList As List(Of EventClass) = GetEvents("All Groups", "All Types")

        If evList Is Nothing Then Exit Sub

        ' With no events at all, both collections are emptied directly, without database deletes.
        If evList.Count < 1 Then
            colCounters.Clear() : colTimers.Clear()
            Exit Sub
        End If

        Dim col As New SortedList
        Dim tcol As New SortedList
        Dim ctr As EvTrig_COUNTER
        Dim tmr As EvTrig_TIMER
        Dim ac As EvACT_COUNTER
        Dim al As EvACT_TIMER
        Dim sKey As String = ""

        For Each ev In evList

            If ev Is Nothing Then Continue For
            If ev.Triggers Is Nothing Then Continue For
            If ev.Triggers.Count < 1 Then Continue For

            ctr = Nothing : tmr = Nothing

            For Each t As EvTrig_BASE In ev.Triggers.GetAll
                ' TypeOf is False for Nothing, so empty trigger slots are passed over without a
                ' separate check.
                If TypeOf t Is EvTrig_COUNTER Then
                    Try
                        ctr = t
                    Catch ex As Exception
                        Continue For
                    End Try
                    sKey = ctr.CounterName.Trim.ToLower
                    If col.ContainsKey(sKey) = False Then
                        Try
                            col.Add(sKey, sKey)
                        Catch ex As Exception

                        End Try
                    End If
                ElseIf TypeOf t Is EvTrig_TIMER Then
                    Try
                        tmr = t
                    Catch ex As Exception
                        Continue For
                    End Try
                    sKey = tmr.TimerName.Trim.ToLower
                    If tcol.ContainsKey(sKey) = False Then
                        Try
                            tcol.Add(sKey, sKey)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next

        Next

        ' Global conditions are read through each event of the group, so a group with no events
        ' contributes nothing.
        For Each ev In evList
            If ev Is Nothing Then Continue For
            If ev.EvGroup Is Nothing Then Continue For
            If ev.EvGroup.GlobalConditions Is Nothing Then Continue For
            If ev.EvGroup.GlobalConditions.Count < 1 Then Continue For
            ctr = Nothing : tmr = Nothing
            For Each t As EvTrig_BASE In ev.EvGroup.GlobalConditions.GetAll
                If TypeOf t Is EvTrig_COUNTER Then
                    Try
                        ctr = t
                    Catch
                        Continue For
                    End Try
                    sKey = ctr.CounterName.Trim.ToLower
                    If col.ContainsKey(sKey) = False Then
                        Try
                            col.Add(sKey, sKey)
                        Catch ex As Exception

                        End Try
                    End If
                ElseIf TypeOf t Is EvTrig_TIMER Then
                    Try
                        tmr = t
                    Catch
                        Continue For
                    End Try
                    sKey = tmr.TimerName.Trim.ToLower
                    If tcol.ContainsKey(sKey) = False Then
                        Try
                            tcol.Add(sKey, sKey)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next
        Next

        ' Counter and timer actions keep their counters and timers alive in the same way that
        ' triggers do.
        For Each ev In evList
            If ev Is Nothing Then Continue For
            Dim tarray() As EvAct_BASE = ev.GetEventActions
            If tarray Is Nothing Then Continue For
            If tarray.Count < 1 Then Continue For
            ac = Nothing : al = Nothing
            For Each t As EvAct_BASE In tarray
                If TypeOf t Is EvACT_COUNTER Then
                    Try
                        ac = t
                    Catch
                        Continue For
                    End Try
                    sKey = ac.CounterName.Trim.ToLower
                    If col.ContainsKey(sKey) = False Then
                        Try
                            col.Add(sKey, sKey)
                        Catch ex As Exception

                        End Try
                    End If
                ElseIf TypeOf t Is EvACT_TIMER Then
                    Try
                        al = t
                    Catch
                        Continue For
                    End Try
                    sKey = al.TimerName.Trim.ToLower
                    If tcol.ContainsKey(sKey) = False Then
                        Try
                            tcol.Add(sKey, sKey)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next
        Next

        For Each ev In evList
            If ev Is Nothing Then Continue For
            If ev.EvGroup Is Nothing Then Continue For
            If ev.EvGroup.GlobalActions Is Nothing Then Continue For
            If ev.EvGroup.GlobalActions.Count < 1 Then Continue For
            ac = Nothing : al = Nothing
            For Each t As EvAct_BASE In ev.EvGroup.GlobalActions.GetAll
                If TypeOf t Is EvACT_COUNTER Then
                    Try
                        ac = t
                    Catch
                        Continue For
                    End Try
                    sKey = ac.CounterName.Trim.ToLower
                    If col.ContainsKey(sKey) = False Then
                        Try
                            col.Add(sKey, sKey)
                        Catch ex As Exception

                        End Try
                    End If
                ElseIf TypeOf t Is EvACT_TIMER Then
                    Try
                        al = t
                    Catch
                        Continue For
                    End Try
                    sKey = al.TimerName.Trim.ToLower
                    If tcol.ContainsKey(sKey) = False Then
                        Try
                            tcol.Add(sKey, sKey)
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next
        Next

' Each RemoveAt shifts the later indexes, so the scan restarts from the top. Keys "a", "b", "c"
' with "b" unused remove index 1 and rescan "a", "c". The database delete uses the lower-case key.
Again1:
        For i As Integer = 0 To colCounters.Count - 1
            sKey = colCounters.GetKey(i)
            If col.ContainsKey(sKey) = False Then
                colCounters.RemoveAt(i)
                DoDBConfigItem(DBDoWhat.DeleteCounter, sKey.Trim, 0)
                GoTo Again1
            End If
        Next

' The same restart-after-removal scan, for timers.
Again2:
        For i As Integer = 0 To colTimers.Count - 1
            sKey = colTimers.GetKey(i)
            If tcol.ContainsKey(sKey) = False Then
                colTimers.RemoveAt(i)
                DoDBConfigItem(DBDoWhat.DeleteTimer, sKey.Trim, 0)
                GoTo Again2
            End If
        Next

    End Sub

    ''' <summary>
    ''' Tells whether a trigger refers to device dvRef. Plugin triggers answer for themselves, and
    ''' device-value triggers compare their device reference exactly, without the any-device
    ''' setting. Timer and counter triggers match when the device name equals the timer or counter
    ''' name, ignoring case. Other trigger types, and dvRef below 1, return False.
    ''' </summary>
    Public Function CheckTriggerForDevice(Trig As EvTrig_BASE, dvRef As Integer) As Boolean

        If Trig Is Nothing Then Return False
        If dvRef < 1 Then Return False

        Select Case Trig.TriggerType

            Case TRIGGER_TYPE.TYPE_PLUGIN
                Dim plg As EvTrig_PLUGIN = Nothing

                Try
                    plg = Trig
                Catch
                    plg = Nothing
                End Try

                If Not plg Is Nothing Then
                    If plg.TriggerReferencesDevice(dvRef) Then Return True
                End If

            Case TRIGGER_TYPE.TYPE_VALUE_CHANGE
                Dim c As EvTrig_DEVICE_VALUE = Nothing

                Try
                    c = Trig
                Catch
                    c = Nothing
                End Try

                If Not c Is Nothing Then
                    If c.ev_trig_dvRef = dvRef Then Return True
                End If

            Case TRIGGER_TYPE.TYPE_TIMER
                Dim t As EvTrig_TIMER = Nothing

                Try
                    t = Trig
                Catch
                    t = Nothing
                End Try

                If Not t Is Nothing Then
                    ' Timers and counters are matched to devices by name here, not through their
                    ' DeviceRef.
                    Dim dv As DeviceClass = GetDeviceByRef(dvRef)
                    If dv IsNot Nothing AndAlso dv.Name.ToLower = t.TimerName.ToLower Then Return True
                End If

            Case TRIGGER_TYPE.TYPE_COUNTER
                Dim t As EvTrig_COUNTER = Nothing

                Try
                    t = Trig
                Catch
                    t = Nothing
                End Try

                If Not t Is Nothing Then
                    Dim dv As DeviceClass = GetDeviceByRef(dvRef)
                    If dv IsNot Nothing AndAlso dv.Name.ToLower = t.CounterName.ToLower Then Return True
                End If

        End Select

        Return False

    End Function

    ''' <summary>
    ''' Action counterpart of CheckTriggerForDevice. Device actions check their device reference
    ''' list, plugin and remove-delayed-device actions answer for themselves, and timer and counter
    ''' actions match by device name ignoring case.
    ''' </summary>
    Public Function CheckActionForDevice(Act As EvAct_BASE, dvRef As Integer) As Boolean

        If Act Is Nothing Then Return False
        If dvRef < 1 Then Return False

        Select Case Act.Action_Type

            Case ACTION_TYPE.ACTION_DEVICE
                Dim a As EvACT_DEVICE = Nothing

                Try
                    a = Act
                Catch
                    a = Nothing
                End Try

                If Not a Is Nothing Then
                    If a.DVRefsContain(dvRef) Then Return True
                End If

            Case ACTION_TYPE.ACTION_PLUGIN
                Dim a As EvACT_PLUGIN = Nothing

                Try
                    a = Act
                Catch
                    a = Nothing
                End Try

                If Not a Is Nothing Then
                    If a.ActionReferencesDevice(dvRef) Then Return True
                End If

            Case ACTION_TYPE.ACTION_REMOVE_DELAYED_DV
                Dim a As EvACT_REM_DEL_DEVICE = Nothing

                Try
                    a = Act
                Catch
                    a = Nothing
                End Try

                If Not a Is Nothing Then
                    If a.ReferencesDevice(dvRef) Then Return True
                End If

            Case ACTION_TYPE.ACTION_TIMER
                Dim t As EvACT_TIMER = Nothing

                Try
                    t = Act
                Catch
                    t = Nothing
                End Try

                If Not t Is Nothing Then
                    Dim dv As DeviceClass = GetDeviceByRef(dvRef)
                    If dv IsNot Nothing AndAlso dv.Name.ToLower = t.TimerName.ToLower Then Return True
                End If

            Case ACTION_TYPE.ACTION_COUNTER
                Dim c As EvACT_COUNTER = Nothing

                Try
                    c = Act
                Catch
                    c = Nothing
                End Try

                If Not c Is Nothing Then
                    Dim dv As DeviceClass = GetDeviceByRef(dvRef)
                    If dv IsNot Nothing AndAlso dv.Name.ToLower = c.CounterName.ToLower Then Return True
                End If

        End Select

        Return False

    End Function

    ''' <summary>
    ''' Returns True at the first global condition of the group that refers to dvRef. A Nothing
    ''' group or one with no conditions gives False.
    ''' </summary>
    Public Function CheckGroupGlobalConditionsForDevice(ByVal group As EventGroup, ByVal dvRef As Integer) As Boolean

        If group IsNot Nothing AndAlso group.GlobalConditions IsNot Nothing AndAlso group.GlobalConditions.Count > 0 Then

            For Each Trigger As EvTrig_BASE In group.GlobalConditions.GetAll
                If CheckTriggerForDevice(Trigger, dvRef) Then
                    Return True
                End If
            Next

        End If

        Return False

    End Function

    ''' <summary>
    ''' Same test over the group's global actions, calling CheckActionForDevice through the global
    ''' EventManager.
    ''' </summary>
    Public Function CheckGroupGlobalActionsForDevice(ByVal group As EventGroup, ByVal dvRef As Integer) As Boolean

        If group IsNot Nothing AndAlso group.GlobalActions IsNot Nothing AndAlso group.GlobalActions.Count > 0 Then

            For Each Action As EvAct_BASE In group.GlobalActions.GetAll
                If EventManager.CheckActionForDevice(Action, dvRef) Then
                    Return True
                End If
            Next

        End If

        Return False

    End Function

    ''' <summary>
    ''' Fetches one trigger by position from one of three places: a group's global conditions when
    ''' isGroupCond is set, a condition of an event's conditional action when isActionCond is set,
    ''' and otherwise the event's triggers. Any failure, such as an unknown ref or an index out of
    ''' range, returns Nothing.
    ''' </summary>
    Public Function GetTrigger(ref As Integer, index As Integer, groupIndex As Integer, isGroupCond As Boolean, isActionCond As Boolean) As EvTrig_BASE
        Dim r As EvTrig_BASE = Nothing

        Try
            If isGroupCond Then
                r = Scheduler.Global_Vars2.EventManager.GetEvGroup(ref).GlobalConditions.GetOne(index, groupIndex)
            ElseIf isActionCond Then
                ' Here groupIndex selects the conditional action and index selects the condition
                ' within it.
                r = Scheduler.Global_Vars2.EventManager.GetEvent(ref).ConditionalActions(groupIndex).GetOneCondition(index)
            Else
                r = Scheduler.Global_Vars2.EventManager.GetEvent(ref).Triggers.GetOne(index, groupIndex)
            End If
        Catch ex As Exception

        End Try

        Return r

    End Function
End Class
