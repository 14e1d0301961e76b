#Region "Imports"
Option Explicit On

Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Linq
Imports System.Threading
Imports System.Net
Imports System.Diagnostics
Imports System.Text.RegularExpressions
Imports System.ServiceProcess
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Drawing
Imports Scheduler
Imports Scheduler.Classes
Imports HomeSeerAPI
Imports System.Reflection
Imports System.Management
Imports System.Security.Permissions
Imports HomeSeer.PluginSDK.Logging
Imports HomeSeer.Speech


#End Region

Namespace SyvoNia
''' <summary>
''' Runs device control commands and event actions for the scheduler. ControlDevice wraps
''' CAPIControl objects into a batch, adds controls for linked devices, logs them, puts the batch on
''' a synchronized queue and signals the worker thread that InitExecThread starts. That worker peeks
''' each batch, runs ExecDeviceWork on it and only then dequeues it, so batches run one at a time in
''' enqueue order. ExecDeviceWork sends plug-in owned controls grouped per interface and instance,
''' then sets values, then sets strings, then runs button scripts and device change scripts.
''' EventActionExec dispatches one event action by its Action_Type to an ACTION_*_Handle function;
''' some of these build delayed events, queue trigger evaluations or call back into ControlDevice.
''' </summary>
Module Exec
    ''' <summary>
    ''' Worker thread created by InitExecThread to run ExecDeviceThread; its loop has no normal exit
    ''' and ends only when the thread is aborted.
    ''' </summary>
    Public gExecThread As Thread

#Region "Exec Thread"

    ''' <summary>
    ''' ControlDevice sets this right after each enqueue so the worker wakes at once instead of
    ''' waiting out its 200 ms poll; being auto-reset, each Set releases a single wait and then
    ''' clears itself.
    ''' </summary>
    Public AREV_EXEC_EV As New AutoResetEvent(False) ' not signalled/fires when the event is set

    ''' <summary>
    ''' The worker sets this each time it finds the queue empty, so a waiter can use it to learn
    ''' that every queued batch has run; nothing in this module resets it.
    ''' </summary>
    Public MREV_ExecDone_EV As New ManualResetEvent(False) ' is signalled/runs until event is set to false

    ''' <summary>
    ''' Underlying queue whose items are List(Of CAPIControl) batches; it is reached only through
    ''' the synchronized wrapper below.
    ''' </summary>
    Public ExecQ_real As Queue
    ''' <summary>
    ''' Synchronized wrapper over ExecQ_real; ControlDevice enqueues from caller threads while the
    ''' worker peeks and dequeues, so every access goes through this wrapper to keep single
    ''' operations thread safe.
    ''' </summary>
    Public ExecQ As Queue

    ''' <summary>
    ''' Maps an event reference to the time its "configuration is not complete" message was last
    ''' written; EventActionExec locks on it and uses the time to hold that message back for five
    ''' minutes per event.
    ''' </summary>
    Private NotConfiguredLog As New SortedList

    ''' <summary>
    ''' The queue and its wrapper are created before the thread starts, because ControlDevice calls
    ''' ExecQ.Enqueue and ExecQ.Count directly and would fail on Nothing if this had not run first;
    ''' any exception here is swallowed.
    ''' </summary>
    Public Sub InitExecThread()
        Try
            ExecQ_real = New Queue
            ExecQ = Queue.Synchronized(ExecQ_real)
            gExecThread = New Thread(AddressOf ExecDeviceThread)
            gExecThread.Name = "(System)_" & ThreadDate() & "_Interface Executive"
            gExecThread.Start()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Endless work loop that re-creates missing shared objects on each pass, waits when the queue
    ''' is empty and otherwise runs the batch at the head of the queue.
    ''' </summary>
    Private Sub ExecDeviceThread()
        Do While 1 = 1 ' the work loop

            Try

                ' If the queue references were cleared, both are rebuilt together so the wrapper
                ' always wraps the current underlying queue; batches held by the old queue are not
                ' carried over.
                If ExecQ Is Nothing Then
                    ExecQ_real = New Queue
                    ExecQ = Queue.Synchronized(ExecQ_real)
                End If

                ' A re-created done event starts signalled; the empty-queue branch below sets it
                ' anyway, so the initial state only matters while a batch is being run.
                If MREV_ExecDone_EV Is Nothing Then MREV_ExecDone_EV = New ManualResetEvent(True)
                If AREV_EXEC_EV Is Nothing Then AREV_EXEC_EV = New AutoResetEvent(False)

                ' Empty queue: the done event is signalled, then the thread waits up to 200 ms or
                ' until ControlDevice signals; on timeout the loop just checks the queue again, so
                ' a missed signal delays work by at most about 200 ms.
                If ExecQ.Count = 0 Then
                    MREV_ExecDone_EV.Set()
                    AREV_EXEC_EV.WaitOne(200, False)

                Else

                    ' The batch is peeked, not dequeued, so it stays at the head while it runs;
                    ' the count therefore stays above zero and the done event cannot be set in the
                    ' middle of a batch.
                    Dim scc_peek As List(Of HomeSeerAPI.CAPI.CAPIControl) = ExecQ.Peek
                    ' A Nothing entry is removed and skipped so it cannot stay at the head and
                    ' block every later batch.
                    If scc_peek Is Nothing Then
                        WriteMon("Warning", "In Exec: dequeuing device command, bad command in queue")
                        scc_peek = ExecQ.Dequeue
                        Continue Do
                    End If
                    ' An empty batch, which ControlDevice enqueues when every control it was given
                    ' was Nothing, is removed the same way.
                    If scc_peek.Count < 1 Then
                        WriteMon("Warning", "In Exec: dequeuing device command, empty command in queue")
                        scc_peek = ExecQ.Dequeue
                        Continue Do
                    End If

                    ' The debug line reads the first control's label; it has its own empty Catch
                    ' so a failure while building the text cannot stop the batch from running.
                    Try
                        fDEBUG_EVENTS(Now.ToString("HH:mm:ss:ffff") & " Executing " & scc_peek.Count.ToString & " Exec Action(s): " & scc_peek.Item(0).Label)
                    Catch
                    End Try

                    ' Runs on this thread, so the next batch is not looked at until this one has
                    ' been fully sent to plug-ins, applied and had its scripts started.
                    ExecDeviceWork(scc_peek)

                    ' Only now is the finished batch taken off the head; the returned value is the
                    ' same list that was peeked.
                    scc_peek = ExecQ.Dequeue()

                End If

            Catch exta As ThreadAbortException
                ' Abort is the only way out of the loop; in the .NET Framework the abort is raised
                ' again at the end of this Catch, so the thread ends.
                Exit Do ' this kills this thread
            Catch ex As Exception
                ' Any other exception is logged and the loop goes on with its next pass.
                WriteMon("Error", "In Exec: " & ex.Message)
            End Try

        Loop
    End Sub


    ''' <summary>
    ''' Sorts one batch into four lists and handles them in a fixed order: plug-in owned controls,
    ''' numeric value controls, string controls, then scripts. Value and string changes are
    ''' committed before any script is chosen or run, so scripts see the updated device data.
    ''' </summary>
    Private Sub ExecDeviceWork(ByRef colCC As List(Of HomeSeerAPI.CAPI.CAPIControl))
        ' While gCatchingUp is set the batch is dropped rather than deferred; the worker dequeues
        ' it as usual once this returns.
        If gCatchingUp Then ' ignore commands while catching up
            Exit Sub
        End If
        If colCC Is Nothing Then Exit Sub
        If colCC.Count < 1 Then Exit Sub
        ' The same cc and dv variables are reused by every loop below, so each loop assigns them
        ' again before use.
        Dim cc As HomeSeerAPI.CAPI.CAPIControl = Nothing

        Dim colV As New List(Of CAPI.CAPIControl)
        Dim colDV As New List(Of CAPI.CAPIControl)
        Dim colS As New List(Of CAPI.CAPIControl)
        Dim colScripts As New List(Of CAPI.CAPIControl)

        Dim dv As DeviceClass = Nothing

        For Each cc In colCC
            If cc Is Nothing Then Continue For


            dv = Nothing
            Try
                ' Devices are looked up with the key "K" followed by the reference, e.g. ref 57
                ' gives "K57"; a control whose device cannot be found is skipped here, including
                ' button script controls.
                dv = DeviceListSync("K" & cc.Ref.ToString)
            Catch ex As Exception
                dv = Nothing
            End Try
            If dv Is Nothing Then Continue For

            ' always run scripts
            If cc.ControlType = HomeSeerAPI.Enums.CAPIControlType.Button_Script Then
                ' Button script controls go straight to the script list whatever owns the device,
                ' and no value or string is set for them.
                colScripts.Add(cc)
                Continue For
            End If

            ' A device with a non-empty HSInterface or one that DeviceIsIO reports as I/O goes to
            ' the plug-in list; both tests are always evaluated because Or does not short-circuit.
            If Not StringIsNullOrEmpty(dv.HSInterface) Or DeviceIsIO(dv) Then
                ' must be a IO device, so call the plug-in
                colV.Add(cc)
            Else
                ' For devices with no plug-in owner, the control type picks the list; types named
                ' in neither Case, such as Color_Picker, are dropped without being applied.
                Select Case cc.ControlType
                    ' Numeric and button-like control types change the device value.
                    Case HomeSeerAPI.Enums.CAPIControlType.Not_Specified, HomeSeerAPI.Enums.CAPIControlType.Values, HomeSeerAPI.Enums.CAPIControlType.Button, _
                         HomeSeerAPI.Enums.CAPIControlType.ValuesRange, HomeSeerAPI.Enums.CAPIControlType.ValuesRangeSlider, HomeSeerAPI.Enums.CAPIControlType.TextBox_Number, HomeSeerAPI.Enums.CAPIControlType.Radio_Option
                        colDV.Add(cc)
                    ' Text and list control types change the device string or selected strings
                    ' instead of its value.
                    Case HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List, HomeSeerAPI.Enums.CAPIControlType.List_Text_from_List, HomeSeerAPI.Enums.CAPIControlType.TextList, HomeSeerAPI.Enums.CAPIControlType.TextBox_String
                        colS.Add(cc)
                End Select
            End If
        Next

        Try
            ' Is this a PLUG-IN Device? If so call the plug-in and let it do the work
            If (Not colV Is Nothing) AndAlso (colV.Count > 0) Then

                ' The Do loop below sends one plug-in group per pass: msv holds the controls still
                ' to send, msv2 collects those matching the first usable control's interface and
                ' instance, and colV is reused to hold the rest for the next pass.
                Dim lastName As String
                Dim lastInst As String
                Dim localInt As String = ""
                Dim localInstance As String = ""
                Dim msv As New List(Of CAPI.CAPIControl)
                Dim msv2 As New List(Of CAPI.CAPIControl)

                ' Non-Nothing controls are copied into msv so colV can be cleared and reused as
                ' the list of deferred controls.
                For Each cc In colV
                    If (cc IsNot Nothing) Then msv.Add(cc)
                Next

                Do
                    ' colV is emptied at the start of every pass before it collects the controls
                    ' deferred by this pass.
                    colV.Clear()

                    ' Cleared each pass so the first usable control of this pass sets the group
                    ' key.
                    lastName = ""
                    lastInst = ""


                    For Each cc In msv
                        If cc Is Nothing Then Continue For
                        Try
                            ' The device is looked up again; if it has gone missing, or passed
                            ' only the DeviceIsIO test and has no interface name, it ends up with
                            ' an empty interface and the control is dropped.
                            dv = DeviceListSync("K" & cc.Ref.ToString)
                        Catch ex As Exception
                            dv = Nothing
                        End Try

                        localInt = ""
                        localInstance = ""
                        If Not (dv Is Nothing) Then
                            If Not StringIsNullOrEmpty(dv.HSInterface) Then
                                localInt = dv.HSInterface.Trim
                                localInstance = dv.HSInterfaceInstance.Trim
                            End If
                        End If
                        If StringIsNullOrEmpty(localInt) Then Continue For ' not supposed to happen, but just in case we don't have an interface name

                        ' The first usable control sets the group; example: controls for plug-ins
                        ' P1, P2, P1 send both P1 controls in one call on the first pass and the
                        ' P2 control on the second, each group keeping its original order.
                        If String.IsNullOrEmpty(lastName) Then ' first time
                            lastName = localInt
                            lastInst = localInstance
                            msv2.Add(cc)
                        Else
                            ' Interface name and instance are both compared without regard to
                            ' case, after trimming, so "ABC" instance "" and "abc" instance ""
                            ' form one group.
                            If lastName.ToUpper = localInt.ToUpper And lastInst.ToUpper = localInstance.ToUpper Then ' group up items for a single plugin and instance
                                msv2.Add(cc)
                            Else
                                ' hit the next plugin, save the old and get the new
                                colV.Add(cc)
                            End If
                        End If
                    Next

                    ' next, call for the first plugin
                    If msv2.Count > 0 Then
                        Try
                            ' Bit 2 of gDebug turns on timing: the elapsed milliseconds of the
                            ' plug-in call are logged before and after it.
                            If (gDebug And 2) = 2 Then
                                Dim SW As New Stopwatch
                                SW.Start()
                                WriteMon("EVENT DEBUG", Format(Now, "HH:mm:ss:ffff") & ": Sending control to plugin " & lastName)
                                ' The whole group goes to the plug-in in one SetIOMulti call; the
                                ' interface name and instance select the plug-in instance.
                                gHSPI.SetIOMulti(lastName, lastInst, msv2)
                                WriteMon("EVENT DEBUG", Format(Now, "HH:mm:ss:ffff") & ": Plugin control took " & SW.ElapsedMilliseconds.ToString & " milliseconds")

                            Else
                                gHSPI.SetIOMulti(lastName, lastInst, msv2)
                            End If
                        Catch ex As Exception
                            ' A failing plug-in is only logged, so the groups still waiting in
                            ' colV are still sent on later passes.
                            WriteMon("Error", "Exception operating devices for " & lastName & " plug-in: " & ex.Message)
                        End Try
                    End If

                    ' Both lists are emptied so msv can be refilled from the deferred controls for
                    ' the next pass.
                    msv2.Clear()
                    msv.Clear()

                    ' Nothing was deferred, so every group has been sent.
                    If colV.Count < 1 Then Exit Do

                    ' go to the next for the next plugin
                    For Each cc In colV
                        If (cc IsNot Nothing) Then msv.Add(cc)
                    Next


                Loop While msv.Count >= 1
            End If

        Catch ex As Exception
            WriteMon("Error", "Exception operating Plug-In Owned device(s): " & ex.Message)
        End Try

        ' now do the devices
        Try
            ' update virtual, incl common devices here
            If (Not colDV Is Nothing) AndAlso (colDV.Count > 0) Then
                ' Value controls for devices with no plug-in owner are applied directly to the
                ' device records here.
                For Each cc In colDV

                    If cc Is Nothing Then Continue For

                    Try
                        dv = DeviceListSync("K" & cc.Ref.ToString)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    If dv Is Nothing Then Continue For

                    ' DEVICE

                    Try
                        Dim nVal As Double
                        ' With a range, an in-range value is used as given (both ends inclusive)
                        ' and an out-of-range value is replaced by the range midpoint; example:
                        ' range 0 to 100 with value 150 gives 0 + (100 - 0) / 2 = 50.
                        If cc.Range IsNot Nothing Then
                            If (cc.ControlValue >= cc.Range.RangeStart) And (cc.ControlValue <= cc.Range.RangeEnd) Then

                                ' Do_Update is passed through so the control decides whether the
                                ' change is marked as an update.
                                UpdateValueMarkChange(dv, cc.ControlValue, cc.Do_Update)
                            Else

                                ' mark change, set status
                                nVal = cc.Range.RangeStart + (cc.Range.RangeEnd - cc.Range.RangeStart) / 2
                                UpdateValueMarkChange(dv, nVal, cc.Do_Update)
                            End If
                        Else

                            ' mark change, set status
                            UpdateValueMarkChange(dv, cc.ControlValue, cc.Do_Update)
                        End If
                    Catch ex As Exception
                        ' Only this device's change is given up; the loop goes on with the next
                        ' control.
                        If dv IsNot Nothing Then WriteMon("Error", "Exception operating virtual/common device " & DeviceName(dv) & ": " & ex.Message)
                    End Try

                    ' should we run the script with the device so that the script may check the new value and do actions on it?
                    Try
                        ' Devices whose API is Script and whose Device_Type is not 0 have their
                        ' control queued for a change script; a missing script name is logged and
                        ' no script is queued.
                        If dv.HSDeviceType IsNot Nothing AndAlso dv.HSDeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Script Then
                            If dv.HSDeviceType.Device_Type = 0 Then
                                ' nothing to do
                            Else
                                If (dv.HSScriptName IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(dv.HSScriptName.Trim)) Then
                                    colScripts.Add(cc)
                                Else
                                    WriteMon("Error", "Device " & DeviceName(dv) & " is configured to run a script when the device changes, but the ScriptName field is Nothing or empty.")
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        WriteMon("Warning", "Exception (colV) adding CAPIControl object for " & DeviceName(dv) & " to a collection to be executed: " & ex.Message)
                    End Try

                Next
                ' Status is committed once after the whole loop rather than once per device, and
                ' only when at least one value control was present.
                CommitDeviceStatusNow()

            End If
        Catch ex As Exception
            WriteMon("Error", "Exception operating virtual/common device(s): " & ex.Message)
        End Try


        ' now change the strings
        Try

            ' update device strings here
            If (Not colS Is Nothing) AndAlso (colS.Count > 0) Then


                ' String controls for devices with no plug-in owner are applied here in the same
                ' way, then committed once.
                For Each cc In colS

                    If cc Is Nothing Then Continue For

                    Try
                        dv = DeviceListSync("K" & cc.Ref.ToString)
                    Catch ex As Exception
                        dv = Nothing
                    End Try
                    If dv Is Nothing Then Continue For

                    ' DEVICE

                    If cc.ControlType = HomeSeerAPI.Enums.CAPIControlType.List_Text_from_List Then
                        ' setting the string LIST
                        Try
                            ' List_Text_from_List copies the control's whole selection array onto
                            ' the device.
                            dv.HSStringSelected = cc.ControlStringSelected
                            ' ChangedValueORString is raised only when the control asks for an
                            ' update; without it the string is stored but not flagged as changed.
                            If cc.Do_Update Then dv.ChangedValueORString = True
                        Catch ex As Exception
                            If dv IsNot Nothing Then WriteMon("Error", "Exception changing string LIST on device " & DeviceName(dv) & ": " & ex.Message)
                        End Try
                    ElseIf cc.ControlType = HomeSeerAPI.Enums.CAPIControlType.Single_Text_from_List Then
                        ' single selection from a list
                        Try
                            ' Single_Text_from_List keeps only the first selected string, e.g.
                            ' {"A","B"} becomes {"A"}; a Nothing or empty array is stored
                            ' unchanged.
                            If cc.ControlStringSelected IsNot Nothing AndAlso cc.ControlStringSelected.Length > 0 Then
                                dv.HSStringSelected = New String() {cc.ControlStringSelected(0)}
                            Else
                                dv.HSStringSelected = cc.ControlStringSelected
                            End If
                            If cc.Do_Update Then dv.ChangedValueORString = True
                        Catch ex As Exception
                            If dv IsNot Nothing Then WriteMon("Error", "Exception changing string LIST from LIST on device " & DeviceName(dv) & ": " & ex.Message)
                        End Try
                    Else
                        ' must be an ordianry string
                        Try
                            ' A Nothing ControlString is replaced by "" on the control object
                            ' itself, so the device string is never set to Nothing and the script
                            ' checks further down also see "".
                            If cc.ControlString Is Nothing Then cc.ControlString = ""
                            dv.NewDevString = cc.ControlString
                            If cc.Do_Update Then dv.ChangedValueORString = True
                        Catch ex As Exception
                            If dv IsNot Nothing Then WriteMon("Error", "Exception changing string on device " & DeviceName(dv) & ": " & ex.Message)
                        End Try
                    End If

                    ' should we run the script with the device so that the script may check the new value and do actions on it?
                    Try
                        If dv.HSDeviceType IsNot Nothing AndAlso dv.HSDeviceType.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Script Then
                            If dv.HSDeviceType.Device_Type = 0 Then
                                ' nothing to do
                            Else
                                If (dv.HSScriptName IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(dv.HSScriptName.Trim)) Then
                                    colScripts.Add(cc)
                                Else
                                    WriteMon("Error", "Device " & DeviceName(dv) & " is configured to run a script when the device changes, but the ScriptName field is Nothing or empty.")
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        WriteMon("Warning", "Exception (colS) adding CAPIControl object for " & DeviceName(dv) & " to a collection to be executed: " & ex.Message)
                    End Try


                Next
                ' Committed once for the whole string list, after all string changes of this
                ' batch.
                CommitDeviceStatusNow()

            End If
        Catch ex As Exception
            WriteMon("Error", "Exception changing string on device(s): " & ex.Message)
        End Try

        ' Change-script records are built in one pass and run in a later loop, after the button
        ' scripts.
        Dim oScript As CCRunScript
        Dim colDevRunScripts As New List(Of CCRunScript) ' queue set

        ' Both flags are reset for each control so one device's result never carries over to the
        ' next.
        Dim b_string_chng As Boolean
        Dim b_value_chng As Boolean

        Try
            b_string_chng = False
            b_value_chng = False
            If (Not colScripts Is Nothing) AndAlso (colScripts.Count > 0) Then

                ' First script pass: button scripts are skipped here and each remaining device is
                ' checked for a value or string that differs from the control.
                For Each cc In colScripts

                    If cc Is Nothing Then Continue For

                    If cc.ControlType = HomeSeerAPI.Enums.CAPIControlType.Button_Script Then Continue For

                    Try
                        dv = DeviceListSync("K" & cc.Ref.ToString)
                    Catch ex As Exception
                        dv = Nothing
                    End Try

                    b_string_chng = False
                    b_value_chng = False

                    If dv IsNot Nothing Then
                        If cc.ControlString Is Nothing Then cc.ControlString = ""
                        ' A string change needs a non-blank control string that differs from the
                        ' device string; example: device string "Open" with control string "" is
                        ' not a change, but "Closed" is.
                        If Not String.IsNullOrEmpty(cc.ControlString.Trim) AndAlso Not dv.HSdevString = cc.ControlString Then
                            b_string_chng = True
                        End If

                        ' A value change is any inequality between the device value and the
                        ' control value, e.g. 0 against 100.
                        If Not dv.HSdevValue = cc.ControlValue Then
                            b_value_chng = True
                        End If

                    End If

                    ' A device that could not be found leaves both flags False, so no record is
                    ' made for it.
                    If b_value_chng Or b_string_chng Then
                        ' does this device have a script?
                        oScript = New CCRunScript
                        oScript.dv = dv
                        oScript.StringChanged = b_string_chng
                        oScript.ValueChanged = b_value_chng
                        colDevRunScripts.Add(oScript)
                    End If

                Next

            End If
        Catch ex As Exception
            WriteMon("Error", "Exception changing string on device(s): " & ex.Message)
        End Try

        Try
            If (Not colScripts Is Nothing) AndAlso (colScripts.Count > 0) Then
                ' Second script pass: only button script controls with a non-blank label are run.
                For Each cc In colScripts
                    If cc Is Nothing Then Continue For
                    If cc.ControlType <> HomeSeerAPI.Enums.CAPIControlType.Button_Script Then Continue For
                    If cc.Label Is Nothing Then Continue For
                    If String.IsNullOrEmpty(cc.Label.Trim) Then Continue For
                    dv = Nothing
                    Try
                        dv = DeviceListSync("K" & cc.Ref.ToString)
                    Catch ex As Exception
                        dv = Nothing
                    End Try

                    If (Not dv Is Nothing) AndAlso dv.ButtonScriptsCount > 0 Then
                        Dim oScr As DeviceButtonScript = Nothing
                        Dim bExc As Boolean = False

                        Try
                            ' Button scripts are keyed by the control value as text, e.g.
                            ' ControlValue 2 looks up key "2"; a failed lookup marks the script as
                            ' not runnable.
                            oScr = dv.ButtonScripts(cc.ControlValue.ToString)
                        Catch ex As Exception
                            bExc = True
                        End Try

                        ' The chain stops at the first problem: lookup failure, no script, or a
                        ' Nothing or blank ScriptFile; when all pass, a Nothing function or
                        ' parameter is stored back as "".
                        If bExc Then
                        ElseIf oScr Is Nothing Then
                            bExc = True
                        ElseIf oScr.ScriptFile Is Nothing Then
                            bExc = True
                        ElseIf String.IsNullOrEmpty(oScr.ScriptFile.Trim) Then
                            bExc = True
                        Else
                            If oScr.ScriptFunc Is Nothing Then oScr.ScriptFunc = ""
                            If oScr.ScriptParam Is Nothing Then oScr.ScriptParam = ""
                        End If

                        If Not bExc Then
                            ' The script gets the device reference and the stored parameter; the
                            ' function name defaults to "Main" when ScriptFunc is blank.
                            Dim parms(1) As Object
                            parms(0) = dv.HSRef
                            parms(1) = oScr.ScriptParam
                            Dim s As String = "Main"
                            If Not String.IsNullOrEmpty(oScr.ScriptFunc.Trim) Then
                                s = oScr.ScriptFunc
                            End If


                            If (gDebug And 2) = 2 Then
                                Dim SW As New Stopwatch
                                SW.Start()
                                WriteMon("EVENT DEBUG", Format(Now, "HH:mm:ss:ffff") & ": Running button script " & oScr.ScriptFile)
                                ' Matched against the argument order in ACTION_SCRIPT_Handle,
                                ' button scripts are started with the single-instance and wait
                                ' flags both False.
                                TriggerRunScript(oScr.ScriptFile, False, 0, "", False, DeviceName(dv), "", -1, s, parms, 0, True)
                                WriteMon("EVENT DEBUG", Format(Now, "HH:mm:ss:ffff") & ": Running script " & oScr.ScriptFile & " took " & SW.ElapsedMilliseconds.ToString & " milliseconds")
                            Else
                                TriggerRunScript(oScr.ScriptFile, False, 0, "", False, DeviceName(dv), "", -1, s, parms, 0, True)
                            End If

                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            WriteMon("Error", "Exception Button Script on device(s): " & ex.Message)
        End Try

        ' The four-slot argument array is created once and every slot is overwritten for each
        ' device before its script is started.
        Dim parm(3) As Object

        ' Device change scripts run last, after all value, string and button script work of the
        ' batch.
        For Each rs As CCRunScript In colDevRunScripts
            If rs.dv Is Nothing Then Continue For
            ' The script name is checked again because the device may have changed since the
            ' record was made; a blank name is logged and skipped.
            If (rs.dv.HSScriptName Is Nothing) OrElse (String.IsNullOrEmpty(rs.dv.HSScriptName.Trim)) Then
                WriteMon("Error", "Device " & DeviceName(rs.dv) & " is configured to run a script when the device changes, but the ScriptName field is Nothing.")
                Continue For
            End If

            If rs.dv.HSScriptFunc Is Nothing Then rs.dv.HSScriptFunc = ""
            Try
                parm(0) = rs.dv.HSRef
                ' Records exist only when at least one flag is set, so the final Else means the
                ' string alone changed.
                If rs.ValueChanged AndAlso rs.StringChanged Then
                    parm(1) = HomeSeerAPI.Enums.DeviceScriptChange.Both
                ElseIf rs.ValueChanged Then
                    parm(1) = HomeSeerAPI.Enums.DeviceScriptChange.DevValue
                Else
                    parm(1) = HomeSeerAPI.Enums.DeviceScriptChange.DevString
                End If
                ' The device's current value and string are passed, read after the commits above.
                parm(2) = rs.dv.HSdevValue
                parm(3) = rs.dv.HSdevString

                If (gDebug And 2) = 2 Then
                    Dim SW As New Stopwatch
                    SW.Start()
                    WriteMon("EVENT DEBUG", Format(Now, "HH:mm:ss:ffff") & ": Running button script " & rs.dv.HSScriptName)
                    ' Unlike button scripts, change scripts are started with the single-instance
                    ' flag True and the device's HSScriptFunc as the function name.
                    TriggerRunScript(rs.dv.HSScriptName, True, 0, "", False, DeviceName(rs.dv), "", -1, rs.dv.HSScriptFunc, parm, 0, True)
                    WriteMon("EVENT DEBUG", Format(Now, "HH:mm:ss:ffff") & ": Running script " & rs.dv.HSScriptName & " took " & SW.ElapsedMilliseconds.ToString & " milliseconds")
                Else
                    TriggerRunScript(rs.dv.HSScriptName, True, 0, "", False, DeviceName(rs.dv), "", -1, rs.dv.HSScriptFunc, parm, 0, True)
                End If

            Catch ex As Exception
                WriteMon("Error", "Exception running script set on device " & DeviceName(rs.dv) & ", Ex=" & ex.Message)
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Sends the control definitions (CAPIControl objects) defined in 'inCC' to a plugin.
    ''' </summary>
    ''' <param name="inCC">A single HomeSeerAPI.CAPI.CAPIControl object or a collection of HomeSeerAPI.CAPI.CAPIControl objects that are to be passed to the device's plugin.</param>
    ''' <param name="LogIt"></param>
    ''' <remarks>Add a calls to this function from the engine to have HS "do things" with the device when it changes
    ''' YOU MUST DO THE WORK IN SetIOMulti() OF ANY PLUG-IN THAT THE DEVICE BELONGS TO</remarks>
    Friend Sub ControlDevice(inCC As Object, LogIt As Boolean)
        ' Same as the three-argument form with no source text for the log.
        ControlDevice(inCC, LogIt, "")
    End Sub

    ''' <summary>
    ''' Sends the control definitions (CAPIControl objects) defined in 'inCC' to a plugin.
    ''' </summary>
    ''' <param name="inCC">A single HomeSeerAPI.CAPI.CAPIControl object or a collection of HomeSeerAPI.CAPI.CAPIControl objects that are to be passed to the device's plugin.</param>
    ''' <param name="LogIt">Adds the changes to the log if set to true.</param>
    ''' <param name="From">Text that will be added to the log if passes</param>
    ''' <remarks>Add a calls to this function from the engine to have HS "do things" with the device when it changes
    ''' YOU MUST DO THE WORK IN SetIOMulti() OF ANY PLUG-IN THAT THE DEVICE BELONGS TO</remarks>
    Public Sub ControlDevice(inCC As Object, LogIt As Boolean, From As String)
        ' From is made "" so the log text built below never has to handle Nothing.
        If String.IsNullOrEmpty(From) Then From = ""
        If inCC Is Nothing Then Exit Sub

        Dim colCC As List(Of CAPI.CAPIControl) = Nothing
        Dim cc As HomeSeerAPI.CAPI.CAPIControl = Nothing

        Dim colAdditional As New List(Of CAPI.CAPIControl)

        ' A single control is wrapped in a new list; if its device names a linked device, the
        ' linked device's control for the same ControlValue is also queued.
        If TypeOf inCC Is HomeSeerAPI.CAPI.CAPIControl Then
            colCC = New List(Of CAPI.CAPIControl)

            cc = DirectCast(inCC, HomeSeerAPI.CAPI.CAPIControl)
            colCC.Add(cc)

            ' see if the device is part of a linked set
            Dim dv As DeviceClass = Nothing
            Dim dv2 As DeviceClass = Nothing
            ' An HSLinkedDevice of 0 means the device is not linked.
            dv = GetDeviceByRef(cc.Ref)
            If (dv IsNot Nothing) AndAlso (dv.HSLinkedDevice <> 0) Then
                dv2 = GetDeviceByRef(dv.HSLinkedDevice)
                ' we might be good to control the other linked device
                Dim cc2 As CAPI.CAPIControl = GetCCByValue(dv2, cc.ControlValue)
                ' Linked controls go into colAdditional before the loop below appends the
                ' originals, so each linked device is controlled ahead of the device that was
                ' asked for.
                If cc2 IsNot Nothing Then
                    colAdditional.Add(cc2)
                End If
            End If

        ElseIf TypeOf inCC Is List(Of HomeSeerAPI.CAPI.CAPIControl) Then
            ' A list is used directly and every control in it gets the same linked-device check;
            ' any other argument type leaves colCC as Nothing and the method returns without
            ' queuing.
            colCC = DirectCast(inCC, List(Of HomeSeerAPI.CAPI.CAPIControl))

            Dim dv As DeviceClass = Nothing
            Dim dv2 As DeviceClass = Nothing
            ' check the list for any linked devices
            For Each cc In colCC
                If cc Is Nothing Then Continue For
                dv = GetDeviceByRef(cc.Ref)
                If (dv IsNot Nothing) AndAlso (dv.HSLinkedDevice <> 0) Then
                    dv2 = GetDeviceByRef(dv.HSLinkedDevice)
                    ' we might be good to control the other linked device
                    Dim cc2 As CAPI.CAPIControl = GetCCByValue(dv2, cc.ControlValue)
                    If cc2 IsNot Nothing Then
                        colAdditional.Add(cc2)
                    End If
                End If
            Next

        End If

        If colCC Is Nothing Then Exit Sub
        If colCC.Count < 1 Then Exit Sub
        Dim devt As DeviceClass = Nothing

        ' Each non-Nothing control is added to the batch whether or not logging is asked for; with
        ' LogIt a control whose device is missing is still queued, only not logged.
        For Each ccT In colCC
            If ccT IsNot Nothing Then
                If LogIt Then
                    Dim dvt As DeviceClass = Nothing

                    Try
                        dvt = CType(DeviceListSync("K" & ccT.Ref.ToString), DeviceClass)
                    Catch ex As Exception
                        dvt = Nothing
                    End Try
                    colAdditional.Add(ccT)

                    If dvt Is Nothing Then Continue For
                    Dim froms As String = ""
                    If From <> "" Then froms = " by/from: " & From

                    ' The debug status line is written only when the fStatus_Changes bit is set in
                    ' gDebug, independent of OKToLog.
                    If (gDebug And EventDebug.fStatus_Changes) = EventDebug.fStatus_Changes Then
                        fDEBUG_STATUS_CHANGE("Device: " & DeviceName(dvt, True) & " to " & ccT.Label & " (" & ccT.ControlValue.ToString & ")" & IIf(StringIsNullOrEmpty(From), "", froms))
                    End If

                    ' OKToLog decides per device; button scripts log as "Execute Script", color
                    ' pickers log their ControlString, and all others log label and value.
                    If OKToLog(dvt) Then
                        If ccT.ControlType = HomeSeerAPI.Enums.CAPIControlType.Button_Script Then
                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Device Control: " & DeviceName(dvt, True) & " to " & ccT.Label & " (Execute Script)" & IIf(StringIsNullOrEmpty(From), "", froms), dvt.HSRef)
                        ElseIf ccT.ControlType = HomeSeerAPI.Enums.CAPIControlType.Color_Picker Then
                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Device Control: " & DeviceName(dvt, True) & " to color " & ccT.ControlString & IIf(StringIsNullOrEmpty(From), "", froms), dvt.HSRef)
                        Else
                            WriteMon(HomeSeer.PluginSdk.Logging.ELogType.Info, "HomeSeer", "Device Control: " & DeviceName(dvt, True) & " to " & ccT.Label & " (" & ccT.ControlValue.ToString & ")" & IIf(StringIsNullOrEmpty(From), "", froms), dvt.HSRef)
                        End If
                    End If
                Else
                    colAdditional.Add(ccT)
                End If
            End If
        Next

        ' The batch queued is the new colAdditional list, not the caller's list, so later changes
        ' to the caller's list do not reach the worker.
        If (gDebug And 2) = 2 Then fDEBUG_EVENTS(Now.ToString("HH:mm:ss:ffff") & " Queuing Exec Action(s) - count is " & colAdditional.Count.ToString & " Queue size is: " & ExecQ.Count.ToString)
        ' The method returns right after queuing; the controls are applied later on the worker
        ' thread.
        ExecQ.Enqueue(colAdditional)
        AREV_EXEC_EV.Set()

    End Sub


#End Region

    ''' <summary>
    ''' Executes the specified event actions in a thread. NO LOCKING REQUIRED
    ''' </summary>
    ''' <param name="ev"></param>
    ''' <param name="eva"></param>
    ''' <param name="host"></param>
    ''' <param name="ref_time"></param>
    ''' <param name="voice_command"></param>
    ''' <param name="CalledFrom"></param>
    ''' <param name="Phone_Line"></param>
    ''' <param name="force_thread"></param>
    ''' <remarks></remarks>
    Friend Function EventActionExec(ByRef ev As EventClass, ByRef eva As EvAct_BASE, host As String, ref_time As Date, voice_command As String, ByRef CalledFrom As String, ByRef UName As String, Phone_Line As Integer, Optional ByRef URights As Integer = -1, Optional force_thread As Boolean = False) As Boolean
        ' Returns True only for ADDON_ACTION_TYPE; every other action, whether it worked or
        ' failed, returns False, so the result does not report success.
        Dim bExit As Boolean = False
        If ev Is Nothing Then Return bExit
        If eva Is Nothing Then Return bExit

        Dim evName As String
        Dim evActName As String
        Dim oEvACT_Plugin As EvACT_PLUGIN

        ' A disabled action is skipped with no log entry.
        If eva.MiscCheck(evActMISC.ActionDisabled) Then Return bExit

        ' For an enabled event, the incomplete-configuration message is held back per event: first
        ' call logs and stores the time, calls within five minutes are silent, the first call
        ' after that removes the entry without logging, and the next call logs again.
        If eva.ActionConfigured = False Then
            If ev.MiscCheck(evMISC.Event_Disabled) = False Then
                ' errors notfiy user of the problem just once -also server -not client
                SyncLock NotConfiguredLog
                If Not NotConfiguredLog.ContainsKey(ev.evRef) Then
                    WriteMon("Event", "Event " & EventName(ev) & ", Action of " & eva.ActionName & " could not be carried out because its configuration is not complete.")
                    Try
                        NotConfiguredLog.Add(ev.evRef, Now)
                    Catch
                    End Try
                Else
                    Try
                        Dim dt As Date = NotConfiguredLog.Item(ev.evRef)
                        If Now > dt.AddMinutes(5) Then
                            NotConfiguredLog.Remove(ev.evRef) ' only log every 5 minutes
                        End If
                    Catch
                    End Try
                End If
                End SyncLock
            End If
            Return bExit
        End If

        ' These parameters are ByRef, so making Nothing into "" also changes the caller's
        ' variables.
        If voice_command Is Nothing Then voice_command = ""
        If CalledFrom Is Nothing Then CalledFrom = ""
        If UName Is Nothing Then UName = ""
        evName = EventName(ev.evRef)
        ' Action name for error messages, e.g. RUN_EVENT becomes "RUN EVENT".
        evActName = eva.Action_Type.ToString.Replace("_", " ")

        Try

            ' An action with no event reference takes its event's, so the handlers that look up
            ' their event through eva.evRef find it.
            If eva.evRef < 1 Then eva.evRef = ev.evRef

            ' Each Case casts the base action to its concrete type by implicit conversion; a
            ' mismatched object raises an exception that is logged below, and handler return
            ' values are not used.
            Select Case eva.Action_Type
                Case ACTION_TYPE.LAUNCH_APPLICATION
                    Dim eventactionLaunch As EvACT_LAUNCH = eva
                    ACTION_LAUNCH_APP_Handle(eventactionLaunch)

                Case ACTION_TYPE.CHANGE_AUDIO
                    Dim eventactionChangeAudio As EvACT_CHANGE_AUDIO = eva
                    ACTION_CHANGE_AUDIO_Handle(eventactionChangeAudio)

                Case ACTION_TYPE.COUNTER
                    Dim eventactionCounter As EvACT_COUNTER = eva
                    ACTION_COUNTER_Handle(eventactionCounter)

                Case ACTION_TYPE.PLUGIN
                    oEvACT_Plugin = eva
                    oEvACT_Plugin.Handle(voice_command, Phone_Line)

                Case ACTION_TYPE.SEND_EMAIL
                    Dim eventactionEmail As EvACT_SEND_EMAIL = eva
                    ACTION_SEND_EMAIL_Handle(eventactionEmail)

                Case ACTION_TYPE.CANCEL_EVENT
                    Dim eventactionCancel As EvACT_CANCEL_EVENT = eva
                    ACTION_CANCEL_EVENT_Handle(eventactionCancel)

                Case ACTION_TYPE.PLAY_WAV_FILE
                    Dim eventactionPlayWav As EvACT_PLAYAUDIOFILE = eva
                    ACTION_WAVE_FILE_Handle(eventactionPlayWav, Phone_Line)

                Case ACTION_TYPE.RUN_GLOBAL_ACTIONS
                    Dim eventactionRunGroupActions As EvACT_GLOBAL_ACTIONS = eva
                    ' Global actions call EventActionExec again for each action of the event's
                    ' group, with the same host, time, caller and user data.
                    ACTION_GLOBAL_ACTIONS_Handle(eventactionRunGroupActions, host, ref_time, voice_command, CalledFrom, UName, URights, Phone_Line)

                Case ACTION_TYPE.WAIT
                    Dim eventactionWait As EvACT_WAIT = eva
                    ACTION_WAIT_Handle(eventactionWait)

                Case ACTION_TYPE.RUN_SCRIPT
                    Dim eventactionScript As EvACT_SCRIPT = eva
                    ACTION_SCRIPT_Handle(eventactionScript, Phone_Line, host, CalledFrom, UName, URights)

                Case ACTION_TYPE.SPEAK
                    Dim eva_sp As EvACT_SPEAK = eva
                    ACTION_SPEAK_Handle(eva_sp)

                Case ACTION_TYPE.TIMER
                    Dim eva_ti As EvACT_TIMER = eva
                    ACTION_TIMER_Handle(eva_ti, ref_time)

                Case ACTION_TYPE.RUN_EVENT
                    Dim eva_re As EvACT_RUN_EVENT = eva
                    ' force_thread is passed on only to the run-event handler, where it forces the
                    ' target event onto the thread pool.
                    ACTION_RUN_EVENT_Handle(eva_re, ref_time, voice_command, Phone_Line, host, force_thread)

                Case ACTION_TYPE.REMOVE_DELAYED_EV
                    Dim eva_rmde As EvACT_REM_DEL_EVENT = eva
                    ACTION_REMOVE_DELAYED_EV_Handle(eva_rmde)

                Case ACTION_TYPE.DEVICE
                    Dim eva_dv As EvACT_DEVICE = eva
                    ACTION_DEVICE_Handle(eva_dv, voice_command, Phone_Line, host)
                Case ACTION_TYPE.REMOVE_DELAYED_DV
                    Dim eva_rd As EvACT_REM_DEL_DEVICE = eva
                    ACTION_REMOVE_DELAYED_DV_Handle(eva_rd)
                Case ACTION_TYPE.EMAIL_COMMAND
                    Dim eva_ea As EvACT_eMail_COMMAND = eva
                    ACTION_EMAIL_COMMAND_Handle(eva_ea)
                Case ACTION_TYPE.RECORD_VIDEO  'Record Video
                    Dim eva_cc As EvACT_RECORD_VIDEO = eva
                    ACTION_RECORD_VIDEO_Handle(eva_cc)
                Case ACTION_TYPE.NOTIFICATION
                    Dim eva_n As EvACT_NOTIFICATION = eva
                    ACTION_NOTIFICATION_Handle(eva_n)
                Case ACTION_TYPE.ADDON_ACTION_TYPE
                    ' Add-on actions are not run here; the True result is the only signal given to
                    ' the caller.
                    bExit = True
                Case Else
                    WriteMon("ERROR", "Event Action Exec: Unhandled event action = " & eva.Action_Type.ToString & " from " & evName)
            End Select
        Catch exta As ThreadAbortException
        Catch ex As Exception
            ' an empty search group, for example, will cause a NullReferenceException
            WriteMon("Error", "Exception handling event action " & evActName & " for event " & evName & ": " & ex.Message)
        End Try
        Return bExit
    End Function

    ''' <summary>
    ''' Blocks the calling thread for WaitPeriod by sleeping 1 ms at a time until the clock reaches
    ''' the end time; a zero or negative period returns True at once.
    ''' </summary>
    Public Function ACTION_WAIT_Handle(ByRef eva As EvACT_WAIT) As Boolean

        Dim eventactionWait As EvACT_WAIT = eva

        Dim oEvent As EventClass = Nothing
        Try
            oEvent = EventManager.GetEvent(eventactionWait.evRef)
        Catch
            oEvent = Nothing
        End Try

        Try
            Dim dt_end As DateTime

            If eventactionWait.WaitPeriod.TotalSeconds > 0 Then
                ' Example: with WaitPeriod 30 s started at 10:00:00, the loop ends at the first
                ' check at or after 10:00:30.
                dt_end = Now.Add(eventactionWait.WaitPeriod)

                Do
                    Thread.Sleep(1)
                Loop Until Now >= dt_end
            End If

        Catch ex As Exception
            ' Only a failure inside the wait gives False, logged to the event debug output rather
            ' than the main log.
            fDEBUG_EVENTS("Error with the WAIT action on event " & EventName(eventactionWait.evRef) & ": " & ex.Message)
            Return False
        End Try

        eventactionWait = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Speaks a string, or each line of a file, through gSpeech; the owning event must exist, and a
    ''' disabled event speaks without logging.
    ''' </summary>
    Public Function ACTION_SPEAK_Handle(ByRef eva As EvACT_SPEAK) As Boolean

        Dim eventactionSpeak As EvACT_SPEAK = eva

        Dim oEvent As EventClass = Nothing
        Try
            oEvent = EventManager.GetEvent(eventactionSpeak.evRef)
        Catch
            oEvent = Nothing
        End Try

        If oEvent Is Nothing Then
            WriteMon("Error", "Could not find the event referenced with evRef=" & eventactionSpeak.evRef.ToString & ", cannot process Speak action.")
            Return False
        End If
        Dim bLog As Boolean = True
        If oEvent.MiscCheck(evMISC.Event_Disabled) Then
            bLog = False
        End If

        Try
            Dim all_audio As Boolean = True

            ' all_audio is True when speaker clients are listed, and then speech goes only to
            ' those clients.
            If Not eventactionSpeak.SCList Is Nothing AndAlso eventactionSpeak.SCList.Count > 0 Then
                all_audio = True
            Else
                all_audio = False
            End If

            If Not all_audio Then
                ' File mode speaks each non-blank line as its own call, sent to "*:*";
                ' single-string mode with no client list passes "".
                If eventactionSpeak.SpeakFile Then
                    Dim SpeakThis() As String = eventactionSpeak.GetSpeakFileContents
                    If Not SpeakThis Is Nothing AndAlso SpeakThis.Count > 0 Then
                        For Each SpLine As String In SpeakThis
                            If SpLine Is Nothing Then Continue For
                            If String.IsNullOrEmpty(SpLine.Trim) Then Continue For
                            gSpeech.speakdev(0, SpLine, eventactionSpeak.audio_wait, "*:*", bLog, False)
                        Next
                    End If
                Else
                    gSpeech.speakdev(0, eventactionSpeak.speak_string, eventactionSpeak.audio_wait, "", bLog, False)
                End If
            Else
                Dim sc As String = ""
                For Each item As clsSpeakerClientInfo In eventactionSpeak.SCList
                    If item Is Nothing Then Continue For
                    If String.IsNullOrEmpty(sc) Then
                        ' Clients are joined as host:instance pairs with commas, e.g. hosts H1 and
                        ' H2 with instances 1 and 2 give "H1:1,H2:2".
                        sc = item.Host.Trim & ":" & item.Instance.Trim
                    Else
                        sc = sc & "," & item.Host.Trim & ":" & item.Instance.Trim
                    End If
                Next

                If eventactionSpeak.SpeakFile Then
                    Dim SpeakThis() As String = eventactionSpeak.GetSpeakFileContents
                    If Not SpeakThis Is Nothing AndAlso SpeakThis.Count > 0 Then
                        For Each SpLine As String In SpeakThis
                            If SpLine Is Nothing Then Continue For
                            If String.IsNullOrEmpty(SpLine.Trim) Then Continue For
                            gSpeech.speakdev(0, SpLine, eventactionSpeak.audio_wait, sc, bLog, False)
                        Next
                    End If
                Else
                    gSpeech.speakdev(0, eventactionSpeak.speak_string, eventactionSpeak.audio_wait, sc, bLog, False)
                End If

            End If

        Catch ex As Exception
            WriteMon("Error", "Exception processing SPEAK action in event " & EventName(eventactionSpeak.evRef) & ": " & ex.Message)
            Return False

        End Try
        eventactionSpeak = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Finds the named timer, applies start, stop, resume or reset to it at the current time, and
    ''' queues a timer trigger evaluation so events watching that timer are checked again.
    ''' </summary>
    Public Function ACTION_TIMER_Handle(ByRef eva As EvACT_TIMER, TimeVal As DateTime) As Boolean
        Dim eventactionTimer As EvACT_TIMER = eva

        Dim T As clsTIMER = Nothing
        Try
            T = EventManager.TimerGet(eventactionTimer.TimerName)
        Catch
            T = Nothing
        End Try

        If T Is Nothing Then
            WriteMon("Error", "in TIMER ACTION performing action " & eventactionTimer.TimerAction.ToString & " on timer " & eventactionTimer.TimerName & " the timer specified in the action does not exist or could not be found.")
            Return False
        End If

        ' The TimeVal argument is ByVal and is overwritten with Now, so the time passed in is
        ' never used.
        TimeVal = Now
        Dim ret_val As Boolean = True

        Try
            Select Case eventactionTimer.TimerAction
                Case EvACT_TIMER.TIMER_ACTION_TYPE.RESET_TO_VALUE
                    ' Resets to the configured value, then queues the evaluation with the same
                    ' time used for the reset.
                    T.T_ResetTo(eventactionTimer.TimerActionResetTo, TimeVal)

                    TriggerEval(TimeVal, eventactionTimer.TimerName)
                Case EvACT_TIMER.TIMER_ACTION_TYPE.RESUME
                    T.T_Resume(TimeVal)
                    TriggerEval(TimeVal, eventactionTimer.TimerName)
                Case EvACT_TIMER.TIMER_ACTION_TYPE.STOP
                    T.T_Stop(TimeVal)
                    TriggerEval(TimeVal, eventactionTimer.TimerName)
                Case EvACT_TIMER.TIMER_ACTION_TYPE.START
                    T.T_Start_Restart(TimeVal)
                    TriggerEval(TimeVal, eventactionTimer.TimerName)
                Case Else
                    WriteMon("Warning", "Invalid/Unknown TIMER ACTION for timer " & eventactionTimer.TimerName & " in event " & EventName(eventactionTimer.evRef))
                    ' An unknown action is logged and returns False without touching the timer.
                    ret_val = False
            End Select

        Catch ex As Exception
            WriteMon("Error", "Exception in TIMER ACTION performing action " & eventactionTimer.TimerAction.ToString & " on timer " & eventactionTimer.TimerName & _
                     ": " & ex.Message)
            ret_val = False
        End Try


        Return ret_val

    End Function
    ''' <summary>
    ''' Builds a timer evaluation record with the action's time and timer name and queues it through
    ''' TriggerEvalEnqueue with False as the second argument, the same as the counter overload.
    ''' </summary>
    Private Sub TriggerEval(TimeVal As DateTime, TimerName As String)
        Dim tr As New clsEventTriggerEval_TIMER
        tr.TimeVal = TimeVal
        tr.TimerName = TimerName
        TriggerEvalEnqueue(tr, False)
    End Sub


    ''' <summary>
    ''' Fills in defaults for a blank subject, body and recipient, replaces "$ip" in the body with
    ''' this host's IPv4 address, and passes the values on to gSendEmail; only an exception gives
    ''' False.
    ''' </summary>
    Public Function ACTION_SEND_EMAIL_Handle(ByRef eva As EvACT_SEND_EMAIL) As Boolean

        Dim eventactionEmail As EvACT_SEND_EMAIL = eva

        Try
            Dim msub As String = ""
            Dim mbody As String = ""
            Dim myip As String = ""
            Dim hostname As String = ""
            Dim msg_to As String = ""
            Dim msg_from As String = ""

            ' Every Nothing field is changed to "" on the stored action itself, so later runs also
            ' see "".
            If eventactionEmail.email_attachment Is Nothing Then eventactionEmail.email_attachment = ""
            If eventactionEmail.email_body Is Nothing Then eventactionEmail.email_body = ""
            If eventactionEmail.email_subject Is Nothing Then eventactionEmail.email_subject = ""
            If eventactionEmail.email_to Is Nothing Then eventactionEmail.email_to = ""
            If eventactionEmail.email_cc Is Nothing Then eventactionEmail.email_cc = ""
            If eventactionEmail.email_bcc Is Nothing Then eventactionEmail.email_bcc = ""

            If eventactionEmail.email_from Is Nothing Then eventactionEmail.email_from = ""

            msub = eventactionEmail.email_subject
            ' A blank or whitespace-only subject or body uses the global default, so a configured
            ' " " behaves like an empty field.
            If String.IsNullOrEmpty(msub.Trim) Then
                msub = gSMTPDefSubj
            End If

            mbody = eventactionEmail.email_body
            If String.IsNullOrEmpty(mbody.Trim) Then
                mbody = gSMTPDefMess
            End If


            ' The "$ip" test ignores case; the host's addresses are resolved through DNS only when
            ' the body contains it.
            If mbody.ToLower.Contains("$ip") Then
                Dim host As IPHostEntry
                host = Dns.GetHostEntry(Dns.GetHostName())
                myip = GetIPv4_6(host, Sockets.AddressFamily.InterNetwork).ToString.Trim
                mbody = FindReplace(mbody, "$ip", myip)
            End If

            If String.IsNullOrEmpty(eventactionEmail.email_to.Trim) Then
                ' A blank To falls back to the global default recipient; a given To is trimmed.
                msg_to = gSMTPTo
            Else
                msg_to = eventactionEmail.email_to.Trim
            End If

            gSendEmail.ap(msg_to, eventactionEmail.email_from, msub, mbody, eventactionEmail.email_cc, eventactionEmail.email_bcc, eventactionEmail.email_attachment)

        Catch ex As Exception
            WriteMon("Error", "Event " & EventName(eventactionEmail.evRef) & " failed to send email: " & ex.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Decides whether the script text is an immediate command or an existing script file, logs the
    ''' run when the event allows it, then starts it through TriggerRunScript with the action's wait
    ''' and single-instance flags.
    ''' </summary>
    Public Function ACTION_SCRIPT_Handle(ByRef eva As EvACT_SCRIPT, Phone_Line As Integer, host As String, CalledFrom As String, UName As String, URights As Integer) As Boolean
        Dim IsImmCmd As Boolean = False
        Dim IsCmdFile As Boolean = False

        Dim eventactionScript As EvACT_SCRIPT = eva

        ' Text starting with "&" after trimming is an immediate command; method and parameters are
        ' cleared on the stored action for that case.
        If Not eventactionScript.mvarScript Is Nothing AndAlso Not String.IsNullOrEmpty(eventactionScript.mvarScript.Trim) AndAlso eventactionScript.mvarScript.Trim.StartsWith("&") Then
            IsImmCmd = True
            IsCmdFile = False
            eventactionScript.mvarMethod = ""
            eventactionScript.mvarParams = ""
        ElseIf Not eventactionScript.mvarScript Is Nothing AndAlso Not String.IsNullOrEmpty(eventactionScript.mvarScript.Trim) Then
            ' A file counts if the trimmed text exists as a path, or if the untrimmed text exists
            ' under the scripts folder of gExePath.
            If IO.File.Exists(eventactionScript.mvarScript.Trim) Then
                IsCmdFile = True
            Else
                If IO.File.Exists(FixPath(gExePath & "\scripts\" & eventactionScript.mvarScript)) Then
                    IsCmdFile = True
                End If
            End If
        End If

        Dim nRetDevValOfScript As Object

        Dim oEvent As EventClass = Nothing
        Try
            oEvent = EventManager.GetEvent(eventactionScript.evRef)
        Catch
            oEvent = Nothing
        End Try

        ' Neither an immediate command nor an existing file: the action is logged as not valid and
        ' returns False.
        If IsImmCmd = False And IsCmdFile = False Then
            WriteMon("Event Error", "Event (" & oEvent.Name & ") action Run Script could not be completed - action does not have a valid script file or immediate command.")
            Return False
        End If

        ' EvLog picks whether to log; the wording shows waiting, immediate or background mode.
        If EvLog(oEvent) Then
            If eventactionScript.script_wait Then
                WriteMon("Event", "Running script and waiting (" & oEvent.Name & "): " & eventactionScript.Script)
            Else
                If IsImmCmd Then
                    WriteMon("Event", "Running script statement immediately (" & oEvent.Name & "): " & eventactionScript.Script)
                Else
                    WriteMon("Event", "Running script in background (" & oEvent.Name & "): " & eventactionScript.Script)
                End If
            End If
        End If


        ' Arguments in order: script, single instance, phone line, host, wait, caller, user,
        ' rights, method, parameters, event reference, True; the method returns True once this
        ' call returns.
        nRetDevValOfScript = TriggerRunScript(eventactionScript.Script, eventactionScript.script_single_instance, Phone_Line, host, eventactionScript.script_wait, CalledFrom, UName, URights, eventactionScript.mvarMethod, eventactionScript.mvarParams, eventactionScript.evRef, True)
        eventactionScript = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Runs another event: at once, after a delay through a generated one-shot event, or only if
    ''' that event's triggers and conditions currently hold. It refuses to run the calling event
    ''' itself.
    ''' </summary>
    Public Function ACTION_RUN_EVENT_Handle(ByRef eva As EvACT_RUN_EVENT, ByRef ref_time As Date, ByRef voice_command As String, Phone_Line As Integer, ByRef host As String, force_thread As Boolean) As Boolean

        Dim bExists_eventtorun As Boolean = False
        Dim ev As EventClass = Nothing
        Dim evnow As EventClass = Nothing
        Dim ev_to_run As EvACT_RUN_EVENT = Nothing
        Dim et As DateTime
        Dim ett As EvTrig_TIME

        Dim eventactionRunEv As EvACT_RUN_EVENT = eva

        bExists_eventtorun = False
        Try
            ev = EventManager.GetEvent(eventactionRunEv.run_event_ref)
            If ev IsNot Nothing Then bExists_eventtorun = True
        Catch
            bExists_eventtorun = False
        End Try

        ' The target event must exist; a missing one is logged and gives False.
        If Not bExists_eventtorun Then
            WriteMon("Error", "Running event: " & EventName(eventactionRunEv.evRef) & ".  Event to be run was not found: " & eventactionRunEv.run_event_ref.ToString)
            Return False
        End If

        Try
            evnow = EventManager.GetEvent(eventactionRunEv.evRef)
        Catch
            evnow = Nothing
        End Try

        ' The calling event must also still exist; if not, the method returns False without a log
        ' entry.
        If evnow Is Nothing Then
            ' it was deleted before we could run
            Return False
        End If

        Try
            ' Self-run check by group and name, both without regard to case; no group counts as ""
            ' so two ungrouped events with the same name also match.
            If If(evnow.EvGroup Is Nothing, "", evnow.EvGroup.Group.ToLower) = If(ev.EvGroup Is Nothing, "", ev.EvGroup.Group.ToLower) And evnow.Name.ToLower = ev.Name.ToLower Then
                WriteMon("Warning", "Event cannot have an action to run itself, action to run event " & ev.Name & " aborted.")
                Return False
            End If

            ' A delay of more than zero seconds builds a one-shot event in the "Delayed Events"
            ' group with a time trigger at now plus the delay and a single action that runs the
            ' target.
            If eventactionRunEv.Delay_Time.TotalSeconds > 0 Then
                Dim eve As New EventClass
                eve.evRef = EventManager.GenEvRef

                ev_to_run = New EvACT_RUN_EVENT
                ett = New EvTrig_TIME
                ' Example: a 90 s delay at 12:00:00 gives a trigger time of 12:01:30.
                et = Now.Add(eventactionRunEv.Delay_Time)

                ett.TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.Time
                ett.ev_time = et

                Dim bct As Boolean = ett.TriggerConfigured

                ' The new event is flagged as delayed and stay-condition disabled, copies the
                ' calling event's disabled flag, and is marked as arrived during catch-up when
                ' gCatchingUp is set.
                eve.Misc_Set(evMISC.evDelayedEvent)
                If evnow.MiscCheck(evMISC.Event_Disabled) = True Then eve.Misc_Set(evMISC.Event_Disabled)
                eve.Misc_Set(evMISC.Stay_Condition_Disabled)
                If gCatchingUp Then
                    eve.Misc_Set(evMISC.CatchUpTrigArrived)
                End If

                Dim evg As EventGroup = Nothing
                Try
                    evg = EventManager.GetEvGroup("Delayed Events")
                Catch ex As Exception
                    evg = Nothing
                End Try
                ' The "Delayed Events" group is created on first use; a failure to add it is
                ' ignored and the event still gets the new group's reference.
                If evg Is Nothing Then
                    evg = New EventGroup
                    evg.Group = "Delayed Events"
                    Try
                        EventManager.AddGroup(evg)
                    Catch ex As Exception
                    End Try
                End If

                If evg IsNot Nothing Then eve.SetEvGroup = evg.Ref
                If Not EventManager Is Nothing Then EventManager.EvGroupChangeCheck(eve, "")

                ' Named after the target with " (Delayed Event)" appended and made unique;
                ' ACTION_REMOVE_DELAYED_EV_Handle finds delayed events by that text.
                eve.Name = EventManager.MakeNameUnique(ev.Name & " (Delayed Event)")

                ' The generated action points at the target, keeps the condition-check setting,
                ' and belongs to the new event as its first action.
                ev_to_run.run_event_ref = ev.evRef
                ev_to_run.Check_Conditions = eventactionRunEv.Check_Conditions
                ev_to_run.evRef = eve.evRef
                ev_to_run.Action_Order = 0

                eve.Triggers.Add(ett, 0)
                eve.ConditionalActions(0).Add(ev_to_run)

                EventManager.AddEvent(eve, True)

                ' The generated event is added to the event manager and then stored in the
                ' configuration database, so it is kept across restarts until it is removed.
                AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.dbConfigAdd, eve, 0)

                Return True
            End If

            ' With Check_Conditions the target runs only if, for at least one main trigger, the
            ' global conditions hold and TriggerEval_REMAINING returns True for that trigger's
            ' group.
            If eventactionRunEv.Check_Conditions Then
                Dim coll_trig As EvTrig_BASE() = Nothing

                Try
                    coll_trig = ev.Triggers.GetAllMains
                Catch
                    coll_trig = Nothing
                End Try

                ' If the target's main triggers cannot be read, the check is skipped and the
                ' target runs.
                If Not coll_trig Is Nothing Then
                    Dim match As Boolean = False

                    For Each oTrig As EvTrig_BASE In coll_trig
                        If Not CheckGlobalConditions(ev, Now) Then Continue For

                        Dim trg As Boolean = TriggerEval_REMAINING(Now, ev, oTrig.TriggerGroupID)
                        If trg Then
                            match = True
                            Exit For
                        End If
                    Next

                    ' Unmatched conditions skip the run but still return True, so the skip is not
                    ' counted as a failure.
                    If Not match Then ' no trigger set  matches the trigger in the event
                        If EvLog(evnow) Then WriteMon("Event", "'Run Event' action execution skipped, the conditions applied were not met: " & EventName(ev))
                        Return True
                    End If

                End If
            End If

            ' A default Date, i.e. Nothing, or Date.MaxValue becomes Now; the parameter is ByRef,
            ' so the caller sees the new value.
            If ref_time = Nothing Then ref_time = Now
            If ref_time = Date.MaxValue Then ref_time = Now

            ' do not run self (endless loop possibility)
            If Not evnow.evRef = ev.evRef Then

                Dim ei As New Scheduler.Classes.EventItem(ev.evRef, ref_time, host, voice_command, Phone_Line)

                ' The thread pool is used when forced, when the target contains a WAIT action, or
                ' when RunInSequence is off; items queued there are processed with True.
                If force_thread Or EventContainsWaitAction(ei) Or (Not (eventactionRunEv.RunInSequence)) Then
                    fDEBUG_THREADPOOL("Launching thread from Event Run Handle ei.evref: " & ei.evref.ToString)
                    ThreadPool.QueueUserWorkItem(Sub(state) ProcessEventItem(CType(state, Scheduler.Classes.EventItem), True), ei)
                Else
                    ' This branch is reached only when RunInSequence is on, so bSeq always ends up
                    ' False and the target is processed inline on this thread.
                    Dim bSeq As Boolean = True
                    If eventactionRunEv.RunInSequence Then bSeq = False
                    ProcessEventItem(ei, bSeq)
                End If
            End If

            Return True

        Catch ex As Exception
            WriteMon("Error", "Event " & evnow.Name & " action to run an event failed: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the delayed copies of an event: every other event whose name contains the target's
    ''' name and "(delayed event)", both without regard to case, is removed from the database and
    ''' from the event manager.
    ''' </summary>
    Public Function ACTION_REMOVE_DELAYED_EV_Handle(ByRef eva As EvACT_REM_DEL_EVENT) As Boolean

        Dim eventactionRemDelEv As EvACT_REM_DEL_EVENT = eva

        Dim ev As EventClass = Nothing
        Dim evnow As EventClass = Nothing

        Dim eventname_to_compare As String = ""

        Dim oneventaction As Boolean = False

        Dim colev As New Collection

        Try
            ev = EventManager.GetEvent(eventactionRemDelEv.evRef_Remove)
            eventname_to_compare = ev.Name
        Catch
            ev = Nothing
        End Try

        ' The event whose delayed copies are wanted must still exist.
        If ev Is Nothing Then
            WriteMon("Error", "Running event. Event not found")
            Return False
        End If

        Try
            evnow = EventManager.GetEvent(eventactionRemDelEv.evRef)
        Catch
            evnow = Nothing
        End Try

        If evnow Is Nothing Then
            ' it was deleted before we could run
            Return False
        End If

        Try

            Dim evl As List(Of EventClass) = EventManager.GetEvents("All Groups", "All Types")
            If evl IsNot Nothing Then
                If evl.Count > 0 Then
                    For Each ev In evl
                        If ev Is Nothing Then Continue For
                        If ev.evRef = eventactionRemDelEv.evRef_Remove Then Continue For

                        ' Name match is by substring, so for target "Porch" both "Porch (Delayed
                        ' Event)" and "Back Porch (Delayed Event)" are removed.
                        If ev.Name.ToLower.Contains(eventname_to_compare.ToLower) Then
                            If ev.Name.ToLower.Contains("(delayed event)") Then
                                colev.Add(ev)
                            End If
                        End If
                    Next
                End If
            End If


        Catch ex As Exception
            WriteMon("Error", "EAE REMOVE_DELAYED_EV error-2, " & ex.Message)
            Return False
        End Try

        ' Each match is deleted from the database before it is taken out of the event manager, and
        ' logged when the calling event allows it.
        If colev.Count > 0 Then
            For Each ev In colev
                AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.dbConfigDelete, Nothing, ev.evRef)
                EventManager.RemoveEvent(ev.evRef)
                If EvLog(evnow) Then WriteMon("Event", "Delayed Trigger Event Removed: " & ev.Name)
            Next
            oneventaction = True
        End If
        colev = Nothing

        ' True only if at least one delayed event was removed.
        If oneventaction Then
            Return True
        Else
            eventactionRemDelEv = Nothing
            Return False
        End If

    End Function

    ''' <summary>
    ''' Cancels pending delayed device actions: for each selected device it finds delayed-action
    ''' events that control that device, either directly or through their group's global actions,
    ''' and removes them from the database and the event manager.
    ''' </summary>
    Public Function ACTION_REMOVE_DELAYED_DV_Handle(ByRef eva As EvACT_REM_DEL_DEVICE) As Boolean
        Dim eva_rd As EvACT_REM_DEL_DEVICE = eva
        Dim oev As EventClass = Nothing
        Dim evq As New List(Of EventClass)
        Dim bRetVal As Boolean

        Dim oDev As DeviceClass = Nothing
        Dim evq_pincl As List(Of EventClass)

        Dim oeva As EvAct_BASE = Nothing
        Dim evclose As EvAct_BASE = Nothing

        Dim bGlobalActionsFound As Boolean = False
        Dim bActionFound As Boolean = False
        ' An empty or missing device selection is logged and gives False.
        If eva_rd.selected_devices IsNot Nothing AndAlso eva_rd.selected_devices.Count > 0 Then
        Else
            WriteMon("Error", "No Devices configured for remove delayed device action")
            Return False
        End If
        Dim evRefToRemove As Integer
        For Each dvRef As Integer In eva_rd.selected_devices
            If dvRef < 1 Then Continue For ' should never happen
            Try
                oDev = DeviceListSL("K" & dvRef.ToString)
            Catch ex As Exception
                oDev = Nothing
            End Try
            If oDev Is Nothing Then
                WriteMon("Error", "Device not found in remove delayed device action. Ref=" & dvRef.ToString)
                Continue For
            End If
            Try
                evq_pincl = EventManager.GetEvents("All Groups", "All Types")

                ' Parse out actions lists while doing exclusions of non-eq conditions
                Dim eva_dv As EvACT_DEVICE = Nothing
                If (evq_pincl IsNot Nothing) AndAlso (evq_pincl.Count > 0) Then

                    For Each oev In evq_pincl
                        Try
                            If oev Is Nothing Then Continue For
                            ' Only events flagged as delayed whose names contain "delayed action)"
                            ' are looked at, matching the events that ACTION_DEVICE_Handle
                            ' generates.
                            If oev.MiscCheck(evMISC.evDelayedEvent) = False Then Continue For ' must be a delayed event for us to kill it in this way
                            If oev.Name Is Nothing Then oev.Name = ""
                            If oev.Name.ToLower.Contains("delayed action)") = False Then Continue For ' must be a delayed action event
                            If oev.EvGroup Is Nothing Then Continue For
                            If oev.EvGroup.GlobalActions Is Nothing Then
                                ' A group with no global action list is given an empty one on the
                                ' group itself, so the combined count below can be taken.
                                oev.EvGroup.GlobalActions = New clsActionsInEvent(-1)
                            End If
                            If oev.EvGroup.GlobalActions.Count + oev.GetEventActions.Count < 1 Then Continue For

                            bGlobalActionsFound = False
                            bActionFound = False

                            ' The event's own actions are searched first; the first device action
                            ' that contains the device queues the event.
                            For Each oeva In oev.GetEventActions
                                Try
                                    If oeva Is Nothing Then Continue For
                                    If oeva.Action_Type = ACTION_TYPE.RUN_GLOBAL_ACTIONS Then
                                        bGlobalActionsFound = True
                                    End If
                                    If oeva.Action_Type = ACTION_TYPE.DEVICE Then
                                        eva_dv = oeva
                                        If eva_dv.DVRefsContain(oDev.HSRef) Then
                                            evq.Add(oev)
                                            bActionFound = True
                                            Exit For ' this event has a device control to kill
                                        End If
                                    End If
                                Catch ex As Exception
                                    fDEBUG_EVENTS("Exception in remove delayed device action while parsing events - inner loop 2-A: " & ex.Message)
                                End Try
                            Next ' each event action
                            ' just testing for global actions
                            If bGlobalActionsFound And (Not bActionFound) Then
                                If Not oev.GetEventGlobalActions Is Nothing AndAlso oev.GetEventGlobalActions.Count > 0 Then
                                    For Each evclose In oev.GetEventGlobalActions()
                                        Try
                                            If evclose Is Nothing Then Continue For
                                            If evclose.Action_Type = ACTION_TYPE.DEVICE Then
                                                eva_dv = evclose

                                                If eva_dv.DVRefsContain(oDev.HSRef) Then
                                                    evq.Add(oev)
                                                    Exit For ' this event has a device control to kill
                                                End If
                                            End If
                                        Catch ex As Exception
                                            fDEBUG_EVENTS("Exception in remove delayed device action while parsing events - inner loop 2-B: " & ex.Message)
                                        End Try
                                    Next
                                End If
                            End If

                        Catch ex As Exception
                            fDEBUG_EVENTS("Exception in remove delayed device action while parsing events - inner loop 1: " & ex.Message)
                        End Try
                    Next ' each event
                End If

            Catch ex As Exception
                WriteMon("Error", "Exception in remove delayed device action while processing device reference ID=" & dvRef.ToString & ", Ex=" & ex.Message)
            End Try
        Next

        If Not evq Is Nothing AndAlso evq.Count > 0 Then

            ' Each queued event is logged when allowed, deleted from the database, then removed
            ' from the event manager; a failure is written to the debug output only.
            For Each oev In evq
                If oev Is Nothing Then Continue For
                Try
                    bRetVal = True

                    evRefToRemove = oev.evRef
                    If EvLog(oev) Then WriteMon("Event", "Remove Delayed Device Action Removed event: " & EventName(oev))
                    AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.dbConfigDelete, Nothing, evRefToRemove)

                    EventManager.RemoveEvent(evRefToRemove)

                Catch ex As Exception
                    fDEBUG_EVENTS("Handle of Remove Delayed Device Action - exception removing action: " & ex.Message)
                End Try
            Next

        End If
        ' Returns True whether or not any event was removed.
        eva_rd = Nothing
        Return True

    End Function


    ''' <summary>
    ''' Starts a video capture on the camera with the configured MAC address for the given number of
    ''' seconds, named after the owning event; any failure, including a missing event, gives False.
    ''' </summary>
    Public Function ACTION_RECORD_VIDEO_Handle(ByRef eva As EvACT_RECORD_VIDEO) As Boolean
        Dim eventactionVideo As EvACT_RECORD_VIDEO = eva
        Dim oEvent As EventClass = Nothing
        Try
            oEvent = EventManager.GetEvent(eventactionVideo.evRef)
        Catch
            oEvent = Nothing
        End Try

        Try
            Dim foscam = HST_Server.FoscamAccess
            foscam.StartVideoCapture(eventactionVideo.CameraMac, eventactionVideo.RecordDurationSeconds, oEvent.Name)
        Catch ex As Exception
            fDEBUG_EVENTS("Error with the RECORD action on event " & EventName(eventactionVideo.evRef) & ": " & ex.Message)
            Return False
        End Try

        eventactionVideo = Nothing
        Return True

    End Function
    ''' <summary>
    ''' Plays the configured audio file on the listed speaker clients; with no clients the target
    ''' string is "", unlike the audio-change action, which uses "*:*".
    ''' </summary>
    Public Function ACTION_WAVE_FILE_Handle(ByRef eva As EvACT_PLAYAUDIOFILE, Phone_Line As Integer) As Boolean
        Dim eventactionPlayWav As EvACT_PLAYAUDIOFILE = eva

        Try

            Dim sc_str As String = ""
            If Not eventactionPlayWav.SCList Is Nothing AndAlso eventactionPlayWav.SCList.Count > 0 Then
                For Each item As clsSpeakerClientInfo In eventactionPlayWav.SCList
                    If item Is Nothing Then Continue For
                    If String.IsNullOrEmpty(sc_str) Then
                        sc_str = item.Host.Trim & ":" & item.Instance.Trim
                    Else
                        sc_str = sc_str & "," & item.Host.Trim & ":" & item.Instance.Trim
                    End If
                Next
            Else
                sc_str = ""
            End If

            ' The audio_wait flag is passed through, so whether this call blocks until playback
            ' ends is decided inside gSpeech.
            gSpeech.PlayWavFile(eventactionPlayWav.file_to_play, sc_str, -1, -1, eventactionPlayWav.audio_wait)

        Catch ex As Exception
            WriteMon("Error", "Exception playing an audio file in event " & EventName(eventactionPlayWav.evRef) & ": " & ex.Message)
            Return False
        End Try

        eventactionPlayWav = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Posts a scheduler notification whose title and message are run through ReplacementVariables,
    ''' unless the owning event would trigger itself again.
    ''' </summary>
    Public Function ACTION_NOTIFICATION_Handle(ByRef eva As EvACT_NOTIFICATION) As Boolean
        Dim eventactionNotification As EvACT_NOTIFICATION = eva
        Dim oEvent As EventClass = Nothing
        Try
            oEvent = EventManager.GetEvent(eventactionNotification.evRef)
        Catch
            oEvent = Nothing
        End Try

        Try
            ' check if there is also a notification trigger as the event
            ' which causes infinite loops
            Dim evs As List(Of EventClass) = EventManager.GetEventsWithTrigger(TRIGGER_TYPE.NOTIFICATION)
            ' Only notification triggers on this same event are checked; a trigger for a specific
            ' notification type is allowed.
            For Each ev In evs
                Dim lt As List(Of EvTrig_BASE) = ev.Triggers.GetAllOf(TRIGGER_TYPE.NOTIFICATION)
                For Each t In lt
                    Dim tn As EvTrig_NOTIFICATION = t
                    If t.TriggerType = TRIGGER_TYPE.NOTIFICATION Then
                        If ev.evRef = oEvent.evRef Then
                            ' The subtype is compared after subtracting 1, so a trigger whose
                            ' subtype is one above NOTIFICATION_TYPE.Any blocks the action.
                            If tn.TriggerSubType - 1 = EvTrig_NOTIFICATION.Enums.NOTIFICATION_TYPE.Any Then
                                ' prevent if it is any notification, let if it is a specific notificaiton
                                WriteMon(ELogType.Error, "HomeSeer", $"Unable to execute this Notification action in event '{oEvent.Name}' as it will cause the original event to trigger multiple times.")
                                Return False
                            End If
                        End If
                    End If

                Next
            Next

            gNotificationManager.AddNotification(HomeSeerUtil.NotificationManager.NotificationCategory.Scheduler, ReplacementVariables(eva.mvarNotificationTitle), ReplacementVariables(eva.mvarNotificationMessage), True)

        Catch ex As Exception
            fDEBUG_EVENTS("Error with the NOTIFICATION action on event " & EventName(eventactionNotification.evRef) & ": " & ex.Message)
            Return False
        End Try

        eventactionNotification = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Runs every enabled global action of the owning event's group through EventActionExec, in
    ''' stored order and with the same call context.
    ''' </summary>
    Public Function ACTION_GLOBAL_ACTIONS_Handle(ByRef eva As EvACT_GLOBAL_ACTIONS, host As String, ref_time As Date, voice_command As String, ByRef CalledFrom As String, ByRef UName As String, ByRef URights As Integer, Phone_Line As Integer) As Boolean
        Dim eventactionGA As EvACT_GLOBAL_ACTIONS = eva
        Dim ev As EventClass = Nothing
        Dim eva_base As EvAct_BASE

        Try
            ev = EventManager.GetEvent(eventactionGA.evRef)
        Catch ex As Exception
            ev = Nothing
        End Try
        If ev Is Nothing Then Return False

        ' No group, no global list or an empty list counts as success.
        If ev.EvGroup Is Nothing Then Return True
        If ev.EvGroup.GlobalActions Is Nothing Then Return True
        If ev.EvGroup.GlobalActions.Count < 1 Then Return True

        eva_base = Nothing

        Try
            For Each eva_base In ev.EvGroup.GlobalActions.GetAll
                If eva_base Is Nothing Then Continue For
                If eva_base.MiscCheck(evActMISC.ActionDisabled) Then Continue For
                ' Each action goes through the full EventActionExec checks; URights is passed on,
                ' force_thread keeps its default of False, and the results are ignored.
                EventActionExec(ev, eva_base, host, ref_time, voice_command, CalledFrom, UName, Phone_Line, URights)
            Next

        Catch ex As Exception
            fDEBUG_EVENTS("Error, exception executing global actions for event " & EventName(ev) & " in group " & ev.EvGroup.Group & ": " & ex.Message)
            WriteMon("Error", "Exception executing global actions for event " & EventName(ev) & " in group " & ev.EvGroup.Group & ": " & ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Applies the counter action to every counter whose trimmed name matches without regard to
    ''' case, queuing a counter trigger evaluation after each change; no match gives False.
    ''' </summary>
    Public Function ACTION_COUNTER_Handle(ByRef eva As EvACT_COUNTER) As Boolean

        Dim eventactionCounter As EvACT_COUNTER = eva

        Dim colT() As clsCOUNTER
        Dim lstT As New List(Of clsCOUNTER)

        Dim t As clsCOUNTER = Nothing

        Try
            colT = EventManager.GetCounters
            For Each t In colT
                If t Is Nothing Then Continue For
                ' Example: action name "Visits " matches counters named "visits" and " VISITS",
                ' and each one is changed and evaluated.
                If t.CounterName.Trim.ToLower = eventactionCounter.CounterName.Trim.ToLower Then
                    lstT.Add(t)
                End If
            Next

        Catch ex As Exception
            WriteMon("Error", "Exception in COUNTER ACTION enumerating events for COUNTER triggers looking for " & eventactionCounter.CounterName & ": " & ex.Message)
            Return False
        End Try


        If lstT Is Nothing Then Return False
        If lstT.Count < 1 Then Return False

        Dim bRetVal As Boolean = True
        Try
            For Each t In lstT
                If t Is Nothing Then Continue For
                ' Increment and decrement change by one; the _BY_X and RESET_TO_VALUE variants use
                ' CounterActionValue.
                Select Case eventactionCounter.CounterAction
                    Case EvACT_COUNTER.COUNTER_ACTION_TYPE.INCREMENT
                        t.Increment()

                        TriggerEval(eventactionCounter.CounterName)
                    Case EvACT_COUNTER.COUNTER_ACTION_TYPE.DECREMENT
                        t.Decrement()
                        TriggerEval(eventactionCounter.CounterName)
                    Case EvACT_COUNTER.COUNTER_ACTION_TYPE.INC_BY_X
                        t.Increment(eventactionCounter.CounterActionValue)
                        TriggerEval(eventactionCounter.CounterName)
                    Case EvACT_COUNTER.COUNTER_ACTION_TYPE.DEC_BY_X
                        t.Decrement(eventactionCounter.CounterActionValue)
                        TriggerEval(eventactionCounter.CounterName)
                    Case EvACT_COUNTER.COUNTER_ACTION_TYPE.RESET
                        t.Reset()
                        TriggerEval(eventactionCounter.CounterName)
                    Case EvACT_COUNTER.COUNTER_ACTION_TYPE.RESET_TO_VALUE
                        t.Reset(eventactionCounter.CounterActionValue)
                        TriggerEval(eventactionCounter.CounterName)
                    Case Else
                        WriteMon("Warning", "Invalid/Unknown COUNTER ACTION for counter " & eventactionCounter.CounterName & " in event " & EventName(eventactionCounter.evRef))
                        ' An unknown action is logged and makes the result False but the loop goes
                        ' on with the remaining counters.
                        bRetVal = False
                End Select

            Next
        Catch ex As Exception
            WriteMon("Error", "Exception in COUNTER ACTION performing action " & eventactionCounter.CounterAction.ToString & " on counter " & eventactionCounter.CounterName & ": " & ex.Message)
            bRetVal = False
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Counter evaluation record stamped with the current time and queued through
    ''' TriggerEvalEnqueue.
    ''' </summary>
    Private Sub TriggerEval(CounterName As String)

        Dim tr As New clsEventTriggerEval_COUNTER
        tr.TimeVal = Now
        tr.CounterName = CounterName
        TriggerEvalEnqueue(tr, False)

    End Sub

    ''' <summary>
    ''' Cancels running events by aborting their threads: every live thread in gEventThreads whose
    ''' name gives the target event, or every live thread when Cancel_ANY_Event is set, is aborted
    ''' and joined.
    ''' </summary>
    Public Function ACTION_CANCEL_EVENT_Handle(ByRef evactcancelevent As EvACT_CANCEL_EVENT) As Boolean

        Dim eventactionCancelEvent As EvACT_CANCEL_EVENT = evactcancelevent

        ' With no reference and no "any" flag there is nothing to cancel.
        If (eventactionCancelEvent.Cancel_evRef < 1) And (Not eventactionCancelEvent.Cancel_ANY_Event) Then Return False

        Dim all_threads As Integer
        Dim this_thread As Thread
        Dim tEventCheck As String = ""
        Dim tDate As DateTime
        Dim tID As String = ""

        Dim evnow As EventClass = Nothing

        Try
            evnow = EventManager.GetEvent(eventactionCancelEvent.evRef)
        Catch
            evnow = Nothing
        End Try

        Dim evToCancel As EventClass = Nothing

        ' A named target must still exist; otherwise a warning is logged and False returned before
        ' any thread is touched.
        If Not eventactionCancelEvent.Cancel_ANY_Event Then
            Try
                evToCancel = EventManager.GetEvent(eventactionCancelEvent.Cancel_evRef)
            Catch
                evToCancel = Nothing
            End Try

            ' check event exists in current conifugration
            If evToCancel Is Nothing Then
                WriteMon("Warning", "Event " & EventName(evnow) & " could not cancel the event referenced by ID " & evactcancelevent.Cancel_evRef.ToString & " because it is no longer in the system.")
                Return False
            End If

        End If

        Try
            Dim bCancelled As Boolean = False

            all_threads = 0
            Dim bCancelThread As Boolean

            ' The walk holds gEventThreadsLock for its whole length, including each Join, so the
            ' thread list cannot change while threads are aborted.
            SyncLock gEventThreadsLock
                Do While all_threads < gEventThreads.Count

                    this_thread = gEventThreads.GetByIndex(all_threads)

                    bCancelThread = False

                    If this_thread.IsAlive Then
                        ' GetThreadName splits the thread name into ID, date and event name; the
                        ' event name is what is compared.
                        GetThreadName(this_thread.Name, tID, tDate, tEventCheck)

                        ' Threads whose names give no event name are left alone unless every event
                        ' is being cancelled.
                        If StringIsNullOrEmpty(tEventCheck) And (Not evactcancelevent.Cancel_ANY_Event) Then
                            ' do nothing
                        Else

                            If evactcancelevent.Cancel_ANY_Event Then
                                bCancelThread = True
                            ElseIf Not evToCancel Is Nothing Then
                                ' The parsed name may match either EventName of the target or its
                                ' plain Name, trimmed and without regard to case.
                                If tEventCheck.Trim.ToUpper = EventName(evToCancel).Trim.ToUpper Or tEventCheck.Trim.ToUpper = evToCancel.Name.Trim.ToUpper Then bCancelThread = True
                            End If

                            If bCancelThread Then
                                bCancelled = True
                                ' Abort is followed by Join, so the method does not go on until
                                ' the aborted thread has ended.
                                this_thread.Abort()
                                this_thread.Join() ' waits until it is done aborting
                            End If

                        End If
                    End If

                    all_threads += 1 ' check the next thread

                Loop
            End SyncLock

            ' Nothing cancelled: warnings are written only when the calling event exists and is
            ' enabled, and the result is False.
            If Not bCancelled Then
                If Not evnow Is Nothing Then
                    If Not evnow.MiscCheck(evMISC.Event_Disabled) Then
                        If Not evToCancel Is Nothing Then
                            WriteMon("Warning", "Event " & EventName(evToCancel) & " could not be cancelled, it was not found.")
                        Else
                            If eventactionCancelEvent.Cancel_ANY_Event Then
                                WriteMon("Warning", "No Events were cancelled, none were found.")
                            Else
                                WriteMon("Warning", "Event at Ref ID=" & eventactionCancelEvent.Cancel_evRef.ToString & " could not be cancelled, it was not found.")
                            End If
                        End If
                        WriteMon("Warning", "Only events with 'WAIT' actions can be cancelled.")
                    End If
                End If
                Return False
            End If
            Return True
        Catch ex As Exception

            If evnow Is Nothing Then
                Return False
            End If

            If Not evToCancel Is Nothing Then
                WriteMon("Error", "Event " & EventName(evnow) & " action 'cancel event' (" & EventName(evToCancel) & ") failed: " & ex.Message)
            Else
                If eventactionCancelEvent.Cancel_ANY_Event Then
                    WriteMon("Error", "Event " & EventName(evnow) & " action 'cancel event' (Any Event) failed: " & ex.Message)
                Else
                    WriteMon("Error", "Event " & EventName(evnow) & " action 'cancel event' (evRef=" & eventactionCancelEvent.Cancel_evRef.ToString & ") failed: " & ex.Message)
                End If
            End If

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Mutes, unmutes, pauses or resumes audio on the listed speaker clients, or on all clients as
    ''' "*:*" when none are listed; unknown audio events do nothing and still return True.
    ''' </summary>
    Public Function ACTION_CHANGE_AUDIO_Handle(ByRef evactchangeaudio As EvACT_CHANGE_AUDIO) As Boolean
        Try

            Dim sc_str As String = ""
            Dim not_first As Boolean = False

            If Not evactchangeaudio.SCList Is Nothing AndAlso evactchangeaudio.SCList.Count > 0 Then
                For Each item As clsSpeakerClientInfo In evactchangeaudio.SCList
                    If item Is Nothing Then Continue For
                    If not_first = False Then
                        ' SCString makes each client's part, and parts are joined with commas.
                        sc_str = SCString(item)
                        not_first = True
                    Else
                        sc_str = String.Concat(sc_str, ",", SCString(item))
                    End If
                Next
            Else
                sc_str = "*:*"
            End If

            Select Case evactchangeaudio.AudioEvent
                Case EvACT_CHANGE_AUDIO.CHANGE_AUDIO_EVENT.MUTE
                    gSpeech.MuteAudio(sc_str)
                Case EvACT_CHANGE_AUDIO.CHANGE_AUDIO_EVENT.UNMUTE
                    gSpeech.UnMuteAudio(sc_str)
                Case EvACT_CHANGE_AUDIO.CHANGE_AUDIO_EVENT.PAUSE
                    gSpeech.PauseAudio(sc_str)
                Case EvACT_CHANGE_AUDIO.CHANGE_AUDIO_EVENT.UNPAUSE
                    gSpeech.UnPauseAudio(sc_str)
            End Select

        Catch ex As Exception

            WriteMon("Error", "Exception with audio action (" & evactchangeaudio.Action_Type.ToString & ") type (" & evactchangeaudio.AudioEvent.ToString & ") in " & EventName(evactchangeaudio.evRef) & ": " & ex.Message)
            Return False

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Turns the configured path into a full path, makes sure the file exists, and starts it with
    ''' its parameters at BelowNormal priority.
    ''' </summary>
    Public Function ACTION_LAUNCH_APP_Handle(ByRef evactlaunchapp As EvACT_LAUNCH) As Boolean

        ' backwards compatibility code or relative code
        Dim launch_app As String = evactlaunchapp.launch_application

        ' A leading "/" switches every slash to a backslash.
        If evactlaunchapp.launch_application.Trim.StartsWith("/") Then launch_app = evactlaunchapp.launch_application.Replace("/", "\")
        ' A root-relative path that does not exist as given is prefixed with the drive of
        ' gExePath, e.g. "\tools\run.exe" with gExePath "C:\App\" becomes "C:\tools\run.exe".
        If launch_app.Trim.StartsWith("\") Then
            If Not IO.File.Exists(launch_app) Then
                launch_app = Path.GetPathRoot(gExePath).TrimEnd("\"c) & launch_app
            End If
        End If
        launch_app = FixPath(launch_app)

        ' A missing file is logged with the resolved path and gives False before anything is
        ' started.
        If Not IO.File.Exists(launch_app) Then
            WriteMon("Error", "Event " & EventName(evactlaunchapp.evRef) & " failed to launch " & launch_app & " as the file could not be found.")
            Return False
        End If

        Try
            LaunchApp(launch_app, evactlaunchapp.launch_application_params, "", ProcessPriorityClass.BelowNormal)
        Catch ex As Exception
            WriteMon("Error", "Event " & EventName(evactlaunchapp.evRef) & " failed to launch " & evactlaunchapp.launch_application & ", see the log for more information.")
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reads the most recent email that satisfied one of the named event's email triggers and
    ''' carries out each line of the form command:arg1:arg2, either triggering an event or
    ''' controlling a device.
    ''' </summary>
    Public Function ACTION_EMAIL_COMMAND_Handle(ByRef evactemail As EvACT_eMail_COMMAND) As Boolean

        ' A disabled action does nothing and still counts as success.
        If evactemail.mvarEnabled = False Then Return True

        Dim evsearched As EventClass = Nothing
        Dim colEventTriggers As List(Of EvTrig_BASE)

        Try
            evsearched = EventManager.GetEvent(evactemail.mvarevref)
        Catch
            evsearched = Nothing
        End Try


        If evsearched Is Nothing Then Return False

        colEventTriggers = evsearched.Triggers.GetAllOf(TRIGGER_TYPE.EMAIL)
        If colEventTriggers Is Nothing Then Return False
        If colEventTriggers.Count < 1 Then Return False

        Dim evtemail As EvTrig_EMAIL = Nothing
        Dim evtemail_temp As EvTrig_EMAIL = Nothing
        For Each evtb As EvTrig_BASE In colEventTriggers
            If evtb Is Nothing Then Continue For

            Try
                evtemail_temp = evtb
            Catch
                evtemail_temp = Nothing
            End Try

            ' Triggers never satisfied, i.e. TriggerTrue_Time still the default Date, are skipped.
            If Not evtemail_temp Is Nothing Then
                If Not evtemail_temp.TriggerTrue_Time = Nothing Then
                    If evtemail Is Nothing Then
                        evtemail = evtemail_temp
                    Else
                        ' A larger elapsed time means an older email, so the newer trigger
                        ' replaces the current pick.
                        If Now.Subtract(evtemail.TriggerTrue_Time).TotalSeconds > Now.Subtract(evtemail_temp.TriggerTrue_Time).TotalSeconds Then
                            evtemail = evtemail_temp
                        End If
                    End If
                End If
            End If

        Next

        If evtemail Is Nothing Then Return False

        If evtemail.TriggerTrue_Body Is Nothing Then evtemail.TriggerTrue_Body = ""
        If evtemail.TriggerTrue_BodyHTML Is Nothing Then evtemail.TriggerTrue_BodyHTML = ""

        ' With both bodies blank there are no commands, which counts as success.
        If String.IsNullOrEmpty(evtemail.TriggerTrue_Body.Trim) AndAlso _
           String.IsNullOrEmpty(evtemail.TriggerTrue_BodyHTML.Trim) Then Return True

        Dim strim As String = ""
        If Not String.IsNullOrEmpty(evtemail.TriggerTrue_BodyHTML.Trim) Then
            strim = StripHTML(evtemail.TriggerTrue_BodyHTML, True)
        End If

        If Not String.IsNullOrEmpty(evtemail.TriggerTrue_Body.Trim) Then

            ' The plain body is used when the stripped HTML is blank or the plain body is at least
            ' as long; example: plain 120 characters against stripped HTML 100 picks plain.
            If String.IsNullOrEmpty(strim.Trim) OrElse evtemail.TriggerTrue_Body.Length >= strim.Length Then
                strim = evtemail.TriggerTrue_Body
            End If
        End If

        strim = strim.Trim

        Try

            ' Lines are split on CR; any LF left from CRLF line ends is removed by the Trim on
            ' each line.
            Dim Split() As String = strim.Split(vbCr)
            Dim lines As String = ""

            For Each lines In Split
                lines = lines.Trim()
                If lines = "" Then Continue For

                Dim split2() As String = lines.Split(":"c)

                ' At least three colon-separated parts are needed and parts after the third are
                ' ignored, so names and values cannot contain ":".
                If split2.Length < 3 Then Continue For ' not enough data to process

                ' The command word ignores case; unknown commands are skipped without a log entry.
                Select Case split2(0).ToLower
                    Case "triggerevent"
                        ' the email data is in split2
                        Dim evr As EventClass = Nothing
                        Try
                            ' triggerevent takes a group and an event name and queues that event,
                            ' with the email's sender and subject as the source text and its time
                            ' as the reference time.
                            evr = EventManager.GetEvent(split2(1), split2(2))
                        Catch
                            evr = Nothing
                        End Try
                        If Not evr Is Nothing Then
                            WriteMon("eMail Action", "A received eMail is triggering event: " & EventName(evr) & " from event " & EventName(evsearched))
                            EventEnqueue(evr, "eMail Action from " & evtemail.TriggerTrue_From & " Subject:" & evtemail.TriggerTrue_Subject, evtemail.TriggerTrue_Time, "", 0, "", False)
                        End If
                    Case "controldevicebyname"
                        Dim d As DeviceClass = GetDeviceRefUsingName(split2(1))
                        If Not d Is Nothing Then
                            ' Example: "controldevicebyname:Lamp:100" looks up the device named
                            ' "Lamp" and a control matching 100; a value that is not a number
                            ' throws, and the single Catch around the loop stops the remaining
                            ' lines.
                            Dim d_val As Double = Convert.ToDouble(split2(2))
                            Dim c As HomeSeerAPI.CAPI.CAPIControl = GetDeviceCAPIControlMatch(d, d_val)
                            If Not c Is Nothing Then
                                c.ControlValue = d_val
                                ' Device commands go straight to CAPIControlHandler rather than
                                ' through ControlDevice; any response other than All_Success is
                                ' logged as a warning.
                                If Not CAPIControlHandler(c) = CAPI.CAPIControlResponse.All_Success Then
                                    WriteMon("Warning", "In email command, could not control device: " & split2(1))
                                End If
                            End If
                        Else
                            WriteMon("Warning", "In email command, could not find a device named: " & split2(1))
                        End If
                    Case "controldevicebyref"
                        Dim d As DeviceClass = GetDeviceByRef(Convert.ToInt32(split2(1)))
                        If Not d Is Nothing Then
                            Dim d_val As Double = Convert.ToDouble(split2(2))
                            Dim c As HomeSeerAPI.CAPI.CAPIControl = GetDeviceCAPIControlMatch(d, d_val)
                            If Not c Is Nothing Then
                                c.ControlValue = d_val
                                If Not CAPIControlHandler(c) = CAPI.CAPIControlResponse.All_Success Then
                                    WriteMon("Warning", "In email command, could not control device: " & split2(1))
                                End If
                            End If
                        Else
                            WriteMon("Warning", "In email command, could not find a device named: " & split2(1))
                        End If
                    Case "controldevicebynamewithcommand"
                        Dim d As DeviceClass = GetDeviceRefUsingName(split2(1))
                        If Not d Is Nothing Then
                            ' The with-command forms match a control by its text, e.g.
                            ' "controldevicebyrefwithcommand:42:On" looks for the control labelled
                            ' "On" on device 42.
                            Dim c As HomeSeerAPI.CAPI.CAPIControl = GetDeviceCAPIControlMatch(d, split2(2), "", "", "")
                            If Not c Is Nothing Then
                                If Not CAPIControlHandler(c) = CAPI.CAPIControlResponse.All_Success Then
                                    WriteMon("Warning", "In email command, could not control device: " & split2(1))
                                End If
                            End If
                        Else
                            WriteMon("Warning", "In email command, could not find a device named: " & split2(1))
                        End If
                    Case "controldevicebyrefwithcommand"
                        Dim d As DeviceClass = GetDeviceByRef(Convert.ToInt32(split2(1)))
                        If Not d Is Nothing Then
                            Dim c As HomeSeerAPI.CAPI.CAPIControl = GetDeviceCAPIControlMatch(d, split2(2), "", "", "")
                            If Not c Is Nothing Then
                                If Not CAPIControlHandler(c) = CAPI.CAPIControlResponse.All_Success Then
                                    WriteMon("Warning", "In email command, could not control device: " & split2(1))
                                End If
                            End If
                        Else
                            WriteMon("Warning", "In email command, could not find a device named: " & split2(1))
                        End If
                End Select
            Next

        Catch ex As Exception
            WriteMon("eMail Command Error", ex.Message)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Controls the action's devices now, after an inline wait of under three seconds, or builds a
    ''' one-shot delayed-action event when the delay is longer; the calling event must exist and an
    ''' empty device list counts as success.
    ''' </summary>
    Public Function ACTION_DEVICE_Handle(ByRef evactdev As EvACT_DEVICE, ByRef voice_command As String, Phone_Line As Integer, ByRef host As String) As Boolean

        Dim eva_dv As EvACT_DEVICE = Nothing
        Dim dvToControl As DeviceClass = Nothing
        Dim evnow As EventClass = Nothing
        Dim DelayTime As DateTime
        Dim Ett As EvTrig_TIME
        Dim eoa As EvACT_DEVICE.clsDevAction = Nothing
        Dim dvName As String = ""

        Try
            evnow = EventManager.GetEvent(evactdev.evRef)
        Catch
            evnow = Nothing
        End Try
        If evnow Is Nothing Then Return False

        If evactdev.devices Is Nothing Then Return True
        If evactdev.devices.Count < 1 Then Return True

        Try

            ' More than 2999 ms means three seconds or more; example: 2.5 s waits here on this
            ' thread, while 3 s creates a delayed event.
            If evactdev.delay.TotalMilliseconds > 2999 Then
                Dim eve As New EventClass
                eva_dv = New EvACT_DEVICE
                eve.evRef = EventManager.GenEvRef

                Ett = New EvTrig_TIME
                Ett.TriggerSubType = EvTrig_TIME.TIME_SUBTYPE.Time
                DelayTime = Now.Add(evactdev.delay)
                Ett.ev_time = DelayTime

                Dim bct As Boolean = Ett.TriggerConfigured

                eve.Misc_Set(evMISC.evDelayedEvent)
                If evnow.MiscCheck(evMISC.Event_Disabled) = True Then eve.Misc_Set(evMISC.Event_Disabled)
                eve.Misc_Set(evMISC.Stay_Condition_Disabled)
                If gCatchingUp Then
                    eve.Misc_Set(evMISC.CatchUpTrigArrived)
                End If

                ' Only device actions whose device exists are copied; the event name later uses
                ' the HSName of the last device found.
                For n As Integer = 0 To evactdev.devices.Count - 1
                    eoa = Nothing
                    Try
                        eoa = evactdev.devices.Item(n)
                    Catch ex As Exception
                        eoa = Nothing
                    End Try
                    If eoa Is Nothing Then Continue For
                    dvToControl = Nothing
                    Try
                        dvToControl = DeviceListSL("K" & eoa.dvRef.ToString)
                    Catch ex As Exception
                        dvToControl = Nothing
                    End Try
                    If dvToControl Is Nothing Then Continue For
                    dvName = dvToControl.HSName
                    eva_dv.DVAdd(eoa)
                Next

                eva_dv.evRef = eve.evRef
                eva_dv.Action_Order = 0

                eve.Triggers.Add(Ett, 0)

                ' When the delay crosses midnight a date condition for the target day is added, so
                ' the time trigger fires only on that date; example: 23:50 plus 20 minutes gives
                ' 00:10 on the next day.
                If DelayTime.Date <> Now.Date Then ' need to add a new trigger of date = delay time
                    Dim Etd As EvTrig_DATE_DAY = EventManager.CreateTrigger(TRIGGER_TYPE.DATE_DAY)
                    Etd.TriggerSubType = EvTrig_DATE_DAY.enumDATE_Subtrigger.DATE_IS
                    Etd.Condition = True
                    Etd.AddSingleDate(DelayTime.Date)
                    eve.Triggers.Add(CType(Etd, EvTrig_BASE), 1)
                End If

                eve.ConditionalActions(0).Add(eva_dv)

                Dim evgr As EventGroup = Nothing
                Try
                    evgr = EventManager.GetEvGroup("Delayed Actions")
                Catch ex As Exception
                    evgr = Nothing
                End Try
                If evgr Is Nothing Then
                    evgr = New EventGroup
                    evgr.Group = "Delayed Actions"
                    Try
                        EventManager.AddGroup(evgr)
                    Catch ex As Exception
                    End Try
                End If

                If evgr IsNot Nothing Then eve.SetEvGroup = evgr.Ref
                If Not EventManager Is Nothing Then EventManager.EvGroupChangeCheck(eve, "")

                ' Named after the device with " (Delayed Action)" appended;
                ' ACTION_REMOVE_DELAYED_DV_Handle searches for that text and for the delayed flag
                ' set above.
                eve.Name = EventManager.MakeNameUnique(dvName & " (Delayed Action)")

                EventManager.AddEvent(eve, True)

                ' The event is added to the event manager and stored in the configuration
                ' database, like delayed run-event events.
                AlvoTra.Database_Utils.DoDBConfigItem(DBDoWhat.dbConfigAdd, eve, 0)

            Else
                ' control it now
                ' first did we need to wait a bit before we set this
                If evactdev.delay.TotalMilliseconds > 0 Then
                    ' Delays under three seconds block this thread before any control is sent.
                    waitms(evactdev.delay.TotalMilliseconds)
                End If

                Dim colVariousDevices As New List(Of CAPI.CAPIControl)
                Dim colDeviceStatus As New List(Of EvACT_DEVICE.clsDevAction)

                If evactdev.devices Is Nothing Then Return True
                If evactdev.devices.Count < 1 Then Return True

                For n As Integer = 0 To evactdev.devices.Count - 1
                    Dim bf18 As Boolean = False
                    eoa = Nothing
                    Try
                        eoa = evactdev.devices.Item(n)
                    Catch ex As Exception
                        eoa = Nothing
                    End Try
                    If eoa Is Nothing Then Continue For
                    dvToControl = Nothing
                    Try
                        dvToControl = DeviceListSL("K" & eoa.dvRef.ToString)
                    Catch ex As Exception
                        dvToControl = Nothing
                    End Try
                    If dvToControl Is Nothing Then Continue For
                    Dim cva As List(Of HomeSeerAPI.CAPI.CAPIControl) = Nothing
                    ' Controls are first read with all values; only a color picker device keeps
                    ' that list, others are read again without all values.
                    cva = CAPIGetAllControls(dvToControl, True)
                    Dim bGetAllCtrl As Boolean = False
                    If cva IsNot Nothing Then
                        If cva(0).ControlType = HomeSeerAPI.Enums.CAPIControlType.Color_Picker Then
                            bGetAllCtrl = True
                        Else
                            cva = CAPIGetAllControls(dvToControl, False) ' get all the controls but not all the values
                        End If
                    End If

                    If Not cva Is Nothing Then
                        If cva.Count > 0 Then
                            ' A LegacyCheck of -5 first tries to match by value; otherwise, or if
                            ' that fails, the control is matched by label.
                            If eoa.LegacyCheck = -5 Then

                                If bGetAllCtrl Then

                                    For Each c As HomeSeerAPI.CAPI.CAPIControl In cva
                                        If c.ControlType = HomeSeerAPI.Enums.CAPIControlType.Color_Picker Then
                                            ' Need to put hex value into ControlString for override
                                            ' will fail if control value is larger than can be represented by 6 hex digits
                                            Dim intRGB As Integer = Convert.ToInt32(eoa.ControlValue)
                                            c.ControlString = intRGB.ToString("X6")
                                        End If
                                        colVariousDevices.Add(c)
                                        bf18 = True
                                        Exit For
                                    Next

                                End If

                                If bf18 = False Then
                                    For Each c As HomeSeerAPI.CAPI.CAPIControl In cva
                                        If c.ControlValue = eoa.ControlValue Then
                                            colVariousDevices.Add(c)
                                            bf18 = True
                                            Exit For
                                        End If
                                    Next

                                End If

                            End If

                            If bf18 = False Then

                                For Each c As HomeSeerAPI.CAPI.CAPIControl In cva
                                    If c Is Nothing Then Continue For
                                    If String.IsNullOrEmpty(c.Label) Then Continue For
                                    If String.IsNullOrEmpty(c.Label.Trim) Then Continue For
                                    Dim cLabel As String = ""

                                    ' Version 4 and later devices get their label from the modern
                                    ' feature's status control for that value; older devices use
                                    ' the stored label, and the match is trimmed and ignores case.
                                    If dvToControl.Version >= 4 Then
                                        Dim feature As HomeSeer.PluginSdk.Devices.HsFeature = Scheduler.Util.Devices.Converters.ToModernFeature(dvToControl)
                                        cLabel = feature.StatusControls(c.ControlValue).GetLabelForValue(c.ControlValue, feature.AdditionalStatusData.ToArray)
                                    Else
                                        cLabel = c.Label.Trim
                                    End If

                                    If cLabel.ToLower = eoa.ControlLabel.Trim.ToLower Then
                                        colVariousDevices.Add(c)
                                        Exit For
                                    End If
                                Next

                            End If

                        End If
                    End If

                    ' Device string changes are collected and applied after the controls have been
                    ' queued.
                    If Not StringIsNullOrEmpty(eoa.dvString) Then
                        colDeviceStatus.Add(eoa)
                    End If

                Next

                Try
                    If (Not colVariousDevices Is Nothing) AndAlso (colVariousDevices.Count > 0) Then
                        ' The controls are queued through ControlDevice and applied later on the
                        ' worker thread; logging is off when the calling event is disabled.
                        ControlDevice(colVariousDevices, IIf(evnow.MiscCheck(evMISC.Event_Disabled), False, True))
                    End If
                Catch ex As Exception
                    WriteMon("Error", "Exception controlling device " & DeviceName(dvToControl) & " from device action in event " & EventName(evnow) & " (ControlDevice). Exception=" & ex.Message)
                End Try

                If (Not colDeviceStatus Is Nothing) AndAlso (colDeviceStatus.Count > 0) Then
                    For Each eoa In colDeviceStatus
                        If eoa Is Nothing Then Continue For
                        dvToControl = Nothing
                        Try
                            dvToControl = DeviceListSL("K" & eoa.dvRef.ToString)
                        Catch ex As Exception
                            dvToControl = Nothing
                        End Try
                        If dvToControl Is Nothing Then Continue For
                        ' "CLEAR" in any case empties the device string; any other text is stored
                        ' as given.
                        If eoa.dvString.Trim.ToUpper = "CLEAR" Then
                            SetDevString(dvToControl, "")
                        Else
                            SetDevString(dvToControl, eoa.dvString)
                        End If
                    Next
                End If

            End If

            Return True

        Catch ex As Exception
            ' Any unexpected failure is logged against the calling event and gives False.
            WriteMon("Error", "Event " & evnow.Name & " action to control a device failed: " & ex.Message)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Pairs a device with which of its value and string changed; ExecDeviceWork builds these in
    ''' its first script pass and reads them when choosing the change type passed to each device
    ''' change script.
    ''' </summary>
    Private Structure CCRunScript
        Public dv As DeviceClass
        Public StringChanged As Boolean
        Public ValueChanged As Boolean
    End Structure

End Module

End Namespace
