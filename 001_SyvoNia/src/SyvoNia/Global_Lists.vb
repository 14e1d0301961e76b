' Makes deep copies of Scheduler event and device objects by serializing the source to bytes and
' deserializing them into a new instance. An event copy then gets a fresh event reference, a " -
' Copy" name suffix and a cleared last-trigger time. Each of its actions, triggers and action
' conditions is pointed at the new reference. Plug-in actions and triggers also get new UIDs
' registered with EventManager, and JUI plug-ins have the old "event-uid" token in their data
' rewritten to the new pair. Failures are logged through WriteMon, not thrown.
Imports HomeSeer.PluginSdk
Imports Scheduler

Namespace SyvoNia
Friend Module Global_Lists

    Friend EnergyList_Sync As SortedList, EnergyList As SortedList

    ''' <summary>
    ''' des is ByRef, so the caller's variable receives the new object; if src is Nothing or
    ''' serialization yields no bytes, des is left as it was.
    ''' </summary>
    Public Sub CopyEventClass(ByRef des As Scheduler.Classes.EventClass, ByRef src As Scheduler.Classes.EventClass)
        If src Is Nothing Then Exit Sub
        Dim tb() As Byte = Nothing
        Try
            SerializeObject(src, tb)
            If tb Is Nothing Then Exit Sub
            If tb.Length < 1 Then Exit Sub
            des = New Scheduler.Classes.EventClass
            SyvoNia.Global_Utils.DeSerializeObject(tb, des)

            'get new ref ids
            des.evRef = EventManager.GenEvRef

            With des
                .Name = .Name & " - Copy"
            End With
            ' Clears the trigger time carried over from the source.
            des.Last_Trigger_Time = DateTime.MinValue

            If des IsNot Nothing Then
                Dim acarr() As Scheduler.Classes.EvAct_BASE = des.GetEventActions
                If acarr IsNot Nothing Then
                    If acarr.Count > 0 Then
                        ' Holds the action's UID from before renumbering, so the JUI data rewrite
                        ' below can find the old "event-uid" token.
                        Dim original_uid As Integer = -1
                        For Each ac As Scheduler.Classes.EvAct_BASE In acarr
                            ac.evRef = des.evRef
                            If ac.Action_Type = Scheduler.Classes.ACTION_TYPE.Plugin Then
                                Dim pa As Scheduler.Classes.EvACT_PLUGIN = DirectCast(ac, Scheduler.Classes.EvACT_PLUGIN)
                                original_uid = pa.mvarAI.UID
                                pa.mvarAI.UID = EventManager.GenActRef
                                Dim stat As Scheduler.Classes.clsEventManager.eTrigActRefStatus = EventManager.AddActRef(pa)
                                ' Registration statuses below 2 count as failure; the failure is
                                ' only logged, and copying goes on with the new UID.
                                If Convert.ToInt32(stat) < 2 Then
                                    WriteMon(Logging.ELogType.Warning, "Event Copy", String.Format("Failed to add action reference to event {0}, Plug-In action.  Status is {1}", EventName(pa.evRef), stat))
                                End If
                                ' Only JUI plug-ins get their DataIn text rewritten.
                                If Not pa.IsJUIPlugin Then Continue For
                                'fix JUI references to the correct event/trig id
                                Try
                                    Dim datastr As String = System.Text.Encoding.UTF8.GetString(pa.mvarAI.DataIn)
                                    ' Example: source evRef 12 with old UID 5, copy evRef 40 with
                                    ' new UID 77, so every "12-5" in the data becomes "40-77".
                                    datastr = datastr.Replace(String.Format("{0}-{1}", src.evRef, original_uid), String.Format("{0}-{1}", des.evRef, pa.mvarAI.UID))
                                    pa.mvarAI.DataIn = System.Text.Encoding.UTF8.GetBytes(datastr)
                                Catch ex As Exception
                                    WriteMon(Logging.ELogType.Warning, "Event Copy", String.Format("Source Event:{0} Error while attempting to fix JUI IDs while copying event actions - {1}", src.evRef, ex.Message))
                                End Try
                            End If
                        Next
                    End If
                End If

                'also fix plug-in trigger JUI IDs and refs
                Dim trigs_to_process As New List(Of Scheduler.Classes.EvTrig_BASE)
                ' Triggers and action conditions both derive from EvTrig_BASE, so they share one
                ' list and get the same renumbering.
                Dim allconds_arr() As Scheduler.Classes.EvTrig_BASE = des.GetAllActionConditions
                Dim original_trig_uid As Integer = -1
                If des.Triggers IsNot Nothing AndAlso des.Triggers.Count > 0 Then trigs_to_process.AddRange(des.Triggers.GetAll)
                If allconds_arr IsNot Nothing AndAlso allconds_arr.Count > 0 Then trigs_to_process.AddRange(allconds_arr)

                For Each tg As Scheduler.Classes.EvTrig_BASE In trigs_to_process
                    tg.evRef = des.evRef
                    If tg.TriggerType = Scheduler.Classes.TRIGGER_TYPE.Plugin Then
                        Dim pt As Scheduler.Classes.EvTrig_PLUGIN = DirectCast(tg, Scheduler.Classes.EvTrig_PLUGIN)
                        ' As with actions, the old UID is kept for the DataIn rewrite.
                        original_trig_uid = pt.mvarTI.UID
                        pt.mvarTI.UID = EventManager.GenTrigRef
                        Dim stat As Scheduler.Classes.clsEventManager.eTrigActRefStatus = EventManager.AddTrigRef(pt)
                        If Convert.ToInt32(stat) < 2 Then
                            WriteMon(Logging.ELogType.Warning, "Event Copy", String.Format("Failed to add trigger reference to event {0}, Plug-In trigger.  Status is {1}", EventName(pt.evRef), stat))
                        End If
                        If Not pt.IsJUIPlugin Then Continue For
                        Try
                            Dim datastr As String = System.Text.Encoding.UTF8.GetString(pt.mvarTI.DataIn)
                            datastr = datastr.Replace(String.Format("{0}-{1}", src.evRef, original_trig_uid), String.Format("{0}-{1}", des.evRef, pt.mvarTI.UID))
                            pt.mvarTI.DataIn = System.Text.Encoding.UTF8.GetBytes(datastr)
                        Catch ex As Exception
                            WriteMon(Logging.ELogType.Warning, "Event Copy", String.Format("Source Event:{0} Error while attempting to fix JUI IDs while copying event triggers or conditions - {1}", src.evRef, ex.Message))
                        End Try
                    End If
                Next

            End If
        Catch ex As Exception
            ' Any exception ends the copy here, so des may be left partly renumbered.
            WriteMon("Warning", "Error in CopyEventClass: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub
    Public Sub CopyDeviceClass(ByRef des As Scheduler.Classes.DeviceClass, ByRef src As Scheduler.Classes.DeviceClass)
        Dim tb() As Byte = Nothing
        If src Is Nothing Then Exit Sub
        Try
            SerializeObject(src, tb)
            If tb Is Nothing Then Exit Sub
            If tb.Length < 1 Then Exit Sub
            ' Unlike events, a device copy gets no new reference or name change here.
            des = New Scheduler.Classes.DeviceClass
            SyvoNia.Global_Utils.DeSerializeObject(tb, des)
        Catch ex As Exception
            WriteMon("Warning", "Error in CopyDeviceClass: " & ex.Message, "", 0, "HomeSeer", 0, True, 0, 0)
        End Try
    End Sub

End Module
End Namespace
